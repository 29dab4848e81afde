Namespace TORTERIOAcadConn

    Public Class TORTERIOAcConn

        ''' <summary>
        ''' The active drawing, Nothing when none is open.
        ''' </summary>
        Public Shared ReadOnly Property AcadDocument_Current As Document
            Get
                Return Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        ''' <summary>
        ''' Sends a command to the command line of the active drawing.
        ''' </summary>
        Public Shared Sub AcSendCommand(ByVal Command As String)
            AcadDocument_Current.SendStringToExecute(Command, True, False, True)
        End Sub

    End Class

    Public Class TORTERIOAcTools

        Public Shared Function getObjectByObjectID(ByRef TrAct As Transaction, ByVal ObjID As ObjectId, ByVal Mode As DatabaseServices.OpenMode) As DBObject
            If ObjID.IsNull Then
                Return Nothing
            End If
            Return TrAct.GetObject(ObjID, Mode)
        End Function

        ''' <summary>
        ''' The model space of the database, opened in Mode.
        ''' </summary>
        Public Shared Function getModelSpace(ByRef TrAct As Transaction, ByVal AcadDocDB As Database, ByVal Mode As DatabaseServices.OpenMode) As BlockTableRecord
            Dim bt As BlockTable = DirectCast(TrAct.GetObject(AcadDocDB.BlockTableId, DatabaseServices.OpenMode.ForRead), BlockTable)
            Return DirectCast(TrAct.GetObject(bt(BlockTableRecord.ModelSpace), Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Turns a block reference, already open for write, about its insertion point to NewRotation
        ''' (radians), its attribute references with it. AutoCAD leaves the attributes where they are
        ''' when only Rotation is set, so each is opened for write and turned by the same angle.
        ''' </summary>
        Public Shared Sub BlockRefRotation(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal NewRotation As Double)
            Dim Turn As Geometry.Matrix3d = Geometry.Matrix3d.Rotation(NewRotation - BlRef.Rotation, Geometry.Vector3d.ZAxis, BlRef.Position)
            BlRef.Rotation = NewRotation
            For Each ArId As ObjectId In BlRef.AttributeCollection
                DirectCast(TrAct.GetObject(ArId, DatabaseServices.OpenMode.ForWrite), AttributeReference).TransformBy(Turn)
            Next
        End Sub

    End Class

    Public Class AcadVersionSpecific

        ''' <summary>
        ''' The application object of the drawing, Nothing when the host gives none.
        ''' </summary>
        Public Shared Function getAcadDocCOM(ByVal AcadDoc As Document, ByVal ShowError As Boolean) As Interop.IAcadDocument
            Dim AcadDocCOM As Interop.IAcadDocument = TryCast(AcadDoc.GetAcadDocument, Interop.IAcadDocument)
            If AcadDocCOM Is Nothing AndAlso ShowError Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No AutoCAD document object / Kein AutoCAD-Dokumentobjekt", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIO_error_message, False, Nothing)
            End If
            Return AcadDocCOM
        End Function

    End Class

    Public Class TORTERIOAcadLisp

        ''' <summary>
        ''' Sends a LISP expression to the active drawing of the application.
        ''' </summary>
        ''' <param name="Reserved">Not used; the caller passes "".</param>
        Public Shared Sub LispEval(ByVal AcadApp As Interop.IAcadApplication, ByVal LispExpression As String, ByVal Reserved As String)
            AcadApp.ActiveDocument.SendCommand(LispExpression & vbCr)
        End Sub

    End Class

End Namespace
