Imports System.IO
Imports CallaLix

''' <summary>
''' Map object data diagnostics (jobs 7 to 14): storage detection, DXF export and IRD look-up,
''' dictionary and entity dumps, DXF scan; and the hex and UTF-16 rules they rest on.
''' </summary>
Public Class MapOdTests

    ''' <summary>
    ''' CLASSES entry with DXF name (group 1), class name (2) and application (3); the dump test
    ''' expects these names back as OriginalDxfName and OriginalClassName.
    ''' </summary>
    Private Shared ReadOnly IrdClass As Object() = {0, "SECTION", 2, "CLASSES", 0, "CLASS", 1, "IRD_DSC_DICT", 2, "CIrdDscDict", 3, "IrdDscDictionary-ObjectDBX", 0, "ENDSEC"}
    ''' <summary>
    ''' The object has handle 30 and owner C, the named objects dictionary written by both drawings.
    ''' It is appended right after that dictionary's entries, so it follows it in OBJECTS.
    ''' </summary>
    Private Shared ReadOnly IrdProxy As Object() = {0, "IRD_DSC_DICT", 5, "30", 330, "C", 100, "CIrdDscDict", 90, 1}

    ''' <summary>Two lines, the second with XData when asked; the IRD dictionary in the named objects dictionary when asked.</summary>
    Private Shared Function Drawing(ird As Boolean, xdata As Boolean) As String
        ' Pairs are gathered in a list so optional parts can be inserted while the DXF order stays
        ' classes, entities, objects.
        Dim p As New List(Of Object)
        If ird Then p.AddRange(IrdClass)
        p.AddRange({0, "SECTION", 2, "ENTITIES", 0, "LINE", 5, "20", 8, "0", 0, "LINE", 5, "21", 8, "0"})
        If xdata Then p.AddRange({1001, "ADE", 1000, "-_-ADE"})
        p.AddRange({0, "ENDSEC", 0, "SECTION", 2, "OBJECTS", 0, "DICTIONARY", 5, "C", 330, "0", 100, "AcDbDictionary"})
        ' The 3/350 pair names IrdDscDictionary and points at handle 30, and the proxy object
        ' follows directly.
        If ird Then p.AddRange({3, "IrdDscDictionary", 350, "30"}.Concat(IrdProxy))
        p.AddRange({0, "ENDSEC", 0, "EOF"})
        Return Dxf(p.ToArray())
    End Function

    ''' <summary>Line 20 has XData and an extension dictionary (40, reactor 20) holding OE_OBJECTDATA / CADASTRE; the
    ''' named objects dictionary holds the IRD proxy, an Xrecord and a sub-dictionary.</summary>
    Private Shared ReadOnly DumpDrawing As String = Dxf(IrdClass.Concat(New Object() {
        0, "SECTION", 2, "ENTITIES",
        0, "LINE", 5, "20", 102, "{ACAD_XDICTIONARY", 360, "40", 102, "}", 8, "0", 1001, "OE_APP", 1000, "val", 1004, "4100",
        0, "LINE", 5, "21", 8, "0",
        0, "ENDSEC", 0, "SECTION", 2, "OBJECTS",
        0, "DICTIONARY", 5, "C", 330, "0", 100, "AcDbDictionary", 3, "IrdDscDictionary", 350, "30", 3, "OE_REC", 350, "31", 3, "SUB", 350, "32"}).
        Concat(IrdProxy).Concat(New Object() {
        0, "XRECORD", 5, "31", 330, "C", 100, "AcDbXrecord", 280, 1, 1, "hello", 310, "4142",
        0, "DICTIONARY", 5, "32", 330, "C", 100, "AcDbDictionary", 3, "INNER", 350, "33",
        0, "XRECORD", 5, "33", 330, "32", 100, "AcDbXrecord", 1, "deep",
        0, "DICTIONARY", 5, "40", 102, "{ACAD_REACTORS", 330, "20", 102, "}", 330, "20", 100, "AcDbDictionary", 3, "OE_OBJECTDATA", 350, "41",
        0, "DICTIONARY", 5, "41", 330, "40", 100, "AcDbDictionary", 3, "CADASTRE", 350, "42",
        0, "XRECORD", 5, "42", 330, "41", 100, "AcDbXrecord", 1, "SECTION", 1, "AB12",
        0, "ENDSEC", 0, "EOF"}).ToArray())

    ''' <summary>The log's lines, trimmed, without the empty ones.</summary>
    Private Shared Function LogLines() As String()
        ' Splitting CR and LF separately with RemoveEmptyEntries leaves no blanks from CRLF. Trim
        ' removes indentation, so checks on nesting use ReadLog instead.
        Return ReadLog().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToArray()
    End Function

    Private Shared Function Lines(ParamArray pairs As Object()) As String()
        ' Splits on CRLF into the line array that ScanDxfObjects and LogDxfBlockByHandle take.
        Return Dxf(pairs).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    ''' <summary>
    ''' The four flag combinations map to one storage name each; for example, IRD with XData gives
    ''' Mixed.
    ''' </summary>
    <Theory>
    <InlineData(False, False, "None")>
    <InlineData(False, True, "XData")>
    <InlineData(True, False, "Ird")>
    <InlineData(True, True, "Mixed")>
    Public Sub DetectAndIrdCommands_LogTheStorage(ird As Boolean, xdata As Boolean, storage As String)
        OpenDrawing(Drawing(ird, xdata))
        ' Both commands run on the same drawing and write to the one log read afterwards.
        Call New Global.CallaLix.OE_Map_OD_Command().OE_MAPOD_TEST_DETECT()
        Call New Global.CallaLix.OE_Map_OD_Command().OE_MAPOD_TEST_IRD()
        Dim log = LogLines()
        Assert.Contains("Storage           : " & storage, log)
        Assert.Contains("Has IRD           : " & ird.ToString(), log)
        Assert.Contains("Has XDATA         : " & xdata.ToString(), log)
        Assert.Contains(If(ird, "Object Data IRD détectées.", "Aucune Object Data IRD."), log)
    End Sub

    <Fact>
    Public Sub DxfOutAndReadIrdDxf_OnASavedDrawing_WriteTheDxfAndFindTheIrdDictionary()
        ' Exported and read DXF files go under this folder. The single log line starting with it
        ' gives the file path.
        Dim tempFolder = Path.Combine(Path.GetTempPath(), "OE_MapOD")
        OpenDrawing(Drawing(True, False))
        Call New Global.CallaLix.OE_Map_OD_Command().OE_MAPOD_TEST_DXFOUT()
        Dim log = LogLines()
        Assert.Contains("===== DXFOUT REFLECTION OK =====", log)
        Dim written = log.Single(Function(l) l.StartsWith(tempFolder))
        ' The exported text holds the proxy's DXF name, so the IRD object survives the export.
        Assert.Contains("IRD_DSC_DICT", File.ReadAllText(written))
        ' The export is deleted so that the next command's Single finds exactly one path line.
        File.Delete(written)

        ClearLog()
        Call New Global.CallaLix.OE_Map_OD_Command().OE_MAPOD_TEST_READ_IRD_DXF()
        log = LogLines()
        ' The file is deleted before the assertions, so it is removed even when one of them fails.
        File.Delete(log.Single(Function(l) l.StartsWith(tempFolder)))
        ' Handle 30 is resolved from the IrdDscDictionary entry in the named objects dictionary.
        Assert.Contains("HANDLE IRD_DSC_DICT = 30", log)
        Assert.Contains("HANDLE : 30", log)
        Assert.Contains(log, Function(l) l.StartsWith("Bloc trouvé ligne "))
        Assert.Contains("FOUND IRD_DSC_DICT #1", log)
        Assert.Contains("===== FIN LECTURE IRD DXF =====", log)
    End Sub

    <Fact>
    Public Sub DxfOutAndReadIrdDxf_OnAnUnsavedDrawing_LogTheError()
        ' A drawing with no content and no saved file: both commands must log their error block
        ' and the shared message instead of writing a DXF.
        OpenDrawing()
        Call New Global.CallaLix.OE_Map_OD_Command().OE_MAPOD_TEST_DXFOUT()
        Call New Global.CallaLix.OE_Map_OD_Command().OE_MAPOD_TEST_READ_IRD_DXF()
        Dim log = ReadLog()
        Assert.Contains("===== DXFOUT REFLECTION ERREUR =====", log)
        Assert.Contains("===== ERREUR OE_MAPOD_TEST_READ_IRD_DXF =====", log)
        Assert.Contains("Le dessin doit être enregistré avant la conversion DXF.", log)
        ' No success marker may appear alongside the errors.
        Assert.DoesNotContain("REFLECTION OK", log)
    End Sub

    <Fact>
    Public Sub DumpDwgDicts_LogsKeysXrecordsAndProxiesRecursively()
        ' Xrecord OE_REC holds the text "hello" and the binary chunk 4142, logged as BYTE[2] with
        ' a hex row ending in "| AB".
        OpenDrawing(DumpDrawing)
        Call New Global.CallaLix.OE_OD_Debug_ZWCAD().OE_DUMP_DWG_DICTS()
        Dim log = ReadLog()
        Dim lines = LogLines()
        Assert.Contains("- KEY : IrdDscDictionary", lines)
        Assert.Contains("OriginalDxfName : IRD_DSC_DICT", lines)
        Assert.Contains("OriginalClassName : CIrdDscDict", lines)
        Assert.Contains("- KEY : OE_REC", lines)
        Assert.Contains("hello", lines)
        Assert.Contains("BYTE[2]", lines)
        Assert.Contains(lines, Function(l) l.StartsWith("0000 : 41 42 ") AndAlso l.EndsWith("| AB"))
        ' The raw log is searched because the four-space indent after the line feed marks the
        ' sub-dictionary's depth, and LogLines would trim it away.
        Assert.Contains(vbLf & "    - KEY : INNER", log)
        Assert.Contains("deep", lines)
    End Sub

    <Fact>
    Public Sub DumpSelectedEntity_LogsHandleXDataAndExtensionDictionary()
        OpenDrawing(DumpDrawing)
        ' The second argument is the typed input: handle 20 followed by Enter.
        Run(Sub() Call New Global.CallaLix.OE_OD_Debug_ZWCAD().OE_DUMP_SELECTED_ENTITY(), "20" & vbLf)
        Dim log = ReadLog()
        Dim lines = LogLines()
        Assert.Contains("Handle : 20", lines)
        Assert.Contains("[0] TypeCode=1001 | Value=OE_APP", lines)
        ' The 1004 chunk is logged with its byte length, spaced hex and UTF-16 decoding.
        Assert.Contains("[2] TypeCode=1004 | BinaryLength=2 | HEX=41 00 | UTF16=A", lines)
        ' OE_OBJECTDATA has no indent and CADASTRE has four spaces, matching their nesting.
        Assert.Contains(vbLf & "- KEY : OE_OBJECTDATA", log)
        Assert.Contains(vbLf & "    - KEY : CADASTRE", log)
        Assert.Contains("AB12", lines)

        ClearLog()
        Run(Sub() Call New Global.CallaLix.OE_OD_Debug_ZWCAD().OE_DUMP_SELECTED_ENTITY(), "21" & vbLf)
        Assert.Contains("Handle : 21", LogLines())
        Assert.Contains("Aucun ExtensionDictionary.", LogLines())
    End Sub

    <Fact>
    Public Sub DumpOdEntityDeep_FollowsDictionariesAndStopsAtAnObjectAlreadyVisited()
        OpenDrawing(DumpDrawing)
        Run(Sub() Call New Global.CallaLix.OE_OD_Debug_ZWCAD().OE_DUMP_OD_ENTITY_DEEP(), "20" & vbLf)
        Dim lines = LogLines()
        ' Each handle appears exactly once: entity 20, its extension dictionary 40, OE_OBJECTDATA
        ' 41 and the CADASTRE Xrecord 42.
        For Each h In {"20", "40", "41", "42"}
            Assert.Single(lines, "Handle   : " & h)
        Next
        Assert.Contains("[0] TypeCode=1001 | Value=OE_APP", lines)
        ' The extension dictionary's reactor is the entity itself.
        Assert.Contains("STOP déjà visité : (20)", lines)
        Assert.Contains("KEY : CADASTRE", lines)
        ' AB12 is the Xrecord's second value, after "SECTION".
        Assert.Contains("[1] TypeCode=1 | Value=AB12", lines)
    End Sub

    <Fact>
    Public Sub SelectedEntityDumps_CancelledPick_EndQuietly()
        OpenDrawing(DumpDrawing)
        ' Enter alone cancels the pick, and neither command writes to the log.
        Run(Sub() Call New Global.CallaLix.OE_OD_Debug_ZWCAD().OE_DUMP_SELECTED_ENTITY(), vbLf)
        Run(Sub() Call New Global.CallaLix.OE_OD_Debug_ZWCAD().OE_DUMP_OD_ENTITY_DEEP(), vbLf)
        Assert.Equal("", ReadLog())
    End Sub

    <Fact>
    Public Sub ScanDxfObjects_LogsIrdRecordsWithTheirUtf16Strings()
        OpenDrawing()
        ' UTF-16LE bytes of three null-terminated strings, as uppercase hex without dashes.
        Dim hex = BitConverter.ToString(Text.Encoding.Unicode.GetBytes("CADASTRE" & vbNullChar & "Z" & vbNullChar & "NUMERO" & vbNullChar)).Replace("-", "")
        ' Splitting at nine digits puts one byte across both 310 chunks, so the scan must join the
        ' chunks before decoding.
        OE_OD_Debug.ScanDxfObjects(Lines(
            0, "SECTION", 2, "OBJECTS",
            0, "IRD_DSC_RECORD", 5, "1A2", 330, "30", 310, hex.Substring(0, 9), 310, hex.Substring(9),
            0, "ACAD_PROXY_OBJECT", 5, "1A3", 100, "CIrdDscRecord",
            0, "LINE", 5, "1A4", 8, "0", 1001, "ADE", 1000, "-_-ADE_PARCELLE",
            0, "LINE", 5, "1A5", 8, "0", 310, "4100",
            0, "ENDSEC", 0, "EOF"))
        Dim log = LogLines()
        Assert.Contains("ObjectType : IRD_DSC_RECORD", log)
        Assert.Contains("Handle     : 1A2", log)
        Assert.Contains("UTF16 = CADASTRE", log)
        Assert.Contains("UTF16 = NUMERO", log)
        ' The one-letter string Z between the two names is not logged.
        Assert.DoesNotContain("UTF16 = Z", log)
        ' A subclass marker or a 1000 string naming the IRD records is enough; other objects log nothing.
        Assert.Contains("Handle     : 1A3", log)
        Assert.Contains("1000       : -_-ADE_PARCELLE", log)
        ' 1A5 has binary data but no IRD marker, so only 1A2, 1A3 and 1A4 are logged.
        Assert.DoesNotContain("Handle     : 1A5", log)
        Assert.Equal(3, log.Count(Function(l) l.StartsWith("ObjectType : ")))
    End Sub

    <Fact>
    Public Sub HexChunksToBytes_JoinsChunksDropsSpacesAndAnOddLastDigit()
        ' With spaces removed, the chunks give "54004F004", which is nine digits. The odd last
        ' digit is dropped, leaving bytes 54 00 4F 00.
        Assert.Equal(New Byte() {&H54, 0, &H4F, 0}, OE_OD_Debug.HexChunksToBytes(New List(Of String) From {"5400 4", "F00", "4"}))
    End Sub

    <Fact>
    Public Sub ReadUtf16NullString_StopsAtAnAlignedNullPair()
        Dim data As Byte() = {&H41, 0, 0, &H42, 0, 0, 0, 0, &H43, 0}
        Dim pos = 0
        ' Bytes 0-1 give A. The null pair at indices 1-2 straddles two units and does not end the
        ' text, so bytes 2-3 give U+4200. The aligned null at 4-5 ends it, leaving pos at 6.
        Assert.Equal("A" & ChrW(&H4200), OE_OD_Debug.ReadUtf16NullString(data, pos))
        Assert.Equal(6, pos)
        ' The pair at 6-7 is null at once, giving an empty string and pos 8.
        Assert.Equal("", OE_OD_Debug.ReadUtf16NullString(data, pos))
        Assert.Equal(8, pos)
        ' Without a terminator the text is dropped and pos reaches the end.
        Assert.Equal("", OE_OD_Debug.ReadUtf16NullString(data, pos))
        Assert.Equal(10, pos)
    End Sub

    <Fact>
    Public Sub LogDxfBlockByHandle_LogsTheObjectFoundByItsHandle()
        OpenDrawing()
        ' Handle 2A also appears as the dictionary's 350 value; the block logged must be the
        ' IRD_DSC_DICT object that carries handle 2A.
        Dim dxf = Lines(0, "DICTIONARY", 5, "C", 3, "X", 350, "2A", 0, "IRD_DSC_DICT", 5, "2A", 330, "C", 90, 1, 0, "ENDSEC", 0, "EOF")
        ' The lowercase "2a" still matches "2A", so the handle comparison ignores case.
        OE_Map_OD_HexTools.LogDxfBlockByHandle(dxf, "2a")
        Dim log = LogLines()
        Assert.Contains("Bloc trouvé ligne 10", log)
        Assert.Contains("90 : 1", log)
        ' Logging runs through the next group 0 line (ENDSEC) and stops there, so EOF is not
        ' logged.
        Assert.Contains("0 : ENDSEC", log)
        Assert.DoesNotContain("0 : EOF", log)

        ClearLog()
        OE_Map_OD_HexTools.LogDxfBlockByHandle(dxf, "FF")
        Assert.Contains("Handle introuvable.", LogLines())
        ClearLog()
        ' A handle of whitespace only gives a single line and no search.
        OE_Map_OD_HexTools.LogDxfBlockByHandle(dxf, " ")
        Assert.Equal({"Handle vide."}, LogLines())
    End Sub

End Class
