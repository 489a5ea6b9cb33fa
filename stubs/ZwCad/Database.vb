' ZWCAD stand-in: a drawing held in memory, kept on disk as DXF text whatever the file's extension.
' Written from CallaLix's own calls; not the maker's API.
Imports ZwSoft.ZwCAD.Runtime

Namespace ZwSoft.ZwCAD.DatabaseServices

    Public Class Database
        Implements IDisposable
        Friend Objects As New Dictionary(Of Long, DBObject)
        Friend NextHandle As Long = 1
        Friend BlockTableObj As BlockTable
        Friend LayerTable As LayerTable
        Friend Nod As DBDictionary
        Friend ClayerObj As LayerTableRecord
        ''' <summary>CLASSES section of the file read: DXF name to (class name, application name).</summary>
        Friend Classes As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property TransactionManager As New TransactionManager()
        Public Property Insunits As UnitsValue
        Public Property Filename As String = ""
        Public ReadOnly Property SecurityParameters As SecurityParameters
        Public ReadOnly Property LayerStateManager As New LayerStateManager()
        ' Named only by code that no job reaches: a plain declaration.
        Public Property Measurement As MeasurementValue

        Public Sub New()
            Me.New(True, False)
        End Sub

        ''' <summary>With <paramref name="buildDefaultDrawing"/> False the drawing stays empty until a file is read.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            ' noDocument is ignored in this stub, unlike ZWCAD, where it decides whether the
            ' drawing is tied to the current document.
            If buildDefaultDrawing Then EnsureDefaults()
        End Sub

        ''' <summary>Creates the block table with both spaces, the layer table with "0" and the named objects dictionary where missing.</summary>
        Friend Sub EnsureDefaults()
            If BlockTableObj Is Nothing Then
                BlockTableObj = New BlockTable()
                AddObject(BlockTableObj, Nothing)
            End If
            If LayerTable Is Nothing Then
                LayerTable = New LayerTable()
                AddObject(LayerTable, Nothing)
            End If
            If Nod Is Nothing Then
                Nod = New DBDictionary()
                AddObject(Nod, Nothing)
            End If
            For Each name In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                If Not BlockTableObj.Has(name) Then
                    Dim btr As New BlockTableRecord()
                    btr.Name = name
                    AddObject(btr, BlockTableObj)
                    BlockTableObj.Records.Add(btr)
                End If
            Next
            If Not LayerTable.Has("0") Then
                Dim l As New LayerTableRecord()
                l.Name = "0"
                AddObject(l, LayerTable)
                LayerTable.Records.Add(l)
            End If
            If ClayerObj Is Nothing Then ClayerObj = DirectCast(LayerTable.Find("0"), LayerTableRecord)
            For Each o In Objects.Values
                o.WriteEnabled = False
            Next
        End Sub

        ''' <summary>Makes <paramref name="obj"/> part of this drawing, with a new handle unless it already has one.</summary>
        Friend Sub AddObject(obj As DBObject, owner As DBObject)
            If obj.HandleValue = 0 OrElse Objects.ContainsKey(obj.HandleValue) Then
                obj.HandleValue = NextHandle
            End If
            NextHandle = Math.Max(NextHandle, obj.HandleValue + 1)
            obj.Db = Me
            obj.Owner = owner
            Objects(obj.HandleValue) = obj
        End Sub

        Friend Sub Clear()
            Objects.Clear()
            Classes.Clear()
            NextHandle = 1
            BlockTableObj = Nothing
            LayerTable = Nothing
            Nod = Nothing
            ClayerObj = Nothing
        End Sub

        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return DirectCast(BlockTableObj.Find(BlockTableRecord.ModelSpace), BlockTableRecord)
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return BlockTableObj.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return LayerTable.ObjectId
            End Get
        End Property
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return Nod.ObjectId
            End Get
        End Property
        ''' <summary>
        ''' Always gives model space in this stub, unlike ZWCAD, where it follows the active layout.
        ''' </summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return ModelSpace.ObjectId
            End Get
        End Property
        Public Property Clayer As ObjectId
            Get
                Return ClayerObj.ObjectId
            End Get
            Set(value As ObjectId)
                Dim l = TryCast(value.Obj, LayerTableRecord)
                If l Is Nothing OrElse l.Db IsNot Me Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "not a layer of this drawing")
                ClayerObj = l
            End Set
        End Property
        Public ReadOnly Property Handseed As Handle
            Get
                Return New Handle(NextHandle)
            End Get
        End Property

        ''' <summary>
        ''' createIfNotFound and identifier are ignored, so a handle with no object always throws
        ''' KeyNotFound.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim obj As DBObject = Nothing
            If Not Objects.TryGetValue(objHandle.Value, obj) Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "handle " & objHandle.ToString())
            Return obj.ObjectId
        End Function

        ''' <summary>
        ''' The mode, allowCPConversion and password are ignored by both overloads, and DxfIn
        ''' ignores its log file name.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            Read(fileName)
        End Sub
        Public Sub ReadDwgFile(fileName As String, share As IO.FileShare, allowCPConversion As Boolean, password As String)
            Read(fileName)
        End Sub
        Public Sub DxfIn(fileName As String, logFilename As String)
            Read(fileName)
        End Sub
        Private Sub Read(fileName As String)
            If Not IO.File.Exists(fileName) Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, fileName)
            DxfFile.Read(Me, fileName)
        End Sub
        ''' <summary>
        ''' The body is empty, unlike ZWCAD, which loads the rest of the drawing and releases the
        ''' file.
        ''' </summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>
        ''' precision and version are ignored, and SaveAs likewise ignores its backup flag, version
        ''' and security arguments.
        ''' </summary>
        Public Sub DxfOut(fileName As String, precision As Integer, version As DwgVersion)
            DxfFile.Write(Me, fileName)
        End Sub
        Public Sub SaveAs(fileName As String, bBakAndRename As Boolean, version As DwgVersion, security As SecurityParameters)
            DxfFile.Write(Me, fileName)
            Filename = fileName
        End Sub

        ''' <summary>Makes a block definition named <paramref name="blockName"/> of the source drawing's model space.</summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' preserveSourceDatabase is ignored, and layers are copied by name and color only,
            ' unlike ZWCAD, which brings over every layer property.
            If BlockTableObj.Has(blockName) Then Throw New Runtime.Exception(ErrorStatus.DuplicateKey, blockName)
            For Each l As LayerTableRecord In dataBase.LayerTable.Records
                If Not LayerTable.Has(l.Name) Then
                    Dim nl As New LayerTableRecord()
                    nl.Name = l.Name
                    nl.Color = l.Color
                    AddObject(nl, LayerTable)
                    LayerTable.Records.Add(nl)
                    nl.WriteEnabled = False
                End If
            Next
            Dim blocks As New Dictionary(Of BlockTableRecord, BlockTableRecord)
            For Each b As BlockTableRecord In dataBase.BlockTableObj.Records
                If b.IsLayout Then Continue For
                If BlockTableObj.Has(b.Name) Then
                    blocks(b) = DirectCast(BlockTableObj.Find(b.Name), BlockTableRecord)
                Else
                    blocks(b) = NewBlock(b.Name)
                End If
            Next
            Dim target = NewBlock(blockName)
            blocks(dataBase.ModelSpace) = target
            For Each pair In blocks
                If pair.Value.Entities.Count > 0 Then Continue For
                For Each e In pair.Key.Entities.Where(Function(x) Not x.Erased)
                    CopyEntity(e, pair.Value, blocks)
                Next
            Next
            Return target.ObjectId
        End Function
        Private Function NewBlock(name As String) As BlockTableRecord
            Dim btr As New BlockTableRecord()
            btr.Name = name
            AddObject(btr, BlockTableObj)
            BlockTableObj.Records.Add(btr)
            btr.WriteEnabled = False
            Return btr
        End Function
        Private Sub CopyEntity(e As Entity, owner As BlockTableRecord, blocks As Dictionary(Of BlockTableRecord, BlockTableRecord))
            Dim copy = DirectCast(e.WblockCloneRaw(), Entity)
            AddObject(copy, owner)
            owner.Entities.Add(copy)
            Dim br = TryCast(copy, BlockReference)
            If br IsNot Nothing Then
                Dim mapped As BlockTableRecord = Nothing
                If br.Block IsNot Nothing AndAlso blocks.TryGetValue(br.Block, mapped) Then br.Block = mapped
                Dim atts = DirectCast(e, BlockReference).AttributeCollection.Items.ToList()
                br.ResetAttributes()
                For Each a In atts
                    Dim ac = DirectCast(a.WblockCloneRaw(), AttributeReference)
                    AddObject(ac, br)
                    br.AttributeCollection.Items.Add(ac)
                    ac.WriteEnabled = False
                Next
            End If
            copy.WriteEnabled = False
        End Sub

        ''' <summary>Frees the drawing: its objects are gone, so a later use of it fails.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub
    End Class

    Public Enum MeasurementValue
        English = 0
        Metric = 1
    End Enum

    Public Enum LayerStateMasks
        None = 0
        [On] = 1
        Frozen = 2
        Locked = 4
        Plot = 8
        NewViewport = 16
        Color = 32
        LineType = 64
        LineWeight = 128
        PlotStyle = 256
        CurrentViewport = 512
    End Enum

    ''' <summary>Layer states: named only by code that no job reaches; plain declarations.</summary>
    Public Class LayerStateManager
        Public Function HasLayerState(name As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Sub SaveLayerState(name As String, mask As LayerStateMasks, viewportId As ObjectId)
            Throw New NotImplementedException()
        End Sub
        Public Sub DeleteLayerState(name As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub ExportLayerState(name As String, fileName As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub ImportLayerState(fileName As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub RestoreLayerState(name As String, viewportId As ObjectId, restoreFlags As Integer, mask As LayerStateMasks)
            Throw New NotImplementedException()
        End Sub
        Public Function GetLayerStateMask(name As String) As LayerStateMasks
            Throw New NotImplementedException()
        End Function
        Public Function GetLayerStateLayers(name As String, invert As Boolean) As System.Collections.ArrayList
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
