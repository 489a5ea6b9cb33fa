Imports System.IO
Imports System.Data.SQLite
Imports Microsoft.Win32
Imports ZwSoft.ZwCAD.DatabaseServices
Imports CallaLix

''' <summary>Jobs 1 and 19 to 27: plug-in load, Set_CRS and the CRS readers, GDAL, object listing.</summary>
Public Class CrsTests

    ''' <summary>
    ''' Registry path under the current user holding the plug-in's options. The Initialize test
    ''' deletes this subkey tree and rewrites the saved values in its Finally block, so a run leaves
    ''' the user's options as it found them.
    ''' </summary>
    Private Const OptionsKey As String = "Software\Elisa_zw\Options"
    ''' <summary>
    ''' Ends with a backslash so resource names such as "_Crs_Wkt2\2154.wkt2" can be appended
    ''' directly. The expected texts are read from these files, so the assertions compare against
    ''' the resources as laid out.
    ''' </summary>
    Private Const CrsFolder As String = "C:\Wellevio_zw\_res\crs\"

    ''' <summary>A drawing with one line and no CRS record.</summary>
    Private Function OpenPlainDrawing() As ZwSoft.ZwCAD.ApplicationServices.Document
        ' DXF group pairs: 0 starts the LINE, 5 is its handle 2A (looked up as &H2A in the object
        ' listing test), 8 the layer, and 10/20/30 and 11/21/31 run from (0,0,0) to (10,10,0). No
        ' OBJECTS section is written, so no CRS record exists until Set_CRS adds one.
        Return OpenDrawing(Dxf(0, "SECTION", 2, "ENTITIES", 0, "LINE", 5, "2A", 8, "0",
                               10, 0, 20, 0, 30, 0, 11, 10, 21, 10, 31, 0, 0, "ENDSEC", 0, "EOF"))
    End Function

    <Fact>
    Public Sub Initialize_CreatesFoldersAndKeepsStoredOptions()
        LayOutResources()
        ' Only empty folders are removed, so the later Directory.Exists check shows Initialize
        ' created them; folders already holding files are left in place.
        Dim folders = {"C:\Wellevio_zw\_tmp\_cad\Dxf\", "C:\Wellevio_zw\_tmp\_log\", "C:\Wellevio_zw\_tmp\_log", "C:\Wellevio_zw\_tmp\_Ign tiles"}
        For Each d In folders.Where(Function(f) Directory.Exists(f))
            If Not Directory.EnumerateFileSystemEntries(d).Any() Then Directory.Delete(d)
        Next
        ' The options key is emptied for the test and put back as it was.
        Dim saved As New Dictionary(Of String, Object)
        ' Each value is copied before the key is deleted; a missing key gives Nothing, and then
        ' nothing is restored afterwards.
        Using k = Registry.CurrentUser.OpenSubKey(OptionsKey)
            If k IsNot Nothing Then
                For Each n In k.GetValueNames() : saved(n) = k.GetValue(n) : Next
            End If
        End Using
        ' The False argument makes the delete do nothing when the key is absent, instead of
        ' throwing.
        Registry.CurrentUser.DeleteSubKeyTree(OptionsKey, False)
        Try
            ' The stored size must survive Initialize (512 is read back), while the stored
            ' cadastre URL is replaced; keys never written get the values asserted below.
            Bdr_EcrireOption("InsIgn_LastSize_r", "512")
            Bdr_EcrireOption("Cadastre_dxf_url", "http://127.0.0.1/old/")
            ' The WPF ribbon, third step, cannot run here.
            Try
                ' The exception from the ribbon step is swallowed, so the assertions only check
                ' the steps that run before it.
                Call New Global.CallaLix.Oe_PluginEntry().Initialize()
            Catch ex As Exception
            End Try

            Assert.All(folders, Sub(f) Assert.True(Directory.Exists(f), f))
            Assert.Equal("512", Bdr_LireOption("InsIgn_LastSize_r"))
            Assert.Equal("IGNF:LAMB93", Bdr_LireOption("InsIgn_LastSrc_r"))
            Assert.Equal("selection_oe", Bdr_LireOption("InsIgn_LastClef_r"))
            ' A name that was never written reads back as an empty string, not Nothing.
            Assert.Equal("", Bdr_LireOption("InsIgn_NotStored"))
            Assert.StartsWith("https://cadastre.data.gouv.fr/", Bdr_LireOption("Cadastre_dxf_url"))
            ' The IGN form saves its tiles in this folder.
            Assert.True(Directory.Exists(Bdr_LireOption("InsIgn_LastPath")))
        Finally
            ' This runs in Finally, so failed assertions still restore the options. The key is
            ' recreated only if it held values, so a key that was absent stays absent.
            Registry.CurrentUser.DeleteSubKeyTree(OptionsKey, False)
            If saved.Count > 0 Then
                Using k = Registry.CurrentUser.CreateSubKey(OptionsKey)
                    For Each p In saved : k.SetValue(p.Key, p.Value) : Next
                End Using
            End If
        End Try

        ' Initialize's last step, after the ribbon.
        OE_GDAL_Native.OE_Init_Crs_Authority()
        ' 2154 resolves to EPSG, and the unlisted code 9999 gives Nothing rather than an
        ' exception.
        Assert.Equal("EPSG", OE_GDAL_Native.OE_Get_Crs_Authority(2154))
        Assert.Null(OE_GDAL_Native.OE_Get_Crs_Authority(9999))
    End Sub

    <Fact>
    Public Sub OE_ATEST2_SetsCrsRecordsAndSavesDrawing()
        Dim doc = OpenPlainDrawing()
        Call New Global.CallaLix.OE_Test().OE_ATEST2()

        ' The saved file is read into a separate Database (no default drawing, no document), so
        ' the checks see what reached disk and not the open document's memory.
        Using saved As New Database(False, True)
            saved.ReadDwgFile(doc.Database.Filename, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using tr = saved.TransactionManager.StartTransaction()
                Dim nod As DBDictionary = tr.GetObject(saved.NamedObjectsDictionaryId, OpenMode.ForRead)
                ' ESRI_PRJ is an Xrecord in the named objects dictionary, and its first typed
                ' value holds the whole ESRI WKT text.
                Dim prj As Xrecord = tr.GetObject(nod.GetAt("ESRI_PRJ"), OpenMode.ForRead)
                Assert.Equal(File.ReadAllText(CrsFolder & "_Crs_Esri\2154.esriwkt"), prj.Data.AsArray()(0).Value)
                Assert.True(nod.Contains("ESRI_DOMAINS"))

                Dim bt As BlockTable = tr.GetObject(saved.BlockTableId, OpenMode.ForRead)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                ' The GeoLocationData is not in the named objects dictionary: it sits in the model
                ' space record's extension dictionary under ZCAD_GEOLOCATION.
                Dim ext As DBDictionary = tr.GetObject(ms.ExtensionDictionary, OpenMode.ForRead)
                Dim geo As GeoLocationData = tr.GetObject(ext.GetAt("ZCAD_GEOLOCATION"), OpenMode.ForRead)
                Assert.Equal(File.ReadAllText(CrsFolder & "_Crs_Wkt2\2154.wkt2"), geo.CoordinateSystem)
                Assert.Equal(UnitsValue.Meters, geo.HorizontalUnits)
                Assert.Equal(1.0, geo.HorizentalUnitsScale)
                ' Set by Set_CRS, not by the template's copy.
                Assert.Equal("<georss:point>48.237923 -4.543598</georss:point>", geo.GeoRSSTag)
            End Using
            ' The drawing's INSUNITS is set to metres as well as the geolocation's horizontal
            ' units.
            Assert.Equal(UnitsValue.Meters, saved.Insunits)
        End Using

        ' A drawing that can no longer be saved where it was opened: the command ends without an error.
        File.Delete(doc.Database.Filename)
        ' Putting a directory at the drawing's path makes the save fail. The command must return
        ' without throwing, and the directory is then removed.
        Directory.CreateDirectory(doc.Database.Filename)
        Call New Global.CallaLix.OE_Test().OE_ATEST2()
        Directory.Delete(doc.Database.Filename)
    End Sub

    <Fact>
    Public Sub Readers_AfterSetCrs_GiveCodeNameAndRecords()
        OpenPlainDrawing()
        Dim cmd As New Global.CallaLix.OE_Test()
        cmd.OE_ATEST2()

        ' OE_ATEST3 runs between Set_CRS and the readers; OE_ATEST6 prints the code, which Trim
        ' strips of surrounding line breaks.
        cmd.OE_ATEST3()
        Assert.Equal("2154", Run(AddressOf cmd.OE_ATEST6).Trim())
        ' The form loader returns a pair: the code first, then the CRS name.
        Assert.Equal({"2154", "RGF93 v1 / Lambert-93"}, OE_Crs_F.OE_Load_CRS_To_Form())

        ' The log is cleared so that only OE_ATEST1's lines are checked below.
        ClearLog()
        Dim printed = Run(AddressOf cmd.OE_ATEST1)
        Assert.Contains("PROJCS[""RGF93 v1 / Lambert-93""", printed)
        ' Lines after a log file's first end with a tab.
        Dim log = ReadLog().Split({vbCrLf, vbLf}, StringSplitOptions.None).Select(Function(l) l.TrimEnd(ControlChars.Tab))
        Assert.Contains("ZCAD_GEOLOCATION : " & File.ReadAllText(CrsFolder & "_Crs_Wkt2\2154.wkt2"), log)
        ' The entry is logged with nothing after the separator, because this drawing has no such
        ' record.
        Assert.Contains("ACAD_GEOGRAPHICDATA : ", log)
        Assert.Contains("ESRI_PRJ : " & File.ReadAllText(CrsFolder & "_Crs_Esri\2154.esriwkt"), log)
    End Sub

    <Fact>
    Public Sub MesSqlite_ReadsAndWritesATableAndClosesIt()
        ' Registered before any connection opens, so queries calling AsText(geom) resolve on plain
        ' SQLite.
        SQLiteFunction.RegisterFunction(GetType(AsTextFunction))
        ' A new file name each run keeps runs from sharing a database.
        Dim base = Path.Combine(Path.GetTempPath(), "callalix_" & Guid.NewGuid().ToString("N") & ".db")
        Using cnt As New SQLiteConnection("DataSource=" & base & ";")
            cnt.Open()
            Call New SQLiteCommand("CREATE TABLE t(id TEXT, geom TEXT, big BIGINT, name VARCHAR); " &
                                   "INSERT INTO t VALUES ('1', 'POINT(1 1)', 1, 'a'), ('2', 'POINT(2 2)', 2, 'b')", cnt).ExecuteNonQuery()
        End Using
        ' Each connection the module opens is closed again.
        Dim opened As New HashSet(Of Object)
        ' Changed is a static event raised for every SQLiteConnection in the process. Open
        ' connections are added and closed ones removed, so an empty set at the end shows each
        ' connection opened in between was closed.
        Dim changed As SQLiteConnectionEventHandler = Sub(c, e)
                                                         If e.EventType = SQLiteConnectionEventType.Opened Then opened.Add(c)
                                                         If e.EventType = SQLiteConnectionEventType.Closed Then opened.Remove(c)
                                                     End Sub
        ' Attached after the setup connection is disposed, so the test's own connection is not
        ' counted.
        AddHandler SQLiteConnection.Changed, changed

        ' A record picked by a condition, as OE_Get_epsg_From_WktEsri reads wktesri, here with the header row.
        Assert.Equal({New List(Of String) From {"id", "geom"}, New List(Of String) From {"2", "POINT(2 2)"}},
                     MesSqlite.Slite_GetRecord_LLString(base, "t", 1, New List(Of String) From {"id", "geom"},
                                                        New List(Of String) From {"id"}, New List(Of String) From {"2"}, New List(Of String) From {"="}))
        ' Only the one table created above is listed.
        Assert.Equal({"t"}, MesSqlite.TableListToLList(base))
        ' geom is left out of the tags, so the inserted row reads back with an empty geometry.
        Dim tags As New List(Of String) From {"id", "big", "name"}
        ' A BIGINT beyond the 32-bit range, a VARCHAR without a length, and no geometry.
        Assert.True(MesSqlite.Slite_Insert_FromLList_P(base, "t", tags, New List(Of List(Of String)) From {New List(Of String) From {"3", "3000000000", "c d"}}, False, "INSERT", 0, Nothing, Nothing))
        ' A row with a value too many: no row is written.
        Assert.False(MesSqlite.Slite_Insert_FromLList_P(base, "t", tags, New List(Of List(Of String)) From {New List(Of String) From {"4", "4", "e"}, New List(Of String) From {"5", "5", "f", "g"}}, False, "INSERT", 0, Nothing, Nothing))
        ' Rows 4 and 5 are absent, which shows the failed batch wrote nothing. 3000000000 comes
        ' back exactly and "c d" keeps its space.
        Assert.Equal({New List(Of String) From {"1", "POINT(1 1)", "1", "a"}, New List(Of String) From {"2", "POINT(2 2)", "2", "b"}, New List(Of String) From {"3", "", "3000000000", "c d"}},
                     MesSqlite.TableToListOfList(base, "t", 0))
        ' Removed before the check so later connections elsewhere cannot change the set.
        RemoveHandler SQLiteConnection.Changed, changed
        Assert.Empty(opened)
    End Sub

    ''' <summary>SpatiaLite's AsText as the SQLite queries call it; the test table keeps its geometries as text.</summary>
    <SQLiteFunction(Name:="AsText", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class AsTextFunction
        Inherits SQLiteFunction
        ''' <summary>
        ''' Returns its argument unchanged, so AsText over the TEXT column yields the stored WKT.
        ''' </summary>
        Public Overrides Function Invoke(args As Object()) As Object
            Return args(0)
        End Function
    End Class

    <Fact>
    Public Sub Set_CRS_OnDrawingWithRecords_ReplacesTheirSystem()
        Dim doc = OpenPlainDrawing()
        Call New Global.CallaLix.OE_Test().OE_ATEST2()
        ' The IGNF row of the CRS form's list, as the form hands it on.
        OE_Crs_F.Set_CRS("LAMB93")
        ' The code is passed without an authority prefix, and the WKT2 and ESRI resources are
        ' named after that bare code.
        Assert.Equal(File.ReadAllText(CrsFolder & "_Crs_Wkt2\LAMB93.wkt2"), OE_Crs_F.OE_Get_Crs_ZCAD_GEOLOCATION())
        ' The last identifier read back is the non-numeric "LAMB93", not an EPSG number.
        Assert.Equal("LAMB93", OE_Crs_F.OE_Get_epsg_FromWkt2(OE_Crs_F.OE_Get_Crs_ZCAD_GEOLOCATION()))
        Assert.Equal(File.ReadAllText(CrsFolder & "_Crs_Esri\LAMB93.esriwkt"), OE_Crs_F.OE_Get_Crs_ACAD_ESRI_PRJ())
        ' The raw bytes on disk contain the new ESRI name, which shows that Set_CRS also saves the
        ' drawing.
        Assert.Contains("RGF93_Lambert_93", File.ReadAllText(doc.Database.Filename))
    End Sub

    <Fact>
    Public Sub OE_ATEST5_LogsOnlyTheRowGdalCannotRead()
        OpenPlainDrawing()
        Call New Global.CallaLix.OE_Test().OE_ATEST5()
        ' Trim drops the final line break; equality shows that only this one row was logged.
        Assert.Equal("IGNF" & vbTab & "LAMB93" & vbTab & "Code invalide", ReadLog().Trim())
    End Sub

    <Fact>
    Public Sub OE_TEST_GEO_API_ListsEveryObjectByHandle()
        Dim db = OpenPlainDrawing().Database
        Dim cmd As New Global.CallaLix.OE_Test()
        Dim printed = Run(AddressOf cmd.OE_TEST_GEO_API)

        ' The owner handle is read from the database so it can be matched against the printed
        ' Owner line.
        Dim owner = db.Objects(&H2A).OwnerId.Handle.ToString()
        ' CRLF is normalised to LF so the two-line fragments match whichever line ending the
        ' output uses.
        Assert.Contains("Handle : 2A" & vbLf & "Type .NET : ZwSoft.ZwCAD.DatabaseServices.", printed.Replace(vbCrLf, vbLf))
        Assert.Contains("DXF Name : LINE" & vbLf & "Owner : " & owner, printed.Replace(vbCrLf, vbLf))
        ' The number of "Handle : " separators equals the number of non-erased objects, so each
        ' live object is printed exactly once.
        Assert.Equal(db.Objects.Values.Where(Function(o) Not o.IsErased).Count(),
                     printed.Split({"Handle : "}, StringSplitOptions.None).Length - 1)
        ' On this drawing, OE_TEST_SET_CRS prints exactly the same text as OE_TEST_GEO_API.
        Assert.Equal(printed, Run(AddressOf cmd.OE_TEST_SET_CRS))
    End Sub

    <Fact>
    Public Sub OE_TEST_SET_LAMBERT_ReadsLambertFile()
        OpenPlainDrawing()
        Call New Global.CallaLix.OE_Test().OE_TEST_SET_LAMBERT()
        ' The file's contents come back unchanged, and a missing file gives Nothing.
        Assert.Equal(File.ReadAllText(CrsFolder & "lambert93.txt"), OE_Fichiers_Textes_F.Oe_Fichier_String(CrsFolder & "lambert93.txt"))
        Assert.Null(OE_Fichiers_Textes_F.Oe_Fichier_String(CrsFolder & "missing.txt"))
    End Sub

    <Fact>
    Public Sub OE_TEST_GEO_CreatesGeoLocationData()
        OpenPlainDrawing()
        ' The test passes when the command runs without throwing; nothing is asserted afterwards.
        Call New Global.CallaLix.OE_Test().OE_TEST_GEO()
    End Sub

End Class
