''' <summary>
''' DalraVio.TextLesbar on drawings built in the AutoCAD stand-in and made the active document,
''' with config files written here. One class, so that the tests, which share the active
''' document and the console, run one after the other.
''' </summary>
Public Class TextLesbarTests
    ''' <summary>
    ''' Multiplying degrees by this gives radians, the unit of every Rotation and ViewTwist value in
    ''' these tests.
    ''' </summary>
    Private Const Deg As Double = Math.PI / 180

    ''' <summary>
    ''' The twist is given in degrees. Only the RotationRules test passes a non-zero twist, to check
    ''' that upside-down is judged relative to the current view.
    ''' </summary>
    Private Shared Function NewDrawing(Optional ByVal ViewTwistDeg As Double = 0) As Document
        Dim Doc As Document = Application.DocumentManager.Add("")
        Doc.Editor.SetCurrentView(New ViewTableRecord With {.ViewTwist = ViewTwistDeg * Deg})
        Application.DocumentManager.MdiActiveDocument = Doc
        Return Doc
    End Function

    Private Shared Function Attr(ByVal Text As String, ByVal RotationDeg As Double, ByVal X As Double, ByVal Y As Double) As AttributeReference
        ' Every attribute gets tag "T" and height 2, so a test varies only the text, the angle and
        ' the position.
        Return New AttributeReference With {.Tag = "T", .TextString = Text, .Rotation = RotationDeg * Deg, .Height = 2, .Position = New Point3d(X, Y, 0)}
    End Function

    Private Shared Function Insert(ByVal Doc As Document, ByVal Name As String, ByVal X As Double, ByVal RotationDeg As Double, ByVal ParamArray Attributes As AttributeReference()) As BlockReference
        Using Tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Bt As BlockTable = DirectCast(Tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
            ' An existing definition of the same name is reused, so the two "WHOLE" inserts share
            ' one block. The reference sits at (X,0,0) on the given definition.
            Dim BlRef As New BlockReference(New Point3d(X, 0, 0), If(Bt.Has(Name), Bt(Name), Bt.Add(New BlockTableRecord With {.Name = Name}))) With {.Rotation = RotationDeg * Deg}
            ' The reference is added to model space before its attributes are appended.
            AddEntity(Tr, Doc, BlRef)
            For Each Ar As AttributeReference In Attributes
                BlRef.AttributeCollection.AppendAttribute(Ar)
                Tr.AddNewlyCreatedDBObject(Ar, True)
            Next
            Tr.Commit()
            Return BlRef
        End Using
    End Function

    ''' <summary>
    ''' The entity is returned with its own type, so a test can keep it for later asserts.
    ''' </summary>
    Private Shared Function AddText(Of T As Entity)(ByVal Doc As Document, ByVal Text As T) As T
        Using Tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            AddEntity(Tr, Doc, Text)
            Tr.Commit()
        End Using
        Return Text
    End Function

    Private Shared Sub AddEntity(ByVal Tr As Transaction, ByVal Doc As Document, ByVal Ent As Entity)
        Dim Bt As BlockTable = DirectCast(Tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
        DirectCast(Tr.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord).AppendEntity(Ent)
        Tr.AddNewlyCreatedDBObject(Ent, True)
    End Sub

    Private Shared Sub Run(ByVal IncludeTextObjects As Boolean, ByVal ParamArray CfgLines As String())
        Dim CfgFile As String = IO.Path.GetTempFileName
        ' The lines are joined with CRLF and end with one, as a hand-written config file would.
        IO.File.WriteAllText(CfgFile, String.Join(vbCrLf, CfgLines) & vbCrLf)
        DalraVio.TextLesbar(CfgFile, False, IncludeTextObjects)
        IO.File.Delete(CfgFile)
    End Sub

    ''' <summary>
    ''' Angles are passed in degrees. Position and rotation must match to 6 decimal places.
    ''' </summary>
    Private Shared Sub AssertAt(ByVal X As Double, ByVal Y As Double, ByVal RotationDeg As Double, ByVal Text As DBText)
        Assert.Equal(X, Text.Position.X, 6)
        Assert.Equal(Y, Text.Position.Y, 6)
        Assert.Equal(RotationDeg * Deg, Text.Rotation, 6)
    End Sub

    <Fact>
    Public Sub Type0_FlipsUpsideDownAttributesAboutTheirOwnCentre()
        Dim Doc As Document = NewDrawing()
        Dim Named As AttributeReference = Attr("A1", 180, 10, 0), Upright As AttributeReference = Attr("UP", 0, 10, 5), Empty As AttributeReference = Attr("", 180, 10, 10)
        Dim Unnamed As AttributeReference = Attr("B2", 180, 60, 0)
        Insert(Doc, "ZERO", 0, 0, Named, Upright, Empty)
        Insert(Doc, "OTHER", 50, 0, Unnamed)
        ' The extents are taken before the run because a flip about the attribute's own centre
        ' must leave its box where it was.
        Dim Before As Extents3d() = {Named.GeometricExtents, Unnamed.GeometricExtents}

        ' Only ZERO is listed in the config, yet the unnamed OTHER insert is also expected to
        ' flip. The upright attribute and the empty one at 180° are expected to stay as they are.
        Run(False, "ZERO;0")

        For Each Flipped In {(Named, Before(0)), (Unnamed, Before(1))}
            Assert.Equal(0, Flipped.Item1.Rotation, 6)
            Assert.Equal(Flipped.Item2.MinPoint.X, Flipped.Item1.GeometricExtents.MinPoint.X, 6)
            Assert.Equal(Flipped.Item2.MinPoint.Y, Flipped.Item1.GeometricExtents.MinPoint.Y, 6)
            Assert.Equal(Flipped.Item2.MaxPoint.X, Flipped.Item1.GeometricExtents.MaxPoint.X, 6)
            Assert.Equal(Flipped.Item2.MaxPoint.Y, Flipped.Item1.GeometricExtents.MaxPoint.Y, 6)
        Next
        AssertAt(10, 5, 0, Upright)
        AssertAt(10, 10, 180, Empty)
    End Sub

    <Fact>
    Public Sub Type1_TurnsEachUpsideDownAttributeAboutTheInsertionPoint()
        Dim Doc As Document = NewDrawing()
        Dim Down As AttributeReference = Attr("A1", 180, 10, 0)
        Insert(Doc, "ONE", 0, 0, Down)

        Run(False, "ONE;1")

        ' The attribute is turned 180° about the insertion point (0,0), so (10,0) becomes (-10,0)
        ' and its rotation goes from 180° to 0°.
        AssertAt(-10, 0, 0, Down)
    End Sub

    <Fact>
    Public Sub Type2_TurnsTheWholeInsertWhenOneAttributeIsUpsideDown()
        Dim Doc As Document = NewDrawing()
        Dim Down As AttributeReference = Attr("A1", 180, 10, 0), Up As AttributeReference = Attr("B2", 0, 0, 5)
        Dim Turned As BlockReference = Insert(Doc, "WHOLE", 0, 0, Down, Up)
        Dim UprightOnly As AttributeReference = Attr("C3", 300, 60, 0)
        Dim Kept As BlockReference = Insert(Doc, "WHOLE", 50, 0, UprightOnly)

        Run(False, "WHOLE;2")

        ' The whole insert turns by 180°. (10,0) at 180° becomes (-10,0) at 0°, and (0,5) at 0°
        ' becomes (0,-5) at 180°. The second WHOLE insert shares the definition but holds only a
        ' 300° attribute, which is not upside down, so it is kept.
        Assert.Equal(180 * Deg, Turned.Rotation, 6)
        AssertAt(-10, 0, 0, Down)
        AssertAt(0, -5, 180, Up)
        Assert.Equal(0, Kept.Rotation, 6)
        AssertAt(60, 0, 300, UprightOnly)
    End Sub

    <Fact>
    Public Sub Type9_NeverTurns()
        Dim Doc As Document = NewDrawing()
        Dim Down As AttributeReference = Attr("A1", 180, 10, 0)
        Insert(Doc, "NEVER", 0, 0, Down)

        Run(False, "NEVER;9")

        AssertAt(10, 0, 180, Down)
    End Sub

    <Fact>
    Public Sub TextAndMText_FlippedOnlyWithIncludeTextObjects()
        For Each IncludeTextObjects As Boolean In {True, False}
            Dim Doc As Document = NewDrawing()
            ' A fresh drawing is made on each pass because the first pass changes its texts.
            Dim Tx As DBText = AddText(Doc, New DBText With {.Position = New Point3d(0, 0, 0), .Rotation = Math.PI, .Height = 2, .TextString = "Room"})
            Dim MTx As MText = AddText(Doc, New MText With {.Location = New Point3d(20, 0, 0), .Rotation = 200 * Deg, .TextHeight = 2, .Contents = "North"})

            ' The single rule names no block in this drawing, so only the flag decides whether the
            ' texts change.
            Run(IncludeTextObjects, "NONE;9")

            If IncludeTextObjects Then
                ' At 180° the text covers the area left of and below (0,0), down to its height of
                ' 2. Turned to 0°, it starts at that area's lower-left corner, (-8,-2). The MText
                ' turns by 180°, from 200° to 20°.
                AssertAt(-8, -2, 0, Tx)
                Assert.Equal(20 * Deg, MTx.Rotation, 6)
            Else
                AssertAt(0, 0, 180, Tx)
                Assert.Equal(200 * Deg, MTx.Rotation, 6)
            End If
        Next
    End Sub

    <Fact>
    Public Sub ConfigErrors_WriteAMessageAndLeaveTheDrawing()
        Dim Doc As Document = NewDrawing()
        Dim Down As AttributeReference = Attr("A1", 180, 10, 0)
        Insert(Doc, "ANY", 0, 0, Down)
        ' The messages are expected on the console, so it is captured and restored in Finally even
        ' if a call throws.
        Dim Saved As IO.TextWriter = Console.Out
        Dim CommandLine As New IO.StringWriter
        Console.SetOut(CommandLine)
        Try
            DalraVio.TextLesbar(IO.Path.Combine(IO.Path.GetTempPath, "no-such-TextLesbar.cfg"), False, True)
            DalraVio.TextLesbar("", False, True)
        Finally
            Console.SetOut(Saved)
        End Try

        Assert.Contains("ConfigFile does not exist", CommandLine.ToString)
        Assert.Contains("ConfigFile not defined", CommandLine.ToString)
        AssertAt(10, 0, 180, Down)
    End Sub

    <Fact>
    Public Sub ConfigRules_CommentsCaseWildcardsTypeDigitsAndAnonymousBlocks()
        Dim Doc As Document = NewDrawing()
        Dim Lower As AttributeReference = Attr("A1", 180, 10, 0)
        Insert(Doc, "Label", 0, 0, Lower)
        Dim Wild As AttributeReference = Attr("B2", 180, 60, 0)
        Insert(Doc, "VALVE", 50, 0, Wild)
        Dim Digits As AttributeReference = Attr("C3", 180, 110, 0)
        Dim Whole As BlockReference = Insert(Doc, "TURN", 100, 0, Digits)
        Dim Anonymous As AttributeReference = Attr("D4", 180, 160, 0)
        Insert(Doc, "*U1", 150, 0, Anonymous)

        ' Expected results: the ";" line is a comment; "label" matches "Label" regardless of case,
        ' and the text after ' is ignored; "V*" comes first and leaves VALVE untouched even though
        ' "VALVE;1" follows; "2x" counts as type 2; the anonymous "*U1" is left alone, unlike the
        ' unlisted OTHER in the Type0 test.
        Run(False, "; block;type", "label;1 ' turned about the insertion point", "V*;9", "VALVE;1", "TURN;2x")

        AssertAt(-10, 0, 0, Lower)
        AssertAt(60, 0, 180, Wild)
        Assert.Equal(180 * Deg, Whole.Rotation, 6)
        ' Turning the TURN insert 180° about (100,0) moves (110,0) to (90,0) and its rotation from
        ' 180° to 0°.
        AssertAt(90, 0, 0, Digits)
        AssertAt(160, 0, 180, Anonymous)
    End Sub

    <Fact>
    Public Sub RotationRules_UpsideDownBetween90And270DegreesInTheCurrentView()
        Dim Doc As Document = NewDrawing()
        ' All four texts are at the origin. Only 200° lies strictly between 90° and 270°, so it
        ' alone is expected to become 20°. 90° and 270° are the boundaries and are kept.
        Dim Texts As DBText() = {90, 200, 270, 300}.Select(Function(RotationDeg) AddText(Doc, New DBText With {.Rotation = RotationDeg * Deg, .TextString = "T"})).ToArray

        Run(True, "NONE;9")

        ' The rotations are rounded in degrees, so that float noise from the radian conversion
        ' does not break the sequence compare.
        Assert.Equal({90, 20, 270, 300}, Texts.Select(Function(Tx) Math.Round(Tx.Rotation / Deg, 6)))

        ' With the view twisted by 180°, a 0° text reads upside down on screen and is expected to
        ' turn to 180°.
        Doc = NewDrawing(180)
        Dim Level As DBText = AddText(Doc, New DBText With {.Rotation = 0, .TextString = "T"})

        Run(True, "NONE;9")

        Assert.Equal(180 * Deg, Level.Rotation, 6)
    End Sub
End Class
