' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices): AutoCAD cannot run here.
' A drawing held in memory, with only the members that TORTERIO, its example and its tests call.
' As in AutoCAD, changing an object that is not open for write throws, and a transaction closes
' the objects it opened at its end. There is no undo (an uncommitted transaction keeps its
' changes), no file and nothing drawn; only texts can be moved and measured.
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Class RXClass
        Public ReadOnly Property DxfName As String

        Friend Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property

        ''' <summary>The stand-in erases nothing.</summary>
        Public ReadOnly Property IsErased As Boolean

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(Target.DxfName)
            End Get
        End Property
    End Structure

    Public MustInherit Class DBObject
        Friend ReadOnly DxfName As String
        Friend InDatabase As Boolean
        ' A new object is open for write until the transaction that it was added to ends.
        Private pWriteEnabled As Boolean = True

        Protected Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(InDatabase, New ObjectId(Me), New ObjectId())
            End Get
        End Property

        ''' <summary>The stand-in has no proxy objects.</summary>
        Public ReadOnly Property IsAProxy As Boolean

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return pWriteEnabled
            End Get
        End Property

        ''' <summary>
        ''' This UpgradeOpen only sets the flag, even on an object already open for write; AutoCAD
        ''' throws eWasOpenForWrite there.
        ''' </summary>
        Public Sub UpgradeOpen()
            pWriteEnabled = True
        End Sub

        Friend Sub Close()
            pWriteEnabled = False
        End Sub

        Friend Sub AssertWriteEnabled()
            If Not pWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite: " & DxfName)
        End Sub

        Protected Sub SetValue(Of T)(ByRef field As T, value As T)
            AssertWriteEnabled()
            field = value
        End Sub
    End Class

    ''' <summary>The objects that a table, block or insert owns, handed out as ObjectIds.</summary>
    Friend Class OwnedObjects(Of T As DBObject)
        Friend ReadOnly Items As New List(Of T)

        ''' <summary>
        ''' This Append accepts an object that is already in the database and adds it a second time,
        ''' where AutoCAD rejects an object that is already database-resident.
        ''' </summary>
        Friend Function Append(owner As DBObject, item As T) As ObjectId
            owner.AssertWriteEnabled()
            item.InDatabase = True
            Items.Add(item)
            Return item.ObjectId
        End Function

        Friend Function Ids() As IEnumerator
            Return Items.Select(Function(item) item.ObjectId).GetEnumerator()
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly opened As New List(Of DBObject)

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If id.IsNull Then Throw New ArgumentException("eNullObjectId")
            opened.Add(id.Target)
            If mode = OpenMode.ForWrite Then id.Target.UpgradeOpen()
            Return id.Target
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then opened.Add(obj)
        End Sub

        Public Sub Commit()
            Dispose()
        End Sub

        ''' <summary>Ends the transaction and closes its objects; with no undo here, changes stay.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each obj As DBObject In opened
                obj.Close()
            Next
            opened.Clear()
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Database
        Public ReadOnly Property TransactionManager As New TransactionManager
        Public ReadOnly Property BlockTableId As ObjectId

        ''' <summary>
        ''' noDocument is ignored here. In AutoCAD it decides whether the new database is tied to
        ''' the current document.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Dim table As New BlockTable With {.InDatabase = True}
            If buildDefaultDrawing Then
                table.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
                table.Add(New BlockTableRecord With {.Name = "*Paper_Space"})
            End If
            For Each id As ObjectId In table
                id.Target.Close()
            Next
            table.Close()
            BlockTableId = table.ObjectId
        End Sub
    End Class

    Public Class BlockTable
        Inherits DBObject
        Implements IEnumerable
        Private ReadOnly records As New OwnedObjects(Of BlockTableRecord)

        Friend Sub New()
            MyBase.New("TABLE")
        End Sub

        ''' <summary>The record of that name, case ignored as in AutoCAD.</summary>
        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim record As BlockTableRecord = records.Items.Find(Function(r) String.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase))
                If record Is Nothing Then Throw New KeyNotFoundException("eKeyNotFound: " & key)
                Return record.ObjectId
            End Get
        End Property

        Public Function Has(key As String) As Boolean
            Return records.Items.Exists(Function(r) String.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' A record whose name is already in the table is added again here, and the indexer then
        ''' returns only the first match; AutoCAD throws on a duplicate record name.
        ''' </summary>
        Public Function Add(value As BlockTableRecord) As ObjectId
            Return records.Append(Me, value)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return records.Ids()
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable
        Public Shared ReadOnly ModelSpace As String = "*Model_Space"
        Private ReadOnly entities As New OwnedObjects(Of Entity)
        Private pName As String = ""

        Public Sub New()
            MyBase.New("BLOCK_RECORD")
        End Sub

        Public Property Name As String
            Get
                Return pName
            End Get
            Set(value As String)
                SetValue(pName, value)
            End Set
        End Property

        ''' <summary>Model space and paper space are the layouts.</summary>
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return String.Equals(pName, ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(pName, "*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>Other names that start with '*', such as *U12, are anonymous blocks.</summary>
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return pName.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        ''' <summary>The stand-in attaches no external references.</summary>
        Public ReadOnly Property IsFromExternalReference As Boolean
        Public ReadOnly Property IsFromOverlayReference As Boolean

        Public Function AppendEntity(entity As Entity) As ObjectId
            Return entities.Append(Me, entity)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return entities.Ids()
        End Function
    End Class

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min
            MaxPoint = max
        End Sub
    End Structure

    Public MustInherit Class Entity
        Inherits DBObject

        Protected Sub New(dxfName As String)
            MyBase.New(dxfName)
        End Sub

        Public Overridable Sub TransformBy(transform As Matrix3d)
            Throw New NotSupportedException("The stand-in moves texts only.")
        End Sub

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New NotSupportedException("The stand-in measures texts only.")
            End Get
        End Property

        ''' <summary>Within 0..2π, as AutoCAD keeps a rotation; a rounding error short of a whole turn is 0.</summary>
        Friend Shared Function Normalized(angle As Double) As Double
            angle = angle Mod (2 * Math.PI)
            If angle < 0 Then angle += 2 * Math.PI
            If 2 * Math.PI - angle < 0.000000000001 Then angle = 0
            Return angle
        End Function

        ''' <summary>Moves a text's insertion point and turns its direction by transform.</summary>
        Friend Sub TurnText(ByRef origin As Point3d, ByRef rotation As Double, transform As Matrix3d)
            AssertWriteEnabled()
            Dim direction As Vector3d = New Vector3d(Math.Cos(rotation), Math.Sin(rotation), 0).TransformBy(transform)
            rotation = Normalized(Math.Atan2(direction.Y, direction.X))
            origin = origin.TransformBy(transform)
        End Sub

        ''' <summary>The axis-aligned box around a text: from its insertion point one height a
        ''' character along its rotation, and one height across it.</summary>
        Friend Shared Function TextBox(origin As Point3d, rotation As Double, height As Double, text As String) As Extents3d
            Dim width As Double = height * text.Length
            Dim c As Double = Math.Cos(rotation), s As Double = Math.Sin(rotation)
            Dim xs As Double() = {0, width * c, width * c - height * s, -height * s}
            Dim ys As Double() = {0, width * s, width * s + height * c, height * c}
            Return New Extents3d(New Point3d(origin.X + xs.Min, origin.Y + ys.Min, origin.Z), New Point3d(origin.X + xs.Max, origin.Y + ys.Max, origin.Z))
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Private pPosition As Point3d
        Private pRotation As Double

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            MyBase.New("INSERT")
            pPosition = position
            Me.BlockTableRecord = blockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub

        Public ReadOnly Property BlockTableRecord As ObjectId
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                SetValue(pPosition, value)
            End Set
        End Property

        ''' <summary>Turns the block's own geometry; as in AutoCAD, its attributes stay where they are.</summary>
        Public Property Rotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                SetValue(pRotation, Normalized(value))
            End Set
        End Property
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly owner As BlockReference
        Private ReadOnly attributes As New OwnedObjects(Of AttributeReference)

        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return attributes.Items.Count
            End Get
        End Property

        Public Function AppendAttribute(attributeReference As AttributeReference) As ObjectId
            Return attributes.Append(owner, attributeReference)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return attributes.Ids()
        End Function
    End Class

    Public Class DBText
        Inherits Entity
        Private pPosition As Point3d
        Private pRotation As Double
        Private pHeight As Double = 0.2
        Private pTextString As String = ""

        Public Sub New()
            MyBase.New("TEXT")
        End Sub

        Protected Sub New(dxfName As String)
            MyBase.New(dxfName)
        End Sub

        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                SetValue(pPosition, value)
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                SetValue(pRotation, Normalized(value))
            End Set
        End Property

        Public Property Height As Double
            Get
                Return pHeight
            End Get
            Set(value As Double)
                SetValue(pHeight, value)
            End Set
        End Property

        Public Property TextString As String
            Get
                Return pTextString
            End Get
            Set(value As String)
                SetValue(pTextString, value)
            End Set
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return TextBox(pPosition, pRotation, pHeight, pTextString)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            TurnText(pPosition, pRotation, transform)
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBText
        Private pTag As String = ""

        Public Sub New()
            MyBase.New("ATTRIB")
        End Sub

        Public Property Tag As String
            Get
                Return pTag
            End Get
            Set(value As String)
                SetValue(pTag, value)
            End Set
        End Property

        Public Property IsMTextAttribute As Boolean
        Public Property MTextAttribute As MText
    End Class

    Public Class MText
        Inherits Entity
        Private pLocation As Point3d
        Private pRotation As Double
        Private pTextHeight As Double = 0.2
        Private pContents As String = ""

        Public Sub New()
            MyBase.New("MTEXT")
        End Sub

        Public Property Location As Point3d
            Get
                Return pLocation
            End Get
            Set(value As Point3d)
                SetValue(pLocation, value)
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                SetValue(pRotation, Normalized(value))
            End Set
        End Property

        Public Property TextHeight As Double
            Get
                Return pTextHeight
            End Get
            Set(value As Double)
                SetValue(pTextHeight, value)
            End Set
        End Property

        Public Property Contents As String
            Get
                Return pContents
            End Get
            Set(value As String)
                SetValue(pContents, value)
            End Set
        End Property

        ''' <summary>The text without format codes; the stand-in reads none, so it is the contents.</summary>
        Public ReadOnly Property Text As String
            Get
                Return pContents
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return TextBox(pLocation, pRotation, pTextHeight, pContents)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            TurnText(pLocation, pRotation, transform)
        End Sub
    End Class

    Public Class ViewTableRecord
        ''' <summary>The view's turn about its direction, in radians.</summary>
        Public Property ViewTwist As Double
    End Class

End Namespace
