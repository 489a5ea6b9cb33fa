' ZWCAD stand-in: reads and writes a drawing as DXF text.
' Written from CallaLix's own calls and the DXF file format; not the maker's API.
'
' What the stand-in keeps on disk, whatever the file's extension: ASCII DXF, a group code line (right-aligned
' in 3 characters) then a value line, CRLF, UTF-8. Conventions:
' - Written sections: HEADER ($ACADVER AC1027, $HANDSEED, $INSUNITS), CLASSES (one CLASS per proxy DXF name),
'   TABLES (LAYER and BLOCK_RECORD only; the other tables are read over and not kept), BLOCKS, ENTITIES, OBJECTS.
' - Group values are typed by code range (ParseValue). Binary chunks (310-319, 1004) are Byte(), written back
'   as uppercase hex; 290-299 are Boolean, written 1 / 0.
' - BLOCK, ENDBLK and SEQEND are not objects of the stand-in: each write gives them new handles.
' - An entity keeps in Codes all its group codes but the common ones (5, 330, 8, 67, 102 groups, XData). For
'   the kinds modelled (LWPOLYLINE, INSERT, ATTRIB, ATTDEF, IMAGE) the modelled codes are written from the
'   members, in the place of the kept ones. POLYLINE keeps its VERTEX ... SEQEND records as codes, "0 VERTEX"
'   pairs included.
' - XRECORD: 100 AcDbXrecord, 280 1 (cloning flag, skipped on reading), then the data.
' - GEODATA: 100 AcDbGeoData, 40 HorizentalUnitsScale, 70 HorizontalUnits, 41 VerticalUnitsScale,
'   71 VerticalUnits, 3 GeoRSSTag, 1 CoordinateSystem (one line). On reading, without a code 1 the 303 chunks
'   and the 301 make the coordinate system; other codes are ignored.
' - SORTENTSTABLE: 100 AcDbSortentsTable, 330 block, then 331 entity / 5 sort handle pairs.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Runtime

''' <summary>
''' Converts a Database to ASCII DXF text and back. Reader splits the lines into parallel lists of
''' codes and values and walks them section by section. For each record it builds an object, adds it
''' to the database and queues its record in Pending. After the whole file is read, Resolve links
''' the handles that may point forward: owners of OBJECTS records, extension dictionaries, reactors,
''' dictionary entries, INSERT blocks, image definitions and draw orders. Writer appends pairs to
''' one StringBuilder and puts the HEADER in front at the end, so $HANDSEED counts the handles that
''' BLOCK, ENDBLK and SEQEND took.
''' </summary>
Friend Module DxfFile
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Sub Read(db As Database, fileName As String)
        Dim r As New Reader(db, File.ReadAllLines(fileName), fileName)
        r.Run()
    End Sub

    Sub Write(db As Database, fileName As String)
        Dim w As New Writer(db)
        File.WriteAllText(fileName, w.Run(), New UTF8Encoding(False))
    End Sub

    ''' <summary>The value of a group, typed by the range of its code.</summary>
    Private Function ParseValue(code As Integer, text As String) As TypedValue
        Dim t = text.Trim()
        Select Case code
            Case 10 To 59, 110 To 149, 210 To 239, 460 To 469, 1010 To 1059
                Dim d As Double
                If Double.TryParse(t, NumberStyles.Float, Inv, d) Then Return New TypedValue(code, d)
            Case 60 To 79, 170 To 179, 270 To 289, 370 To 389, 400 To 409, 1060 To 1070
                Dim s As Short
                If Short.TryParse(t, NumberStyles.Integer, Inv, s) Then Return New TypedValue(code, s)
            Case 90 To 99, 420 To 429, 440 To 459, 1071
                Dim i As Integer
                If Integer.TryParse(t, NumberStyles.Integer, Inv, i) Then Return New TypedValue(code, i)
            Case 160 To 169
                Dim l As Long
                If Long.TryParse(t, NumberStyles.Integer, Inv, l) Then Return New TypedValue(code, l)
            Case 290 To 299
                Dim i As Integer
                If Integer.TryParse(t, NumberStyles.Integer, Inv, i) Then Return New TypedValue(code, i <> 0)
            Case 310 To 319, 1004
                Dim b = HexToBytes(t)
                If b IsNot Nothing Then Return New TypedValue(code, b)
        End Select
        Return New TypedValue(code, text)
    End Function

    Private Function HexToBytes(s As String) As Byte()
        If s.Length Mod 2 <> 0 Then Return Nothing
        Dim b(s.Length \ 2 - 1) As Byte
        For i = 0 To b.Length - 1
            If Not Byte.TryParse(s.Substring(2 * i, 2), NumberStyles.HexNumber, Inv, b(i)) Then Return Nothing
        Next
        Return b
    End Function

    Private Function FormatValue(v As Object) As String
        If v Is Nothing Then Return ""
        If TypeOf v Is Byte() Then Return BitConverter.ToString(DirectCast(v, Byte())).Replace("-", "")
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Double Then
            Dim d = DirectCast(v, Double)
            Dim s = d.ToString("R", Inv)
            ' "R" may lose the last bit on some runtimes; 17 digits always read back the same.
            If Double.Parse(s, Inv) <> d Then s = d.ToString("G17", Inv)
            Return s
        End If
        If TypeOf v Is Single Then Return DirectCast(v, Single).ToString("R", Inv)
        If TypeOf v Is ObjectId Then Return HandleText(DirectCast(v, ObjectId).Obj)
        If TypeOf v Is [Enum] Then Return Convert.ToInt64(v).ToString(Inv)
        Return Convert.ToString(v, Inv)
    End Function

    Private Function HandleText(obj As DBObject) As String
        Return If(obj Is Nothing, "0", obj.HandleValue.ToString("X"))
    End Function

    Private Function ParseHandle(s As String) As Long
        Dim h As Long
        If s IsNot Nothing AndAlso Long.TryParse(s.Trim(), NumberStyles.HexNumber, Inv, h) Then Return h
        Return 0
    End Function

    Private Function AsDouble(v As Object, def As Double) As Double
        If TypeOf v Is Double Then Return CDbl(v)
        Return def
    End Function

    Private Function AsInteger(v As Object, def As Integer) As Integer
        If TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long Then Return CInt(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        Return def
    End Function

    ''' <summary>The first value of <paramref name="code"/> among <paramref name="codes"/>, or Nothing.</summary>
    Private Function First(codes As List(Of TypedValue), code As Integer) As Object
        For Each c In codes
            If c.TypeCode = code Then Return c.Value
        Next
        Return Nothing
    End Function

    ''' <summary>One record of the file, "0 NAME" up to the next code 0, split into its common part and its data.</summary>
    Private Class Rec
        Public Name As String
        Public Handle As Long
        Public OwnerHandle As Long
        Public XDictHandle As Long
        Public ReadOnly Reactors As New List(Of Long)
        Public Layer As String
        Public PaperSpace As Boolean
        Public ReadOnly Codes As New List(Of TypedValue)
        Public XData As List(Of TypedValue)
        Public Function Str(code As Integer) As String
            Dim v = First(Codes, code)
            Return If(v Is Nothing, Nothing, FormatValue(v))
        End Function
        Public Function Dbl(code As Integer, def As Double) As Double
            Return AsDouble(First(Codes, code), def)
        End Function
        Public Function Int(code As Integer, def As Integer) As Integer
            Return AsInteger(First(Codes, code), def)
        End Function
        Public Function Point(code As Integer) As Point3d
            Return New Point3d(Dbl(code, 0), Dbl(code + 10, 0), Dbl(code + 20, 0))
        End Function
    End Class

    Private Class Reader
        Private ReadOnly Db As Database
        Private ReadOnly Codes As New List(Of Integer)
        Private ReadOnly Values As New List(Of String)
        Private Pos As Integer
        Private HandSeed As Long
        ''' <summary>Objects read, with the record whose owner, extension dictionary and reactors wait for the end.</summary>
        Private ReadOnly Pending As New List(Of Tuple(Of DBObject, Rec, Boolean))
        Private ReadOnly DictEntries As New List(Of Tuple(Of DBDictionary, String, Long))
        Private ReadOnly InsertBlocks As New List(Of Tuple(Of BlockReference, String))
        Private ReadOnly ImageDefs As New List(Of Tuple(Of RasterImage, Long))
        Private ReadOnly SortTables As New List(Of Tuple(Of DrawOrderTable, Long, List(Of Long)))

        Sub New(db As Database, lines As String(), fileName As String)
            Me.Db = db
            For i = 0 To lines.Length - 2 Step 2
                Dim code As Integer
                If Not Integer.TryParse(lines(i).Trim(), NumberStyles.Integer, Inv, code) Then
                    Throw New ZwSoft.ZwCAD.Runtime.Exception(ErrorStatus.InvalidInput, "not a DXF text file: " & fileName)
                End If
                Codes.Add(code)
                Values.Add(lines(i + 1))
                If code = 0 AndAlso lines(i + 1).Trim() = "EOF" Then Exit For
            Next
            Dim k = Codes.FindIndex(Function(c) c <> 999)
            If k < 0 OrElse Codes(k) <> 0 OrElse Values(k).Trim() <> "SECTION" Then
                Throw New ZwSoft.ZwCAD.Runtime.Exception(ErrorStatus.InvalidInput, "not a DXF text file: " & fileName)
            End If
        End Sub

        Sub Run()
            Db.Clear()
            ' Objects made here before their file's handles are read take handles above all those of the file.
            Dim maxHandle As Long = 0
            For i = 0 To Codes.Count - 1
                If (Codes(i) = 5 OrElse Codes(i) = 105) AndAlso (i = 0 OrElse Codes(i - 1) <> 9) Then maxHandle = Math.Max(maxHandle, ParseHandle(Values(i)))
            Next
            Db.NextHandle = maxHandle + 1
            While Pos < Codes.Count
                If At("SECTION") Then
                    Pos += 1
                    Dim name = ""
                    If Pos < Codes.Count AndAlso Codes(Pos) = 2 Then
                        name = Values(Pos).Trim().ToUpperInvariant()
                        Pos += 1
                    End If
                    Select Case name
                        Case "HEADER" : ReadHeader()
                        Case "CLASSES" : ReadClasses()
                        Case "TABLES" : ReadTables()
                        Case "BLOCKS" : ReadBlocks()
                        Case "ENTITIES" : ReadEntities()
                        Case "OBJECTS" : ReadObjects()
                        Case Else
                            While InSection()
                                NextRec(False)
                            End While
                    End Select
                    If At("ENDSEC") Then Pos += 1
                ElseIf At("EOF") Then
                    Exit While
                Else
                    Pos += 1
                End If
            End While
            Resolve()
            Db.NextHandle = Math.Max(Db.NextHandle, HandSeed)
            Db.EnsureDefaults()
        End Sub

        Private Function At(name As String) As Boolean
            Return Pos < Codes.Count AndAlso Codes(Pos) = 0 AndAlso String.Equals(Values(Pos).Trim(), name, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>True while a record of the current section follows.</summary>
        Private Function InSection() As Boolean
            While Pos < Codes.Count AndAlso Codes(Pos) <> 0
                Pos += 1
            End While
            Return Pos < Codes.Count AndAlso Not At("ENDSEC") AndAlso Not At("EOF") AndAlso Not At("SECTION")
        End Function

        ''' <summary>Reads the record at Pos (a code 0) and splits it; Pos goes to the next code 0.</summary>
        Private Function NextRec(entity As Boolean) As Rec
            Dim r As New Rec With {.Name = Values(Pos).Trim().ToUpperInvariant()}
            Pos += 1
            Dim a = Pos
            While Pos < Codes.Count AndAlso Codes(Pos) <> 0
                Pos += 1
            End While
            Dim b = Pos
            Dim handleCode = If(r.Name = "DIMSTYLE", 105, 5)
            Dim gotHandle = False, gotOwner = False, gotLayer = False, seen100 = False
            Dim k = a
            While k < b
                Dim c = Codes(k), v = Values(k)
                If c = 1001 Then
                    r.XData = New List(Of TypedValue)
                    For j = k To b - 1
                        r.XData.Add(ParseValue(Codes(j), Values(j)))
                    Next
                    Exit While
                ElseIf c = handleCode AndAlso Not gotHandle Then
                    gotHandle = True
                    r.Handle = ParseHandle(v)
                ElseIf c = 102 AndAlso v.Trim().StartsWith("{") Then
                    Dim group = v.Trim()
                    Dim e = k + 1
                    While e < b AndAlso Not (Codes(e) = 102 AndAlso Values(e).Trim() = "}")
                        e += 1
                    End While
                    If group = "{ACAD_XDICTIONARY" Then
                        For j = k + 1 To e - 1
                            If Codes(j) = 360 Then r.XDictHandle = ParseHandle(Values(j))
                        Next
                    ElseIf group = "{ACAD_REACTORS" Then
                        For j = k + 1 To e - 1
                            If Codes(j) = 330 Then r.Reactors.Add(ParseHandle(Values(j)))
                        Next
                    Else
                        For j = k To Math.Min(e, b - 1)
                            r.Codes.Add(ParseValue(Codes(j), Values(j)))
                        Next
                    End If
                    k = e
                ElseIf c = 330 AndAlso Not gotOwner AndAlso Not seen100 Then
                    gotOwner = True
                    r.OwnerHandle = ParseHandle(v)
                ElseIf entity AndAlso c = 8 AndAlso Not gotLayer Then
                    gotLayer = True
                    r.Layer = v
                ElseIf entity AndAlso c = 67 Then
                    r.PaperSpace = AsInteger(ParseValue(c, v).Value, 0) <> 0
                Else
                    If c = 100 Then seen100 = True
                    r.Codes.Add(ParseValue(c, v))
                End If
                k += 1
            End While
            Return r
        End Function

        ''' <summary>Reads the record at Pos as it is, "0 NAME" pair included.</summary>
        Private Function NextRaw() As List(Of TypedValue)
            Dim list As New List(Of TypedValue) From {New TypedValue(0, Values(Pos).Trim())}
            Pos += 1
            While Pos < Codes.Count AndAlso Codes(Pos) <> 0
                list.Add(ParseValue(Codes(Pos), Values(Pos)))
                Pos += 1
            End While
            Return list
        End Function

        Private Sub Register(obj As DBObject, r As Rec, owner As DBObject, ownedByStructure As Boolean)
            If r.Handle <> 0 Then obj.HandleValue = r.Handle
            Db.AddObject(obj, owner)
            If r.XData IsNot Nothing Then obj.XDataBuffer = New ResultBuffer(r.XData.ToArray())
            Pending.Add(Tuple.Create(obj, r, ownedByStructure))
        End Sub

        Private Function Lookup(handle As Long) As DBObject
            Dim obj As DBObject = Nothing
            If handle <> 0 Then Db.Objects.TryGetValue(handle, obj)
            Return obj
        End Function

        ''' <summary>The block record named <paramref name="name"/>, made (with the block table) if missing.</summary>
        Private Function GetBlock(name As String) As BlockTableRecord
            If Db.BlockTableObj Is Nothing Then
                Db.BlockTableObj = New BlockTable()
                Db.AddObject(Db.BlockTableObj, Nothing)
            End If
            Dim btr = DirectCast(Db.BlockTableObj.Find(name), BlockTableRecord)
            If btr Is Nothing Then
                btr = New BlockTableRecord()
                btr.Name = name
                Db.AddObject(btr, Db.BlockTableObj)
                Db.BlockTableObj.Records.Add(btr)
            End If
            Return btr
        End Function

        ''' <summary>
        ''' Of the header variables, only $INSUNITS and $HANDSEED are kept. Every other variable is
        ''' read over and dropped, whereas ZWCAD keeps the drawing's header variables.
        ''' </summary>
        Private Sub ReadHeader()
            Dim variable = ""
            While Pos < Codes.Count AndAlso Codes(Pos) <> 0
                Dim c = Codes(Pos), v = Values(Pos).Trim()
                If c = 9 Then
                    variable = v.ToUpperInvariant()
                ElseIf variable = "$INSUNITS" AndAlso c = 70 Then
                    Dim u As Integer
                    If Integer.TryParse(v, NumberStyles.Integer, Inv, u) Then Db.Insunits = CType(u, UnitsValue)
                ElseIf variable = "$HANDSEED" AndAlso c = 5 Then
                    HandSeed = ParseHandle(v)
                End If
                Pos += 1
            End While
        End Sub

        Private Sub ReadClasses()
            While InSection()
                Dim r = NextRec(False)
                Dim dxfName = r.Str(1)
                If r.Name = "CLASS" AndAlso dxfName IsNot Nothing Then Db.Classes(dxfName.Trim()) = {r.Str(2), r.Str(3)}
            End While
        End Sub

        Private Sub ReadTables()
            While InSection()
                Dim r = NextRec(False)
                If r.Name <> "TABLE" Then Continue While
                Dim kind = If(r.Str(2), "").Trim().ToUpperInvariant()
                Dim table As SymbolTable = Nothing
                If kind = "BLOCK_RECORD" Then
                    If Db.BlockTableObj Is Nothing Then
                        Db.BlockTableObj = New BlockTable()
                        Register(Db.BlockTableObj, r, Nothing, True)
                    End If
                    table = Db.BlockTableObj
                ElseIf kind = "LAYER" Then
                    If Db.LayerTable Is Nothing Then
                        Db.LayerTable = New LayerTable()
                        Register(Db.LayerTable, r, Nothing, True)
                    End If
                    table = Db.LayerTable
                End If
                While InSection() AndAlso Not At("TABLE")
                    Dim e = NextRec(False)
                    If e.Name = "ENDTAB" Then Exit While
                    Dim rec As SymbolTableRecord = Nothing
                    If kind = "BLOCK_RECORD" AndAlso e.Name = "BLOCK_RECORD" Then
                        rec = New BlockTableRecord()
                    ElseIf kind = "LAYER" AndAlso e.Name = "LAYER" Then
                        Dim l As New LayerTableRecord()
                        Dim colour = e.Int(62, 7)
                        l.Color = ZwSoft.ZwCAD.Colors.Color.FromColorIndex(ZwSoft.ZwCAD.Colors.ColorMethod.ByAci, CShort(Math.Abs(colour)))
                        l.IsOff = colour < 0
                        Dim flags = e.Int(70, 0)
                        l.IsFrozen = (flags And 1) <> 0
                        l.IsLocked = (flags And 4) <> 0
                        l.IsPlottable = e.Int(290, 1) <> 0
                        rec = l
                    End If
                    If rec Is Nothing Then Continue While
                    rec.Name = If(e.Str(2), "")
                    Register(rec, e, table, True)
                    table.Records.Add(rec)
                End While
            End While
        End Sub

        Private Sub ReadBlocks()
            Dim current As BlockTableRecord = Nothing
            While InSection()
                Dim r = NextRec(True)
                If r.Name = "BLOCK" Then
                    current = GetBlock(If(r.Str(2), ""))
                    current.Origin = r.Point(10)
                ElseIf r.Name = "ENDBLK" Then
                    current = Nothing
                Else
                    ReadEntity(r, If(current, GetBlock(BlockTableRecord.ModelSpace)))
                End If
            End While
        End Sub

        Private Sub ReadEntities()
            While InSection()
                Dim r = NextRec(True)
                Dim owner = TryCast(Lookup(r.OwnerHandle), BlockTableRecord)
                If owner Is Nothing Then owner = GetBlock(If(r.PaperSpace, BlockTableRecord.PaperSpace, BlockTableRecord.ModelSpace))
                ReadEntity(r, owner)
            End While
        End Sub

        ''' <summary>Makes the entity of record <paramref name="r"/> in <paramref name="owner"/>, with the records that belong to it (ATTRIB, VERTEX, SEQEND).</summary>
        Private Sub ReadEntity(r As Rec, owner As BlockTableRecord)
            Dim ent As Entity
            Select Case r.Name
                Case "LWPOLYLINE"
                    Dim pl As New Polyline()
                    Dim x As Double? = Nothing
                    For Each c In r.Codes
                        If c.TypeCode = 10 Then
                            x = AsDouble(c.Value, 0)
                        ElseIf c.TypeCode = 20 AndAlso x.HasValue Then
                            pl.Vertices.Add(New Point2d(x.Value, AsDouble(c.Value, 0)))
                            x = Nothing
                        End If
                    Next
                    pl.Closed = (r.Int(70, 0) And 1) <> 0
                    ent = pl
                Case "INSERT"
                    Dim br As New BlockReference(r.Point(10), ObjectId.Null)
                    br.Rotation = r.Dbl(50, 0) * Math.PI / 180
                    br.ScaleFactors = New Scale3d(r.Dbl(41, 1), r.Dbl(42, 1), r.Dbl(43, 1))
                    InsertBlocks.Add(Tuple.Create(br, If(r.Str(2), "")))
                    ent = br
                Case "ATTDEF"
                    Dim def As New AttributeDefinition()
                    def.Tag = If(r.Str(2), "")
                    def.TextString = If(r.Str(1), "")
                    def.Position = r.Point(10)
                    def.Constant = (r.Int(70, 0) And 2) <> 0
                    ent = def
                Case "IMAGE"
                    Dim img As New RasterImage()
                    Dim u = r.Point(11), v = r.Point(12)
                    img.Orientation = New CoordinateSystem3d(r.Point(10), New Vector3d(u.X, u.Y, u.Z), New Vector3d(v.X, v.Y, v.Z))
                    img.Fade = CByte(r.Int(281, 0) And 255)
                    If r.Str(340) IsNot Nothing Then ImageDefs.Add(Tuple.Create(img, ParseHandle(r.Str(340))))
                    ent = img
                Case Else
                    ent = New Entity With {.Kind = r.Name}
            End Select
            ent.Codes.AddRange(r.Codes)
            ent.SetLayerRaw(If(r.Layer, "0"))
            Register(ent, r, owner, True)
            owner.Entities.Add(ent)
            If r.Name = "INSERT" AndAlso r.Int(66, 0) <> 0 Then
                Dim br = DirectCast(ent, BlockReference)
                While At("ATTRIB")
                    Dim a = NextRec(True)
                    Dim att As New AttributeReference()
                    att.Tag = If(a.Str(2), "")
                    att.TextString = If(a.Str(1), "")
                    att.Position = a.Point(10)
                    att.Codes.AddRange(a.Codes)
                    att.SetLayerRaw(If(a.Layer, "0"))
                    Register(att, a, br, True)
                    br.AttributeCollection.Items.Add(att)
                End While
                If At("SEQEND") Then NextRec(True)
            ElseIf r.Name = "POLYLINE" Then
                While At("VERTEX")
                    ent.Codes.AddRange(NextRaw())
                End While
                If At("SEQEND") Then ent.Codes.AddRange(NextRaw())
            End If
        End Sub

        Private Sub ReadObjects()
            While InSection()
                Dim r = NextRec(False)
                Dim obj As DBObject
                Select Case r.Name
                    Case "DICTIONARY"
                        Dim d As New DBDictionary()
                        Dim key As String = Nothing
                        For Each c In r.Codes
                            If c.TypeCode = 3 Then
                                key = CStr(c.Value)
                            ElseIf (c.TypeCode = 350 OrElse c.TypeCode = 360) AndAlso key IsNot Nothing Then
                                DictEntries.Add(Tuple.Create(d, key, ParseHandle(CStr(c.Value))))
                                key = Nothing
                            End If
                        Next
                        If Db.Nod Is Nothing Then Db.Nod = d
                        obj = d
                    Case "XRECORD"
                        Dim x As New Xrecord()
                        Dim start = r.Codes.FindIndex(Function(c) c.TypeCode = 100 AndAlso CStr(c.Value).Trim() = "AcDbXrecord") + 1
                        If start > 0 AndAlso start < r.Codes.Count AndAlso r.Codes(start).TypeCode = 280 Then start += 1
                        If start < r.Codes.Count Then x.Data = New ResultBuffer(r.Codes.Skip(start).ToArray())
                        obj = x
                    Case "GEODATA"
                        Dim g As New GeoLocationData()
                        Dim chunks As New StringBuilder()
                        Dim hasChunks = False
                        For Each c In r.Codes
                            Select Case c.TypeCode
                                Case 1 : g.CoordinateSystem = CStr(c.Value)
                                Case 301, 303
                                    chunks.Append(CStr(c.Value))
                                    hasChunks = True
                                Case 40 : g.HorizentalUnitsScale = AsDouble(c.Value, 1)
                                Case 70 : g.HorizontalUnits = CType(AsInteger(c.Value, 0), UnitsValue)
                                Case 41 : g.VerticalUnitsScale = AsDouble(c.Value, 1)
                                Case 71 : g.VerticalUnits = CType(AsInteger(c.Value, 0), UnitsValue)
                                Case 3 : g.GeoRSSTag = CStr(c.Value)
                            End Select
                        Next
                        If g.CoordinateSystem Is Nothing AndAlso hasChunks Then g.CoordinateSystem = chunks.ToString()
                        obj = g
                    Case "IMAGEDEF"
                        Dim def As New RasterImageDef()
                        def.SourceFileName = r.Str(1)
                        obj = def
                    Case "SORTENTSTABLE"
                        Dim t As New DrawOrderTable()
                        Dim ents As New List(Of Long)
                        For Each c In r.Codes
                            If c.TypeCode = 331 Then ents.Add(ParseHandle(CStr(c.Value)))
                        Next
                        SortTables.Add(Tuple.Create(t, ParseHandle(r.Str(330)), ents))
                        obj = t
                    Case Else
                        Dim p As New ProxyObject()
                        p.OriginalDxf = r.Name
                        Dim cls As String() = Nothing
                        If Db.Classes.TryGetValue(r.Name, cls) Then
                            p.ClassName = cls(0)
                            p.AppName = cls(1)
                        End If
                        p.Codes.AddRange(r.Codes)
                        obj = p
                End Select
                Register(obj, r, Nothing, False)
            End While
        End Sub

        ''' <summary>Links owners, extension dictionaries, reactors, dictionary entries, blocks, image
        ''' definitions and draw orders by handle, once the whole file is read. Unknown handles are left out.</summary>
        Private Sub Resolve()
            For Each p In Pending
                Dim obj = p.Item1, r = p.Item2
                If Not p.Item3 Then
                    Dim owner = Lookup(r.OwnerHandle)
                    If owner IsNot Nothing Then obj.Owner = owner
                End If
                Dim xdict = TryCast(Lookup(r.XDictHandle), DBDictionary)
                If xdict IsNot Nothing Then obj.ExtDict = xdict
                For Each h In r.Reactors
                    Dim reactor = Lookup(h)
                    If reactor IsNot Nothing Then obj.Reactors.Add(reactor)
                Next
            Next
            For Each e In DictEntries
                Dim obj = Lookup(e.Item3)
                If obj Is Nothing Then Continue For
                e.Item1.Entries.Add(New KeyValuePair(Of String, DBObject)(e.Item2, obj))
                If obj.Owner Is Nothing Then obj.Owner = e.Item1
            Next
            For Each b In InsertBlocks
                If Db.BlockTableObj IsNot Nothing Then b.Item1.Block = TryCast(Db.BlockTableObj.Find(b.Item2), BlockTableRecord)
            Next
            For Each i In ImageDefs
                Dim def = Lookup(i.Item2)
                If def IsNot Nothing Then i.Item1.ImageDefId = def.ObjectId
            Next
            For Each s In SortTables
                s.Item1.Block = TryCast(Lookup(s.Item2), BlockTableRecord)
                For Each h In s.Item3
                    Dim ent = TryCast(Lookup(h), Entity)
                    If ent IsNot Nothing Then s.Item1.Order.Add(ent)
                Next
            Next
        End Sub
    End Class

    Private Class Writer
        Private ReadOnly Db As Database
        Private ReadOnly Sb As New StringBuilder()

        Sub New(db As Database)
            Me.Db = db
        End Sub

        Function Run() As String
            Pair(0, "SECTION")
            Pair(2, "CLASSES")
            WriteClasses()
            Pair(0, "ENDSEC")
            Pair(0, "SECTION")
            Pair(2, "TABLES")
            WriteTables()
            Pair(0, "ENDSEC")
            Pair(0, "SECTION")
            Pair(2, "BLOCKS")
            For Each b In LiveRecords(Db.BlockTableObj).Cast(Of BlockTableRecord)()
                WriteBlock(b)
            Next
            Pair(0, "ENDSEC")
            Pair(0, "SECTION")
            Pair(2, "ENTITIES")
            For Each name In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                Dim b = DirectCast(Db.BlockTableObj.Find(name), BlockTableRecord)
                If b IsNot Nothing Then WriteEntities(b)
            Next
            Pair(0, "ENDSEC")
            Pair(0, "SECTION")
            Pair(2, "OBJECTS")
            If Db.Nod IsNot Nothing AndAlso Not Db.Nod.Erased Then WriteObject(Db.Nod)
            For Each obj In Db.Objects.OrderBy(Function(o) o.Key).Select(Function(o) o.Value)
                If obj.Erased OrElse obj Is Db.Nod OrElse TypeOf obj Is SymbolTable OrElse TypeOf obj Is SymbolTableRecord OrElse TypeOf obj Is Entity Then Continue For
                WriteObject(obj)
            Next
            Pair(0, "ENDSEC")
            Pair(0, "EOF")
            ' The header comes last: BLOCK, ENDBLK and SEQEND took handles.
            Dim body = Sb.ToString()
            Sb.Clear()
            Pair(0, "SECTION")
            Pair(2, "HEADER")
            Pair(9, "$ACADVER")
            Pair(1, "AC1027")
            Pair(9, "$HANDSEED")
            Pair(5, Db.NextHandle.ToString("X"))
            Pair(9, "$INSUNITS")
            Pair(70, CInt(Db.Insunits).ToString(Inv))
            Pair(0, "ENDSEC")
            Return Sb.ToString() & body
        End Function

        Private Sub Pair(code As Integer, value As String)
            Sb.Append(code.ToString(Inv).PadLeft(3)).Append(vbCrLf).Append(value).Append(vbCrLf)
        End Sub

        Private Sub Pair(value As TypedValue)
            Pair(value.TypeCode, FormatValue(value.Value))
        End Sub

        Private Function NewHandle() As String
            Dim h = Db.NextHandle
            Db.NextHandle += 1
            Return h.ToString("X")
        End Function

        Private Function LiveRecords(table As SymbolTable) As List(Of SymbolTableRecord)
            If table Is Nothing Then Return New List(Of SymbolTableRecord)
            Return table.Records.Where(Function(r) Not r.Erased).ToList()
        End Function

        ''' <summary>Handle, persistent reactors, extension dictionary and owner.</summary>
        Private Sub Common(obj As DBObject)
            Pair(5, HandleText(obj))
            Dim reactors = obj.Reactors.Where(Function(r) r.Db Is Db AndAlso Not r.Erased).ToList()
            If reactors.Count > 0 Then
                Pair(102, "{ACAD_REACTORS")
                For Each r In reactors
                    Pair(330, HandleText(r))
                Next
                Pair(102, "}")
            End If
            If obj.ExtDict IsNot Nothing AndAlso Not obj.ExtDict.Erased Then
                Pair(102, "{ACAD_XDICTIONARY")
                Pair(360, HandleText(obj.ExtDict))
                Pair(102, "}")
            End If
            Pair(330, HandleText(obj.Owner))
        End Sub

        Private Sub WriteXData(obj As DBObject)
            If obj.XDataBuffer Is Nothing Then Return
            For Each tv In obj.XDataBuffer
                Pair(tv)
            Next
        End Sub

        Private Sub WriteClasses()
            Dim found As New List(Of ProxyObject)
            Dim counts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each p In Db.Objects.OrderBy(Function(o) o.Key).Select(Function(o) o.Value).OfType(Of ProxyObject)()
                If p.Erased OrElse p.OriginalDxf Is Nothing Then Continue For
                If counts.ContainsKey(p.OriginalDxf) Then
                    counts(p.OriginalDxf) += 1
                Else
                    counts(p.OriginalDxf) = 1
                    found.Add(p)
                End If
            Next
            For Each p In found
                Dim cls As String() = Nothing
                If Not Db.Classes.TryGetValue(p.OriginalDxf, cls) Then cls = {p.ClassName, p.AppName}
                Pair(0, "CLASS")
                Pair(1, p.OriginalDxf)
                Pair(2, If(cls(0), ""))
                Pair(3, If(cls(1), ""))
                ' The CLASS flags (90 proxy capabilities, 280 was-a-proxy, 281 is-an-entity) are
                ' fixed at 0, and the flags read from the file are not kept. ZWCAD writes each
                ' class's own flags.
                Pair(90, "0")
                Pair(91, counts(p.OriginalDxf).ToString(Inv))
                Pair(280, "0")
                Pair(281, "0")
            Next
        End Sub

        Private Sub WriteTables()
            Dim layers = LiveRecords(Db.LayerTable)
            WriteTableStart("LAYER", Db.LayerTable, layers.Count)
            For Each l In layers.Cast(Of LayerTableRecord)()
                Pair(0, "LAYER")
                Common(l)
                Pair(100, "AcDbSymbolTableRecord")
                Pair(100, "AcDbLayerTableRecord")
                Pair(2, l.Name)
                Pair(70, ((If(l.IsFrozen, 1, 0)) Or (If(l.IsLocked, 4, 0))).ToString(Inv))
                Dim colour = If(l.Color Is Nothing, 7, CInt(l.Color.ColorIndex))
                Pair(62, (If(l.IsOff, -colour, colour)).ToString(Inv))
                ' Every layer is written with linetype CONTINUOUS. Beyond that, only its name,
                ' flags, colour and plot flag are kept. ZWCAD keeps each layer's own linetype,
                ' lineweight and other settings.
                Pair(6, "CONTINUOUS")
                Pair(290, If(l.IsPlottable, "1", "0"))
                WriteXData(l)
            Next
            Pair(0, "ENDTAB")
            Dim blocks = LiveRecords(Db.BlockTableObj)
            WriteTableStart("BLOCK_RECORD", Db.BlockTableObj, blocks.Count)
            For Each b In blocks
                Pair(0, "BLOCK_RECORD")
                Common(b)
                Pair(100, "AcDbSymbolTableRecord")
                Pair(100, "AcDbBlockTableRecord")
                Pair(2, b.Name)
                WriteXData(b)
            Next
            Pair(0, "ENDTAB")
        End Sub

        Private Sub WriteTableStart(name As String, table As SymbolTable, count As Integer)
            Pair(0, "TABLE")
            Pair(2, name)
            Common(table)
            Pair(100, "AcDbSymbolTable")
            Pair(70, count.ToString(Inv))
            WriteXData(table)
        End Sub

        Private Shared Function IsPaper(b As BlockTableRecord) As Boolean
            Return b.Name.StartsWith(BlockTableRecord.PaperSpace, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>BLOCK ... ENDBLK; the entities of both spaces go to ENTITIES instead.</summary>
        Private Sub WriteBlock(b As BlockTableRecord)
            Dim inEntities = String.Equals(b.Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(b.Name, BlockTableRecord.PaperSpace, StringComparison.OrdinalIgnoreCase)
            Pair(0, "BLOCK")
            Pair(5, NewHandle())
            Pair(330, HandleText(b))
            Pair(100, "AcDbEntity")
            If IsPaper(b) Then Pair(67, "1")
            Pair(8, "0")
            Pair(100, "AcDbBlockBegin")
            Pair(2, b.Name)
            ' Block-type flags are written as 0 whatever the block is, so flags such as anonymous
            ' or has-attributes are lost. ZWCAD keeps each block's flags.
            Pair(70, "0")
            Pair(10, FormatValue(b.Origin.X))
            Pair(20, FormatValue(b.Origin.Y))
            Pair(30, FormatValue(b.Origin.Z))
            Pair(3, b.Name)
            If Not inEntities Then WriteEntities(b)
            Pair(0, "ENDBLK")
            Pair(5, NewHandle())
            Pair(330, HandleText(b))
            Pair(100, "AcDbEntity")
            If IsPaper(b) Then Pair(67, "1")
            Pair(8, "0")
            Pair(100, "AcDbBlockEnd")
        End Sub

        Private Sub WriteEntities(b As BlockTableRecord)
            For Each e In b.Entities.Where(Function(x) Not x.Erased)
                WriteEntity(e, IsPaper(b))
            Next
        End Sub

        Private Sub WriteEntity(e As Entity, paper As Boolean)
            Pair(0, e.DxfName)
            Common(e)
            Dim lead As New List(Of TypedValue)
            If paper Then lead.Add(New TypedValue(67, CShort(1)))
            lead.Add(New TypedValue(8, e.Layer))
            Dim over As New List(Of TypedValue)
            Dim codes = e.Codes
            Dim template = {"AcDbEntity"}
            Dim atts As List(Of AttributeReference) = Nothing
            If TypeOf e Is Polyline Then
                Dim pl = DirectCast(e, Polyline)
                over.Add(New TypedValue(90, pl.Vertices.Count))
                over.Add(New TypedValue(70, CShort((AsInteger(First(codes, 70), 0) And Not 1) Or If(pl.Closed, 1, 0))))
                For Each v In pl.Vertices
                    over.Add(New TypedValue(10, v.X))
                    over.Add(New TypedValue(20, v.Y))
                Next
                template = {"AcDbEntity", "AcDbPolyline"}
            ElseIf TypeOf e Is BlockReference Then
                Dim br = DirectCast(e, BlockReference)
                If br.Block IsNot Nothing Then over.Add(New TypedValue(2, br.Block.Name))
                AddPoint(over, 10, br.Position)
                over.Add(New TypedValue(41, br.ScaleFactors.X))
                over.Add(New TypedValue(42, br.ScaleFactors.Y))
                over.Add(New TypedValue(43, br.ScaleFactors.Z))
                ' The degrees read are written back as they were while the rotation is unchanged.
                Dim degrees = AsDouble(First(codes, 50), 0)
                If degrees * Math.PI / 180 <> br.Rotation Then degrees = br.Rotation * 180 / Math.PI
                over.Add(New TypedValue(50, degrees))
                atts = br.AttributeCollection.Items.Where(Function(a) Not a.Erased).ToList()
                over.Add(New TypedValue(66, If(atts.Count > 0, CObj(CShort(1)), Nothing)))
                template = {"AcDbEntity", "AcDbBlockReference"}
            ElseIf TypeOf e Is AttributeReference Then
                Dim att = DirectCast(e, AttributeReference)
                AddPoint(over, 10, att.Position)
                over.Add(New TypedValue(1, att.TextString))
                over.Add(New TypedValue(2, att.Tag))
                template = {"AcDbEntity", "AcDbText", "AcDbAttribute"}
            ElseIf TypeOf e Is AttributeDefinition Then
                Dim def = DirectCast(e, AttributeDefinition)
                AddPoint(over, 10, def.Position)
                over.Add(New TypedValue(1, def.TextString))
                over.Add(New TypedValue(2, def.Tag))
                over.Add(New TypedValue(70, CShort((AsInteger(First(codes, 70), 0) And Not 2) Or If(def.Constant, 2, 0))))
                template = {"AcDbEntity", "AcDbText", "AcDbAttributeDefinition"}
            ElseIf TypeOf e Is RasterImage Then
                Dim img = DirectCast(e, RasterImage)
                AddPoint(over, 10, img.Orientation.Origin)
                AddPoint(over, 11, New Point3d(img.Orientation.Xaxis.X, img.Orientation.Xaxis.Y, img.Orientation.Xaxis.Z))
                AddPoint(over, 12, New Point3d(img.Orientation.Yaxis.X, img.Orientation.Yaxis.Y, img.Orientation.Yaxis.Z))
                If Not img.ImageDefId.IsNull Then over.Add(New TypedValue(340, HandleText(img.ImageDefId.Obj)))
                over.Add(New TypedValue(281, CShort(img.Fade)))
                template = {"AcDbEntity", "AcDbRasterImage"}
            End If
            If codes.Count = 0 Then codes = template.Select(Function(t) New TypedValue(100, t)).ToList()
            WriteData(codes, over, lead, e)
            If atts IsNot Nothing AndAlso atts.Count > 0 Then
                For Each att In atts
                    WriteEntity(att, paper)
                Next
                Pair(0, "SEQEND")
                Pair(5, NewHandle())
                Pair(330, HandleText(e))
                Pair(100, "AcDbEntity")
                If paper Then Pair(67, "1")
                Pair(8, e.Layer)
            End If
        End Sub

        Private Shared Sub AddPoint(over As List(Of TypedValue), code As Integer, p As Point3d)
            over.Add(New TypedValue(code, p.X))
            over.Add(New TypedValue(code + 10, p.Y))
            over.Add(New TypedValue(code + 20, p.Z))
        End Sub

        ''' <summary>Writes the kept <paramref name="codes"/>, each code of <paramref name="over"/> taking the
        ''' place of the same code kept (a value Nothing drops it), the rest of <paramref name="over"/> after them;
        ''' <paramref name="lead"/> (layer) after the 100 AcDbEntity marker; the XData before the first code 0
        ''' (the VERTEX records of a POLYLINE) or last.</summary>
        Private Sub WriteData(codes As List(Of TypedValue), over As List(Of TypedValue), lead As List(Of TypedValue), obj As DBObject)
            Dim queues As New Dictionary(Of Integer, Queue(Of TypedValue))
            For Each o In over
                If Not queues.ContainsKey(o.TypeCode) Then queues(o.TypeCode) = New Queue(Of TypedValue)
                queues(o.TypeCode).Enqueue(o)
            Next
            Dim leadDone = False
            If Not codes.Any(Function(c) IsEntityMarker(c)) Then
                WriteAll(lead)
                leadDone = True
            End If
            Dim tailDone = False
            For Each c In codes
                If c.TypeCode = 0 AndAlso Not tailDone Then
                    WriteRest(queues)
                    WriteXData(obj)
                    tailDone = True
                End If
                Dim q As Queue(Of TypedValue) = Nothing
                If Not tailDone AndAlso queues.TryGetValue(c.TypeCode, q) Then
                    If q.Count > 0 Then
                        Dim o = q.Dequeue()
                        If o.Value IsNot Nothing Then Pair(o)
                    End If
                Else
                    Pair(c)
                End If
                If Not leadDone AndAlso IsEntityMarker(c) Then
                    WriteAll(lead)
                    leadDone = True
                End If
            Next
            If Not tailDone Then
                WriteRest(queues)
                WriteXData(obj)
            End If
        End Sub

        Private Shared Function IsEntityMarker(c As TypedValue) As Boolean
            Return c.TypeCode = 100 AndAlso FormatValue(c.Value).Trim() = "AcDbEntity"
        End Function

        Private Sub WriteAll(values As List(Of TypedValue))
            For Each v In values
                Pair(v)
            Next
        End Sub

        ''' <summary>The values of <paramref name="queues"/> not yet written, in their order.</summary>
        Private Sub WriteRest(queues As Dictionary(Of Integer, Queue(Of TypedValue)))
            Dim rest As New List(Of TypedValue)
            Dim more = True
            ' Round by round keeps interleaved codes (10, 20, 10, 20 ...) in their order.
            While more
                more = False
                For Each q In queues.Values
                    If q.Count > 0 Then
                        rest.Add(q.Dequeue())
                        more = True
                    End If
                Next
            End While
            For Each o In rest
                If o.Value IsNot Nothing Then Pair(o)
            Next
        End Sub

        Private Sub WriteObject(obj As DBObject)
            Pair(0, obj.DxfName)
            Common(obj)
            If TypeOf obj Is DBDictionary Then
                Pair(100, "AcDbDictionary")
                ' Every dictionary is written with cloning flag 1 and no hard-owner flag. Each
                ' entry is written as a 350 handle, even one that was read from a 360 hard-owner
                ' handle. ZWCAD keeps a dictionary's hard ownership and its cloning setting.
                Pair(281, "1")
                For Each entry In DirectCast(obj, DBDictionary).Entries
                    If entry.Value.Erased OrElse entry.Value.Db IsNot Db Then Continue For
                    Pair(3, entry.Key)
                    Pair(350, HandleText(entry.Value))
                Next
            ElseIf TypeOf obj Is Xrecord Then
                Pair(100, "AcDbXrecord")
                Pair(280, "1")
                Dim data = DirectCast(obj, Xrecord).Data
                If data IsNot Nothing Then WriteAll(data.AsArray().ToList())
            ElseIf TypeOf obj Is GeoLocationData Then
                Dim g = DirectCast(obj, GeoLocationData)
                Pair(100, "AcDbGeoData")
                Pair(40, FormatValue(g.HorizentalUnitsScale))
                Pair(70, CInt(g.HorizontalUnits).ToString(Inv))
                Pair(41, FormatValue(g.VerticalUnitsScale))
                Pair(71, CInt(g.VerticalUnits).ToString(Inv))
                If g.GeoRSSTag IsNot Nothing Then Pair(3, g.GeoRSSTag)
                If g.CoordinateSystem IsNot Nothing Then Pair(1, g.CoordinateSystem)
            ElseIf TypeOf obj Is RasterImageDef Then
                Pair(100, "AcDbRasterImageDef")
                Dim def = DirectCast(obj, RasterImageDef)
                If def.SourceFileName IsNot Nothing Then Pair(1, def.SourceFileName)
            ElseIf TypeOf obj Is DrawOrderTable Then
                Dim t = DirectCast(obj, DrawOrderTable)
                Pair(100, "AcDbSortentsTable")
                Pair(330, HandleText(t.Block))
                For Each e In t.Order.Where(Function(x) Not x.Erased)
                    Pair(331, HandleText(e))
                    ' The sort handle written is the entity's own handle. The sort handles read
                    ' from the file are not kept, whereas ZWCAD keeps a draw order whose sort
                    ' handles differ from the entity handles.
                    Pair(5, HandleText(e))
                Next
            ElseIf TypeOf obj Is ProxyObject Then
                WriteAll(DirectCast(obj, ProxyObject).Codes)
            End If
            WriteXData(obj)
        End Sub
    End Class
End Module
