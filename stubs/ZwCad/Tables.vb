' ZWCAD stand-in: the drawing's tables, entities and the Database itself, held in memory.
' Written from CallaLix's own calls; not the maker's API.
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Runtime

Namespace ZwSoft.ZwCAD.Colors
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByAci = 195
    End Enum

    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Private Sub New(method As ColorMethod, index As Short)
            ColorMethod = method
            ColorIndex = index
        End Sub
        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Return New Color(method, index)
        End Function
    End Class
End Namespace

Namespace ZwSoft.ZwCAD.DatabaseServices

    ''' <summary>A table of named records (blocks, layers).</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend Records As New List(Of SymbolTableRecord)
        Friend Overrides Sub CloneReset()
            MyBase.CloneReset()
            Records = New List(Of SymbolTableRecord)
        End Sub
        Friend Function Find(name As String) As SymbolTableRecord
            Return Records.FirstOrDefault(Function(r) Not r.Erased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = Find(name)
                If r Is Nothing Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, name)
                Return r.ObjectId
            End Get
        End Property
        Public Function Add(record As SymbolTableRecord) As ObjectId
            AssertWrite()
            If Has(record.Name) Then Throw New Runtime.Exception(ErrorStatus.DuplicateKey, record.Name)
            Db.AddObject(record, Me)
            Records.Add(record)
            Return record.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Where(Function(r) Not r.Erased).Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Private _name As String = ""
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                AssertWrite()
                _name = value
            End Set
        End Property
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend Entities As New List(Of Entity)
        Friend Origin As Point3d
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property
        Friend Overrides Sub CloneReset()
            MyBase.CloneReset()
            Entities = New List(Of Entity)
        End Sub
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.StartsWith(ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public Function AppendEntity(ent As Entity) As ObjectId
            AssertWrite()
            Db.AddObject(ent, Me)
            If Not ent.HasLayer Then ent.SetLayerRaw(Db.ClayerObj.Name)
            Entities.Add(ent)
            Return ent.ObjectId
        End Function
        ''' <summary>The draw order table, kept in the extension dictionary as ACAD_SORTENTS.</summary>
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If ExtDict Is Nothing Then
                    Dim w = WriteEnabled
                    WriteEnabled = True
                    CreateExtensionDictionary()
                    WriteEnabled = w
                End If
                If Not ExtDict.Contains("ACAD_SORTENTS") Then
                    Dim w = ExtDict.WriteEnabled
                    ExtDict.WriteEnabled = True
                    ExtDict.SetAt("ACAD_SORTENTS", New DrawOrderTable() With {.Block = Me})
                    ExtDict.WriteEnabled = w
                End If
                Return ExtDict.GetAt("ACAD_SORTENTS")
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Where(Function(e) Not e.Erased).Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        ''' <summary>
        ''' Color, IsFrozen, IsLocked, IsOff and IsPlottable take a new value with no write check in
        ''' this stub. In ZWCAD, changing a layer record opened for read throws NotOpenForWrite.
        ''' Only Name checks here.
        ''' </summary>
        Public Property Color As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
        Public Property IsFrozen As Boolean
        Public Property IsLocked As Boolean
        Public Property IsOff As Boolean
        Public Property IsPlottable As Boolean = True
        ' Named only by code that no job reaches: plain declarations.
        Public Property ViewportVisibilityDefault As Boolean
        Public ReadOnly Property IsUsed As Boolean
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER"
            End Get
        End Property
    End Class

    ''' <summary>The order in which a block's entities are drawn, first at the bottom.</summary>
    Public Class DrawOrderTable
        Inherits DBObject
        Friend Block As BlockTableRecord
        Friend Order As New List(Of Entity)
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "SORTENTSTABLE"
            End Get
        End Property
        ''' <summary>The full order: the kept order, then the block's other entities as appended.</summary>
        Friend Function FullOrder() As List(Of Entity)
            Dim all = New List(Of Entity)(Order.Where(Function(e) Not e.Erased))
            all.AddRange(Block.Entities.Where(Function(e) Not e.Erased AndAlso Not all.Contains(e)))
            Return all
        End Function
        Public Sub MoveToBottom(ids As ObjectIdCollection)
            AssertWrite()
            Dim moved = ids.Select(Function(i) DirectCast(i.Obj, Entity)).ToList()
            Order = moved.Concat(FullOrder().Where(Function(e) Not moved.Contains(e))).ToList()
        End Sub
    End Class

    ''' <summary>Any entity; a kind the stand-in does not model keeps its DXF group codes.</summary>
    Public Class Entity
        Inherits DBObject
        Friend Kind As String
        Friend Codes As New List(Of TypedValue)
        Private _layer As String
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return If(Kind, MyBase.DxfName)
            End Get
        End Property
        Friend Overrides Sub CloneReset()
            MyBase.CloneReset()
            Codes = New List(Of TypedValue)(Codes)
        End Sub
        ''' <summary>A new entity takes the drawing's current layer when it is appended, unless one was set.</summary>
        Public Property Layer As String
            Get
                Return If(_layer, "0")
            End Get
            Set(value As String)
                AssertWrite()
                If Db IsNot Nothing AndAlso Not Db.LayerTable.Has(value) Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, value)
                _layer = value
            End Set
        End Property
        Friend Sub SetLayerRaw(name As String)
            _layer = name
        End Sub
        Friend ReadOnly Property HasLayer As Boolean
            Get
                Return _layer IsNot Nothing
            End Get
        End Property
    End Class

    Public Class Polyline
        Inherits Entity
        Friend Vertices As New List(Of Point2d)
        Friend Closed As Boolean
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property
        Public Function GetPoint2dAt(index As Integer) As Point2d
            If index < 0 OrElse index >= Vertices.Count Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "vertex " & index)
            Return Vertices(index)
        End Function
    End Class

    Public Class AttributeDefinition
        Inherits Entity
        ''' <summary>
        ''' These properties also change with no write check here, unlike the host, which throws
        ''' NotOpenForWrite on an attribute definition opened for read.
        ''' </summary>
        Public Property Tag As String = ""
        Public Property TextString As String = ""
        Public Property Constant As Boolean
        Public Property Position As Point3d
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property
    End Class

    Public Class AttributeReference
        Inherits Entity
        Public Property Tag As String = ""
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property
        Public Sub SetAttributeFromBlock(def As AttributeDefinition, transform As Matrix3d)
            Tag = def.Tag
            TextString = def.TextString
            Position = transform.Apply(def.Position)
            SetLayerRaw(def.Layer)
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly _owner As BlockReference
        Friend ReadOnly Items As New List(Of AttributeReference)
        Friend Sub New(owner As BlockReference)
            _owner = owner
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Function AppendAttribute(att As AttributeReference) As ObjectId
            _owner.AssertWrite()
            If _owner.Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "block reference not in a database")
            _owner.Db.AddObject(att, _owner)
            Items.Add(att)
            Return att.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Items.Where(Function(a) Not a.Erased).Select(Function(a) a.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        ''' <summary>
        ''' Position, Rotation and ScaleFactors change with no write check in this stub. In the
        ''' host, changing them on a reference opened for read throws NotOpenForWrite.
        ''' </summary>
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Friend Block As BlockTableRecord
        Public ReadOnly Property AttributeCollection As AttributeCollection
        Friend Sub ResetAttributes()
            _AttributeCollection = New AttributeCollection(Me)
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property
        Public Sub New(position As Point3d, blockId As ObjectId)
            Me.Position = position
            Block = TryCast(blockId.Obj, BlockTableRecord)
            AttributeCollection = New AttributeCollection(Me)
        End Sub
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return If(Block Is Nothing, ObjectId.Null, Block.ObjectId)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Block?.Name
            End Get
        End Property
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return New Matrix3d(Position, Rotation, ScaleFactors)
            End Get
        End Property
    End Class

    Public Class RasterImageDef
        Inherits DBObject
        Public Property SourceFileName As String
        Friend Loaded As Boolean
        ' Named only by code that no job reaches: a plain declaration.
        Public ReadOnly Property ResolutionMMPerPixel As Vector2d
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "IMAGEDEF"
            End Get
        End Property
        Public Sub Load()
            If Not IO.File.Exists(SourceFileName) Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, SourceFileName)
            Loaded = True
        End Sub
        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return Loaded
            End Get
        End Property
        Public Shared Function GetImageDictionary(db As Database) As ObjectId
            Dim nod = db.Nod
            Return If(nod.Contains("ACAD_IMAGE_DICT"), nod.GetAt("ACAD_IMAGE_DICT"), ObjectId.Null)
        End Function
        Public Shared Function CreateImageDictionary(db As Database) As ObjectId
            Dim existing = GetImageDictionary(db)
            If Not existing.IsNull Then Return existing
            Dim w = db.Nod.WriteEnabled
            db.Nod.WriteEnabled = True
            Dim id = db.Nod.SetAt("ACAD_IMAGE_DICT", New DBDictionary())
            db.Nod.WriteEnabled = w
            Return id
        End Function
    End Class

    Public Class RasterImage
        Inherits Entity
        Private Shared _reactors As Boolean
        ''' <summary>
        ''' ImageDefId, Orientation, Rotation and Fade are plain properties here, settable with no
        ''' write check, unlike the host, which throws NotOpenForWrite on an image opened for read.
        ''' </summary>
        Public Property ImageDefId As ObjectId
        Public Property Orientation As CoordinateSystem3d
        Public Property Rotation As Double
        Public Property Fade As Byte
        ' Named only by code that no job reaches: plain declarations.
        Public ReadOnly Property ImageWidth As Integer
        Public ReadOnly Property ImageHeight As Integer
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "IMAGE"
            End Get
        End Property
        Public Shared Sub EnableReactors(enable As Boolean)
            _reactors = enable
        End Sub
        ''' <summary>Links the image to its definition, which must be open for write: the definition lists the image among its reactors.</summary>
        Public Sub AssociateRasterDef(def As RasterImageDef)
            If _reactors Then def.AssertWrite()
            ImageDefId = def.ObjectId
            If _reactors AndAlso Not def.Reactors.Contains(Me) Then def.Reactors.Add(Me)
        End Sub
    End Class

    Public Class SymbolUtilityServices
        Public Shared Function GetBlockNameFromInsertPathName(pathName As String) As String
            Return IO.Path.GetFileNameWithoutExtension(pathName)
        End Function
    End Class

End Namespace

Namespace ZwSoft.ZwCAD.DatabaseServices
    ''' <summary>Named only by code that no job reaches: a plain declaration.</summary>
    Public Class Viewport
        Inherits Entity
    End Class
End Namespace
