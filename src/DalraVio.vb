Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools

Public Class DalraVio

    ''' <summary>
    ''' Check attributes in all blocks (except AutoCAD-Layout-Blocks) and turn them , if their rotation is between 90 and 270 degrees
    ''' </summary>
    ''' <param name="CfgFullFileName">File, which holds the definitions of blocknames, the attributes of which should be checked to be turned to read well.
    ''' The rotation is done in a way, that the attributes (especially text) rotation is finally as near as possible 0 to 90 degrees.
    ''' </param>
    ''' <param name="SymbolicaVersion">True if started from symbolica repository-system</param>
    ''' <remarks></remarks>
    Public Shared Sub TextLesbar(ByVal CfgFullFileName As String, Optional ByVal SymbolicaVersion As Boolean = False, Optional ByVal includeTextObjects As Boolean = False)
        Dim RotTypeArr1Coll As New ArrayList
        Dim RotTypeArr2Coll As New ArrayList
        Dim RotTypeArr9Coll As New ArrayList

        Dim BlockItemsColl As Collection
        Try

            BlockItemsColl = getCfgColl(CfgFullFileName)
            If Not BlockItemsColl Is Nothing Then
                Dim WorkDocument As Document = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                If BlockItemsColl.Count > 0 Then
                    Dim acLckDoc As DocumentLock = Nothing
                    Dim acTrans As Transaction = Nothing
                    ' This transaction only reads names and is disposed without commit.
                    ' TextLesbarNET opens its own lock and transaction after this one is released.
                    Try
                        acLckDoc = WorkDocument.LockDocument
                        acTrans = WorkDocument.Database.TransactionManager.StartTransaction
                        Dim bt As BlockTable = DirectCast(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(acTrans, WorkDocument.Database.BlockTableId, OpenMode.ForRead), BlockTable)
                        For Each objID As ObjectId In bt
                            ' A failure on one block table record skips just that record.
                            Try
                                Dim btr As BlockTableRecord = DirectCast(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(acTrans, objID, OpenMode.ForRead), BlockTableRecord)
                                Dim BlName As String = btr.Name.ToUpper
                                ' Layouts, proxies, anonymous blocks and external or overlay
                                ' references never get into a list. The same test in TextLesbarNET
                                ' skips their inserts entirely, so they are not even handled as
                                ' type 0.
                                If Not btr.IsLayout AndAlso Not btr.IsAProxy AndAlso Not btr.IsAnonymous AndAlso Not btr.IsFromExternalReference AndAlso Not btr.IsFromOverlayReference Then
                                    ' The first config line whose pattern matches wins. More
                                    ' specific names must therefore come before wildcard lines in
                                    ' the file.
                                    For Each singlefilter As BlockItem In BlockItemsColl
                                        If singlefilter.NameEquals(BlName) Then
                                            Select Case singlefilter.RotType
                                                ' Type 0 puts the name in no list, and so does any
                                                ' type other than 1, 2 or 9. Such blocks end up in
                                                ' the final Else of TextLesbarNET and are handled
                                                ' like blocks not named in the file at all.
                                                Case 0
                                                    'raus
                                                Case 1
                                                    RotTypeArr1Coll.Add(BlName)
                                                Case 2
                                                    RotTypeArr2Coll.Add(BlName)
                                                Case 9
                                                    RotTypeArr9Coll.Add(BlName)
                                            End Select
                                            Exit For
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                                Debug.Print("ErrXXX")
                            End Try
                        Next
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Error accessing AutoCAD / Fehler bei Zugriff auf AutoCAD", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
                    Finally
                        If Not acTrans Is Nothing Then
                            acTrans.Dispose()
                            acTrans = Nothing
                        End If
                        If Not acLckDoc Is Nothing Then
                            acLckDoc.Dispose()
                            acLckDoc = Nothing
                        End If
                    End Try
                End If

                ' Runs even when the config file has no usable lines. In that case every insert
                ' with attributes is handled as type 0.
                TextLesbarNET(WorkDocument, RotTypeArr1Coll, RotTypeArr2Coll, RotTypeArr9Coll, SymbolicaVersion, includeTextObjects)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error reading TextPlanReadable-ConfigFile / Fehler bei Einlesen der Konfigurationsdatei", "TORTERIO.DalraVio.TextLesbar", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error starting TextPlanReadable / Fehler bei Start von TextLesbar", "TORTERIO.DalraVio.TextLesbar", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' Starts a LISP-command to rotate textlines to "read-well-position"
    ''' </summary>
    ''' <param name="AcadDoc">Active AutoCAD-Document</param>
    ''' <param name="StrList_RotType1">A string containing "quoted" blocknames, that have one or more attributes to be rotated separately</param>
    ''' <param name="StrList_RotType2">A string containing "quoted" blocknames, the attributes of which are rotated together</param>
    ''' <remarks></remarks>
    <Obsolete("replaced with new function TextLesbarNET, to make it working in BricsCAD too")> _
    Private Shared Sub TextLesbarLSP(ByRef AcadDoc As Document, ByVal StrList_RotType1 As String, ByVal StrList_RotType2 As String, ByVal StrList_RotType9 As String, Optional ByVal SymbolicaVersion As Boolean = False)
        Dim AcadDocCOM As Autodesk.AutoCAD.Interop.IAcadDocument = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
        Dim AcadAppCOM As Autodesk.AutoCAD.Interop.IAcadApplication = AcadDocCOM.Application
        Dim LispDefun As String = ""
        If SymbolicaVersion = False Then
            LispDefun = "(adr_texte_lesbar2 (ssget ""X"") 0 " & StrList_RotType2 & " " & StrList_RotType1 & " " & StrList_RotType9 & ")"
        Else
            LispDefun = "(adr_texte_lesbar2 (ssget ""X"") 0 " & StrList_RotType2 & " " & StrList_RotType1 & " " & StrList_RotType9 & ")"
        End If
        LispDefun = "(defun SymbolicaTextLesbarLSP ()" & LispDefun & ")"
        TORTERIOAcadConn.TORTERIOAcadLisp.LispEval(AcadAppCOM, LispDefun, "")
        Debug.Print(LispDefun)
        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("(SymbolicaTextLesbarLSP)" & vbCr)

    End Sub

    Private Shared Sub TextLesbarNET(ByRef AcadDoc As Document, ByRef RotTypeArr1 As ArrayList, ByRef RotTypeArr2 As ArrayList, ByRef RotTypeArr9 As ArrayList, Optional ByVal SymbolicaVersion As Boolean = False, Optional ByVal includeTextObjects As Boolean = False)
        Dim acLckDoc As DocumentLock = Nothing
        Dim acTrans As Transaction = Nothing
        Try
            acLckDoc = AcadDoc.LockDocument
            acTrans = AcadDoc.Database.TransactionManager.StartTransaction
            ' The view twist of the current view decides what counts as upside down, so the result
            ' depends on the view active when the command runs.
            Dim RotZeroDirectionRad As Double = AcadDoc.Editor.GetCurrentView.ViewTwist
            ' Commit only when the pass reports success. Disposing the uncommitted transaction in
            ' Finally discards every rotation made in it.
            If TextLesbarNET(AcadDoc.Database, acTrans, RotZeroDirectionRad, RotTypeArr1, RotTypeArr2, RotTypeArr9, SymbolicaVersion, includeTextObjects) Then
                acTrans.Commit()
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unkown Error/unbekannter Fehler", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
        Finally
            If Not acTrans Is Nothing Then
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If Not acLckDoc Is Nothing Then
                acLckDoc.Dispose()
                acLckDoc = Nothing
            End If
        End Try
    End Sub

    Private Shared Function TextLesbarNET(ByRef AcadDocDB As Database, ByRef TrAct As Transaction, RotZeroDirectionRad As Double, ByRef RotTypeArr1 As ArrayList, ByRef RotTypeArr2 As ArrayList, ByRef RotTypeArr9 As ArrayList, Optional ByVal SymbolicaVersion As Boolean = False, Optional ByVal includeTextObjects As Boolean = False) As Boolean
        Dim RetVal As Boolean = True
        Try
            Dim AcadSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
            For Each objID As ObjectId In AcadSpace
                If objID.IsValid AndAlso Not objID.IsErased Then
                    Select Case objID.ObjectClass.DxfName
                        Case "INSERT"
                            Dim BlRef As BlockReference = DirectCast(TrAct.GetObject(objID, OpenMode.ForRead), BlockReference)
                            ' Inserts without attributes are skipped, so a type 2 block with no
                            ' attributes is never turned.
                            If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                                Dim BlTrec As BlockTableRecord = DirectCast(TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                                If Not BlTrec.IsLayout AndAlso Not BlTrec.IsAProxy AndAlso Not BlTrec.IsAnonymous AndAlso Not BlTrec.IsFromExternalReference AndAlso Not BlTrec.IsFromOverlayReference Then
                                    Dim BlName As String = BlTrec.Name.ToUpper
                                    ' Names are compared in upper case on both sides, matching the
                                    ' upper-cased config lines.
                                    If RotTypeArr1.Contains(BlName) Then
                                        RetVal = TextLesbarNET_Type1(TrAct, BlRef, RotZeroDirectionRad) And RetVal
                                    ElseIf RotTypeArr2.Contains(BlName) Then
                                        RetVal = TextLesbarNET_Type2(TrAct, BlRef, RotZeroDirectionRad) And RetVal
                                    ElseIf RotTypeArr9.Contains(BlName) Then
                                        'do nothing
                                    Else
                                        RetVal = TextLesbarNET_Type0(TrAct, BlRef, RotZeroDirectionRad) And RetVal
                                    End If
                                End If
                            End If
                        Case "TEXT"
                            ' Plain texts and multiline texts are only touched when
                            ' includeTextObjects is set.
                            If includeTextObjects Then
                                Dim AcTx As DBText = DirectCast(TrAct.GetObject(objID, OpenMode.ForRead), DBText)
                                RetVal = TextLesbarNET_TEXT(TrAct, AcTx, RotZeroDirectionRad) And RetVal
                            End If
                        Case "MTEXT"
                            If includeTextObjects Then
                                Dim AcTx As MText = DirectCast(TrAct.GetObject(objID, OpenMode.ForRead), MText)
                                RetVal = TextLesbarNET_TEXT(TrAct, AcTx, RotZeroDirectionRad) And RetVal
                            End If
                    End Select
                End If
            Next
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unkown Error/unbekannter Fehler", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            RetVal = False
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Checks the attributes of a single block to be rotated appropriate to be well readable. Each attribute gets rotated around its own center.
    ''' </summary>
    ''' <param name="TrAct">Transaction in which the block/attributes is/are included. The block is opened in ForRead.
    ''' Attributes found to need a rotation only becoming open in ForWrite.</param>
    ''' <param name="BlRef">BlockReference (INSERT) object to be checked.</param>
    ''' <param name="RotZeroDirectionRad">Rotation of "view direction" (view twist) to be taken into account when checking.</param>
    ''' <returns>False on error, otherwise True.</returns>
    ''' <remarks></remarks>
    Public Shared Function TextLesbarNET_Type0(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal RotZeroDirectionRad As Double) As Boolean
        Dim RetVal As Boolean = True
        Try
            If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                For Each ArId As ObjectId In BlRef.AttributeCollection
                    If ArId.IsValid AndAlso Not ArId.IsErased Then
                        Dim AcAR As AttributeReference = DirectCast(TrAct.GetObject(ArId, OpenMode.ForRead), AttributeReference)
                        ' The parentheses pass a copy of the property value into the ByRef
                        ' parameter.
                        If needsRotation((AcAR.Rotation), RotZeroDirectionRad) Then
                            ' Empty attributes are left as they are. Multiline attributes are
                            ' checked by their MText content, others by TextString.
                            If AcAR.IsMTextAttribute AndAlso AcAR.MTextAttribute.Text.Length > 0 Then
                                Dim Extent As Extents3d = AcAR.GeometricExtents
                                ' Rotating 180° about the center of the extents keeps the text
                                ' over the same spot. The Z of the center is set to 0, which is
                                ' harmless because only X and Y of the center matter for a
                                ' rotation about the Z axis.
                                Dim RotCenter As New Geometry.Point3d((Extent.MinPoint.X + Extent.MaxPoint.X) / 2, (Extent.MinPoint.Y + Extent.MaxPoint.Y) / 2, 0)
                                AcAR.UpgradeOpen()
                                AcAR.TransformBy(Geometry.Matrix3d.Rotation(Math.PI, Geometry.Vector3d.ZAxis, RotCenter))
                            ElseIf AcAR.TextString.Length > 0 Then
                                Dim Extent As Extents3d = AcAR.GeometricExtents
                                Dim RotCenter As New Geometry.Point3d((Extent.MinPoint.X + Extent.MaxPoint.X) / 2, (Extent.MinPoint.Y + Extent.MaxPoint.Y) / 2, 0)
                                AcAR.UpgradeOpen()
                                AcAR.TransformBy(Geometry.Matrix3d.Rotation(Math.PI, Geometry.Vector3d.ZAxis, RotCenter))
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unkown Error/unbekannter Fehler", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            RetVal = False
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Checks the attributes of a single block to be rotated appropriate to be well readable. All attributes get rotated in the same way, around the insertion point.
    ''' </summary>
    ''' <param name="TrAct">Transaction in which the block/attributes is/are included. The block is opened in ForRead.
    ''' Attributes found to need a rotation only becoming open in ForWrite.</param>
    ''' <param name="BlRef">BlockReference (INSERT) object to be checked.</param>
    ''' <param name="RotZeroDirectionRad">Rotation of "view direction" (view twist) to be taken into account when checking.</param>
    ''' <returns>False on error, otherwise True.</returns>
    ''' <remarks></remarks>
    Public Shared Function TextLesbarNET_Type1(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal RotZeroDirectionRad As Double) As Boolean
        Dim RetVal As Boolean = True
        Try
            If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                For Each ArId As ObjectId In BlRef.AttributeCollection
                    If ArId.IsValid AndAlso Not ArId.IsErased Then
                        Dim AcAR As AttributeReference = DirectCast(TrAct.GetObject(ArId, OpenMode.ForRead), AttributeReference)
                        If needsRotation((AcAR.Rotation), RotZeroDirectionRad) Then
                            If AcAR.IsMTextAttribute AndAlso AcAR.MTextAttribute.Text.Length > 0 Then
                                AcAR.UpgradeOpen()
                                ' Each attribute is turned around the block insertion point, so it
                                ' moves to the opposite side. An attribute 10 units right of the
                                ' insertion point ends 10 units left of it, reading the right way.
                                AcAR.TransformBy(Geometry.Matrix3d.Rotation(Math.PI, Geometry.Vector3d.ZAxis, BlRef.Position))
                            ElseIf AcAR.TextString.Length > 0 Then
                                AcAR.UpgradeOpen()
                                AcAR.TransformBy(Geometry.Matrix3d.Rotation(Math.PI, Geometry.Vector3d.ZAxis, BlRef.Position))
                            End If

                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unkown Error/unbekannter Fehler", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            RetVal = False
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Checks the attributes of a single block to be rotated appropriate to be well readable. All attributes get rotated in the same way. But rotation is switched on the basis of
    ''' one/any attribute of this block (incl. again all others).
    ''' </summary>
    ''' <param name="TrAct">Transaction in which the block/attributes is/are included. The block is opened in ForRead for checking, in ForWrite for rotating.</param>
    ''' <param name="BlRef">BlockReference (INSERT) object to be checked.</param>
    ''' <param name="RotZeroDirectionRad">Rotation of "view direction" (view twist) to be taken into account when checking.</param>
    ''' <returns>False on error, otherwise True.</returns>
    ''' <remarks></remarks>
    Public Shared Function TextLesbarNET_Type2(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal RotZeroDirectionRad As Double) As Boolean
        Dim RetVal As Boolean = True
        Try
            Dim RotationNeeded As Boolean = False
            If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                For Each ArId As ObjectId In BlRef.AttributeCollection
                    If ArId.IsValid AndAlso Not ArId.IsErased Then
                        Dim AcAR As AttributeReference = DirectCast(TrAct.GetObject(ArId, OpenMode.ForRead), AttributeReference)
                        ' One attribute needing a flip is enough to turn the whole block.
                        If needsRotation((AcAR.Rotation), RotZeroDirectionRad) Then
                            RotationNeeded = True
                        End If
                    End If
                    ' Stop at the first attribute that needs a flip; the rest need not be checked.
                    If RotationNeeded Then
                        Exit For
                    End If
                Next
            End If
            If RotationNeeded Then
                ' UpgradeOpen is only called when the reference is not already open for write.
                If Not BlRef.IsWriteEnabled Then
                    BlRef.UpgradeOpen()
                End If
                ' The whole reference is turned by π, half a turn, added to its own rotation. The
                ' attributes are not turned one by one here.
                TORTERIOAcadConn.TORTERIOAcTools.BlockRefRotation(TrAct, BlRef, BlRef.Rotation + Math.PI)
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unkown Error/unbekannter Fehler", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            RetVal = False
        End Try
        Return RetVal
    End Function

    Public Shared Function TextLesbarNET_TEXT(ByRef TrAct As Transaction, ByRef TextObj As DBText, ByVal RotZeroDirectionRad As Double) As Boolean
        Dim RetVal As Boolean = True
        Try
            ' Empty strings are left alone. The flip is about the center of the extents, as for
            ' type 0.
            If TextObj.TextString.Length > 0 Then
                If needsRotation((TextObj.Rotation), RotZeroDirectionRad) Then
                    Dim Extent As Extents3d = TextObj.GeometricExtents
                    Dim RotCenter As New Geometry.Point3d((Extent.MinPoint.X + Extent.MaxPoint.X) / 2, (Extent.MinPoint.Y + Extent.MaxPoint.Y) / 2, 0)
                    If Not TextObj.IsWriteEnabled Then
                        TextObj.UpgradeOpen()
                    End If
                    TextObj.TransformBy(Geometry.Matrix3d.Rotation(Math.PI, Geometry.Vector3d.ZAxis, RotCenter))
                End If
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unkown Error/unbekannter Fehler", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            RetVal = False
        End Try
        Return RetVal
    End Function

    Public Shared Function TextLesbarNET_TEXT(ByRef TrAct As Transaction, ByRef TextObj As MText, ByVal RotZeroDirectionRad As Double) As Boolean
        Dim RetVal As Boolean = True
        Try
            ' Empty multiline texts are left alone. The flip is about the center of the extents,
            ' as for type 0.
            If TextObj.Text.Length > 0 Then
                If needsRotation((TextObj.Rotation), RotZeroDirectionRad) Then
                    Dim Extent As Extents3d = TextObj.GeometricExtents
                    Dim RotCenter As New Geometry.Point3d((Extent.MinPoint.X + Extent.MaxPoint.X) / 2, (Extent.MinPoint.Y + Extent.MaxPoint.Y) / 2, 0)
                    If Not TextObj.IsWriteEnabled Then
                        TextObj.UpgradeOpen()
                    End If
                    TextObj.TransformBy(Geometry.Matrix3d.Rotation(Math.PI, Geometry.Vector3d.ZAxis, RotCenter))
                End If
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unkown Error/unbekannter Fehler", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            RetVal = False
        End Try
        Return RetVal
    End Function


    ''' <summary>
    ''' Decides whether text at this rotation reads upside down in the current view. The view twist
    ''' is added first, the sum is brought into the range -2π..2π, and text is flipped when it
    ''' points between 90 and 270 degrees either way. Example: rotation 200° (3.49 rad) with no
    ''' twist gives 3.49, which is above π/2 and below 3π/2, so it is flipped. 300° (5.24 rad) is
    ''' above 3π/2 and is kept. Exactly 90° or 270° is kept.
    ''' </summary>
    Private Shared Function needsRotation(ByRef AttRotRad As Double, ByVal RotZeroDirectionRad As Double) As Boolean
        Dim RetVal As Boolean = False
        Dim AttRotRadMod As Double = AttRotRad + RotZeroDirectionRad
        ' The loops only add or subtract whole turns. A value of exactly 2π stays 2π and counts as
        ' upright.
        While AttRotRadMod > 2 * Math.PI
            AttRotRadMod -= 2 * Math.PI
        End While
        While AttRotRadMod < -2 * Math.PI
            AttRotRadMod += 2 * Math.PI
        End While
        ' The range from -3π/2 to -π/2 also points left. It covers negative rotations after the
        ' twist is added.
        If AttRotRadMod > -(3 / 2 * Math.PI) AndAlso AttRotRadMod < 3 / 2 * Math.PI Then
            If AttRotRadMod < -Math.PI / 2 OrElse AttRotRadMod > Math.PI / 2 Then
                RetVal = True
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' read the content of the config-file into a collection
    ''' </summary>
    ''' <param name="CfgFullFileName"></param>
    ''' <returns>Collection with a BlockItem for each valid line in the config-file</returns>
    ''' <remarks></remarks>
    Private Shared Function getCfgColl(ByRef CfgFullFileName As String) As Collection
        ' Returns Nothing when no file name is given or the file does not exist. The caller
        ' reports that as a config read error.
        getCfgColl = Nothing
        If CfgFullFileName.Length > 0 Then
            If My.Computer.FileSystem.FileExists(CfgFullFileName) Then
                Try
                    ' The collection exists before reading starts, so a failure while reading
                    ' returns the entries collected so far rather than Nothing.
                    getCfgColl = New Collection
                    Dim CfgFileContent As String
                    CfgFileContent = My.Computer.FileSystem.ReadAllText(CfgFullFileName, System.Text.Encoding.ASCII)
                    ' Lines are split on CR LF only, so a file with bare LF line ends is read as
                    ' one line.
                    For Each CfgLine As String In Split(CfgFileContent, vbCrLf)
                        Dim linePart As String = TORTERIOString.TORTERIO_StringPart(CfgLine, 0, "'").Trim
                        ' Empty lines and lines starting with ';' are skipped.
                        If linePart.Length > 0 AndAlso Not linePart.StartsWith(";") Then
                            getCfgColl.Add(New BlockItem(linePart))
                        End If
                    Next
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Error reading ConfigFile / Fehler bei Einlesen der Konfigurationsdatei ('" & CfgFullFileName & "')", "TORTERIO.DalraVio.getCfgColl", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
                End Try
            Else
                TORTERIOMessaging.MessageAdd("ConfigFile does not exist / Konfigurationsdatei existiert nicht ('" & CfgFullFileName & "')", "TORTERIO.DalraVio.getCfgColl", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            End If
        Else
            TORTERIOMessaging.MessageAdd("ConfigFile not defined / Konfigurationsdatei nicht definiert", "TORTERIO.DalraVio.getCfgColl", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
        End If
    End Function

    ''' <summary>
    ''' configuration of a block-type, which holds the rotation-type.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class BlockItem
        Private pBlockNameFilter As String = ""
        Private pFilterIncludesWildchars As Boolean = False
        ''' <summary>
        ''' 0 = rotate every single attribute around its own center
        ''' 1 = rotate every single attribute around the insertion point
        ''' 2 = rotate all simultaneously
        ''' 9 = never rotate
        ''' </summary>
        ''' <remarks></remarks>
        Friend RotType As Integer = 0

        ''' <summary>
        ''' A line has the form NAME;TYPE and is upper-cased, so matching ignores case. A missing
        ''' type gives 0. Val reads leading digits and gives 0 for text that is not a number, so
        ''' "2x" gives 2 and "x" gives 0.
        ''' </summary>
        Friend Sub New(ByRef LineStr As String)
            Dim LinePart As String() = LineStr.ToUpper.Split(";"c)
            Me.pBlockNameFilter = LinePart(0).Trim
            If LinePart.GetUpperBound(0) >= 1 Then
                Me.RotType = CInt(Val(LinePart(1).Trim))
            End If
            ' Only * or ? switch on pattern matching with Like. Without them the name is compared
            ' exactly, so characters such as # or [ are taken literally. Inside a pattern they
            ' keep their Like meaning.
            If Me.pBlockNameFilter.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                Me.pFilterIncludesWildchars = True
            End If
        End Sub

        ''' <summary>
        ''' Tests if the current block-name specified (or let by filter or pattern) is the same
        ''' </summary>
        ''' <param name="BlName">uppercase blockname</param>
        ''' <returns>true, if current block (name) is equal to the name given in config-file/line</returns>
        ''' <remarks></remarks>
        Friend Function NameEquals(ByVal BlName As String) As Boolean
            ' A pattern line is matched with Like and a plain line by exact equality. Both sides
            ' are upper case, so case never matters.
            NameEquals = False
            If Me.pFilterIncludesWildchars = True Then
                If BlName.ToUpper Like Me.pBlockNameFilter Then
                    NameEquals = True
                End If
            Else
                If BlName.ToUpper = Me.pBlockNameFilter Then
                    NameEquals = True
                End If
            End If
        End Function

    End Class

End Class
