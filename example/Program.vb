''' <summary>
''' Does AutoCAD's part and the calling command's part: builds a drawing with block inserts,
''' attributes and texts at several rotations in the AutoCAD stand-in, prints it, runs
''' DalraVio.TextLesbar on it and prints it again.
''' Usage: Example.exe configFile [includeTextObjects]
''' </summary>
Module Program

    ''' <summary>
    ''' Main builds the drawing in one committed transaction, then prints it, runs TextLesbar on it
    ''' and prints it again. With no arguments the config path is "" and the flag is False; AndAlso
    ''' keeps args(1) from being read when it is absent, and a second argument that CBool cannot
    ''' convert throws.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim Doc As Document = Application.DocumentManager.Add("acad.dwt")
        ' TORTERIOAcConn.AcadDocument_Current reads this property, and TORTERIOMessaging writes to
        ' that document's editor, so the new drawing must be made active before anything uses
        ' them.
        Application.DocumentManager.MdiActiveDocument = Doc
        Using Tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Bt As BlockTable = DirectCast(Tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
            Dim Ms As BlockTableRecord = DirectCast(Tr.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
            ' Each attribute array holds tag, text and angle in degrees. For SIGN, ID lands at
            ' (10,0,0) turned 180° and KIND at (10,3,0) turned 300°.
            AddInsert(Tr, Bt, Ms, "SIGN", New Point3d(0, 0, 0), 0, {"ID", "A1", 180}, {"KIND", "EXIT", 300})
            AddInsert(Tr, Bt, Ms, "LABEL", New Point3d(20, 0, 0), 0, {"TEXT", "Pump", 200})
            ' The insert is turned 180° while its attributes keep the plain layout, at (50,0,0)
            ' and (50,3,0), because AddInsert does not turn them with the insert.
            AddInsert(Tr, Bt, Ms, "VALVE-DN50", New Point3d(40, 0, 0), 180, {"NO", "V7", 180}, {"DN", "50", 200})
            AddInsert(Tr, Bt, Ms, "FRAME", New Point3d(60, 0, 0), 0, {"TITLE", "Plan", 180})
            AddInsert(Tr, Bt, Ms, "TREE", New Point3d(80, 0, 0), 0, {"KIND", "Oak", 200})
            ' Rotation π prints as 180°, and the MText's 200° is stored as about 3.49 radians.
            Dim Tx As New DBText With {.Position = New Point3d(0, -20, 0), .Rotation = Math.PI, .Height = 2.5, .TextString = "Room 1"}
            Ms.AppendEntity(Tx)
            Tr.AddNewlyCreatedDBObject(Tx, True)
            Dim MTx As New MText With {.Location = New Point3d(20, -20, 0), .Rotation = 200 * Math.PI / 180, .TextHeight = 2.5, .Contents = "North"}
            Ms.AppendEntity(MTx)
            Tr.AddNewlyCreatedDBObject(MTx, True)
            Tr.Commit()
        End Using

        PrintDrawing(Doc, "Before")
        TORTERIO.DalraVio.TextLesbar(If(args.Length > 0, args(0), ""), False, args.Length > 1 AndAlso CBool(args(1)))
        PrintDrawing(Doc, "After")
    End Sub

    ''' <summary>Defines the block and inserts it; each attribute is {tag, text, rotation in degrees}, 10 units right of the insertion point and 3 above the one before.</summary>
    Private Sub AddInsert(Tr As Transaction, Bt As BlockTable, Ms As BlockTableRecord, Name As String, Position As Point3d, RotationDeg As Double, ParamArray Attributes As Object()())
        ' The record stays empty, so each insert stands only for a name and a place. It goes
        ' through Bt.Add, which needs the table open for write, and the returned id links the
        ' BlockReference to it.
        Dim Btr As New BlockTableRecord With {.Name = Name}
        Dim BlRef As New BlockReference(Position, Bt.Add(Btr)) With {.Rotation = RotationDeg * Math.PI / 180}
        Tr.AddNewlyCreatedDBObject(Btr, True)
        Ms.AppendEntity(BlRef)
        Tr.AddNewlyCreatedDBObject(BlRef, True)
        For i As Integer = 0 To Attributes.Length - 1
            ' The attribute's position ignores RotationDeg: x is always Position.X + 10, and y
            ' rises 3 units per attribute index. The third element converts from degrees, so 180
            ' becomes π.
            Dim Ar As New AttributeReference With {.Tag = Attributes(i)(0), .TextString = Attributes(i)(1), .Rotation = Attributes(i)(2) * Math.PI / 180, .Height = 2,
                                                   .Position = New Point3d(Position.X + 10, Position.Y + 3 * i, 0)}
            ' This adds the attribute to the insert, not to model space, so PrintDrawing reaches
            ' it only through AttributeCollection.
            BlRef.AttributeCollection.AppendAttribute(Ar)
            Tr.AddNewlyCreatedDBObject(Ar, True)
        Next
    End Sub

    Private Sub PrintDrawing(Doc As Document, Title As String)
        Console.WriteLine(Title & ":")
        Using Tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Bt As BlockTable = DirectCast(Tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            ' Entities print in the order the model space enumerator gives them.
            For Each Id As ObjectId In DirectCast(Tr.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim Obj As DBObject = Tr.GetObject(Id, OpenMode.ForRead)
                If TypeOf Obj Is BlockReference Then
                    Dim BlRef As BlockReference = DirectCast(Obj, BlockReference)
                    ' The block name comes from the referenced BlockTableRecord, which must be
                    ' opened in this transaction.
                    PrintLine("INSERT " & DirectCast(Tr.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name, BlRef.Position, BlRef.Rotation)
                    For Each ArId As ObjectId In BlRef.AttributeCollection
                        Dim Ar As AttributeReference = DirectCast(Tr.GetObject(ArId, OpenMode.ForRead), AttributeReference)
                        PrintLine("  ATTRIB " & Ar.Tag & " '" & Ar.TextString & "'", Ar.Position, Ar.Rotation)
                    Next
                ElseIf TypeOf Obj Is DBText Then
                    ' AttributeReference derives from DBText, but attributes are never enumerated
                    ' from model space, so this branch prints only stand-alone texts.
                    PrintLine("TEXT '" & DirectCast(Obj, DBText).TextString & "'", DirectCast(Obj, DBText).Position, DirectCast(Obj, DBText).Rotation)
                ElseIf TypeOf Obj Is MText Then
                    PrintLine("MTEXT '" & DirectCast(Obj, MText).Contents & "'", DirectCast(Obj, MText).Location, DirectCast(Obj, MText).Rotation)
                End If
            Next
        End Using
    End Sub

    Private Sub PrintLine(Label As String, Position As Point3d, RotationRad As Double)
        ' The label is padded to 24 characters, and the position uses Point3d.ToString. The angle
        ' is converted to degrees and printed with at most one decimal under the invariant
        ' culture, so π prints as "180" and 3.49 radians as "200".
        Console.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  {0,-24} at {1,-18} {2,5:0.#}°", Label, Position, RotationRad * 180 / Math.PI))
    End Sub

End Module
