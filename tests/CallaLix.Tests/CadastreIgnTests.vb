Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports ICSharpCode.SharpZipLib.BZip2
Imports ICSharpCode.SharpZipLib.Tar
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports CallaLix

''' <summary>
''' OE_INSCAD and OE_INSIGN behind their WPF windows: the cadastre listing, download, extraction and
''' block insertion, and the IGN tile reuse, layer, raster insertion and draw order.
''' </summary>
Public Class CadastreIgnTests

    ''' <summary>
    ''' A minimal drawing whose ENTITIES section holds one LINE on layer 0 from 0,0 to 10,5, written
    ''' as group code and value pairs; the insertion tests expect a block holding only that LINE.
    ''' </summary>
    Private Shared ReadOnly SheetDxf As String = Dxf(0, "SECTION", 2, "ENTITIES", 0, "LINE", 8, "0", 10, 0, 20, 0, 11, 10, 21, 5, 0, "ENDSEC", 0, "EOF")

    ''' <summary>Serves <paramref name="pages"/> (path to body, 404 otherwise) on 127.0.0.1 until the listener stops.</summary>
    Private Shared Function Serve(pages As Dictionary(Of String, Byte()), ByRef url As String) As HttpListener
        ' Binding to port 0 makes the system choose a free port. The probe is stopped at once so
        ' that the HttpListener can take the same port on the loopback prefix.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        ' The loop ends when Stop is called. The GetContext call that is waiting then throws, and
        ' the empty Catch ends the thread quietly. IsBackground stops the thread from keeping the
        ' test process alive.
        Dim t As New Thread(Sub()
                                Try
                                    While listener.IsListening
                                        Dim ctx = listener.GetContext()
                                        Dim body As Byte() = Nothing
                                        ' Pages are looked up by the exact AbsolutePath, with case
                                        ' and trailing slash as given; the query string is
                                        ' ignored. Any other path gets an empty 404.
                                        If pages.TryGetValue(ctx.Request.Url.AbsolutePath, body) Then
                                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                                        Else
                                            ctx.Response.StatusCode = 404
                                        End If
                                        ctx.Response.Close()
                                    End While
                                Catch ex As Exception
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return listener
    End Function

    ''' <summary>
    ''' Builds a one-entry tar inside bzip2 in memory. ToArray runs after End Using because the
    ''' bzip2 data is complete only once the streams are closed, and a closed MemoryStream still
    ''' gives its bytes.
    ''' </summary>
    Private Shared Function TarBz2(name As String, content As String) As Byte()
        Dim data = Text.Encoding.UTF8.GetBytes(content)
        Dim ms As New MemoryStream()
        Using tar As New TarOutputStream(New BZip2OutputStream(ms), Text.Encoding.UTF8)
            Dim entry = TarEntry.CreateTarEntry(name)
            entry.Size = data.Length
            tar.PutNextEntry(entry)
            tar.Write(data, 0, data.Length)
            tar.CloseEntry()
        End Using
        Return ms.ToArray()
    End Function

    Private Shared Function NewFolder() As String
        ' Each test gets its own folder, named by a 32-digit hex Guid, so extracted files from
        ' different tests cannot collide.
        Dim dir = Path.Combine(Path.GetTempPath(), "callalix_cad_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub InsCad_ListsDownloadsExtractsAndInsertsTheSheetAsABlockAtTheOrigin()
        Dim db = OpenDrawing().Database
        Dim dir = NewFolder()
        Dim url As String = Nothing
        Dim pages As New Dictionary(Of String, Byte()) From {
            {"/feuilles/75/75056/", Text.Encoding.UTF8.GetBytes("<html><body>" & vbLf &
                "<a href=""/feuilles/75/75056/75056000AB01-dxf.tar.bz2"">75056000AB01-dxf.tar.bz2</a>" & vbLf & "</body></html>")},
            {"/feuilles/75/75056/75056000AB01-dxf.tar.bz2", TarBz2("75056000AB01.dxf", SheetDxf)}}
        Dim server = Serve(pages, url)
        Try
            ' The hrefs of the page, on the cadastre site's root.
            Dim links = OE_Http.Http_Lister_Ahref(url & "feuilles/75/75056/")
            Assert.Equal({"https://cadastre.data.gouv.fr/feuilles/75/75056/75056000AB01-dxf.tar.bz2"}, links)
            Dim archive = Path.Combine(dir, "75056000AB01-dxf.tar.bz2")
            ' To fetch from the local server instead, the path of the listed link is used. The
            ' leading slash is trimmed and the path is appended to url, which already ends in "/",
            ' giving the archive page served above.
            Assert.True(OE_Http.Http_Telecharger_Fichier(url & New Uri(links(0)).AbsolutePath.TrimStart("/"c), archive))
            ' Extraction writes 75056000AB01.dxf into dir, the file the insertion below reads.
            Assert.True(OE_Compress.TarBz2_Extract_Dxf(archive, dir))
        Finally
            ' The server is stopped in Finally, so a failing assertion still frees the port and
            ' ends the serving thread.
            server.Stop()
        End Try

        Dim id = Block_Insertion_From_File_ObjectId(Path.Combine(dir, "75056000AB01.dxf"), New Point3d(0, 0, 0), 0, 1)
        Using tr = db.TransactionManager.StartTransaction()
            Dim ref = CType(tr.GetObject(id, OpenMode.ForRead), BlockReference)
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            ' The reference must land in model space at the origin. Its block must be named after
            ' the file name without its extension.
            Assert.Equal(bt(BlockTableRecord.ModelSpace), ref.OwnerId)
            Assert.Equal(New Point3d(0, 0, 0), ref.Position)
            Assert.Equal(bt("75056000AB01"), ref.BlockTableRecord)
            Dim def = CType(tr.GetObject(ref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
            ' The block definition must hold exactly the sheet's one LINE, listed by DXF name.
            Assert.Equal({"LINE"}, def.Cast(Of ObjectId)().Select(Function(e) tr.GetObject(e, OpenMode.ForRead).GetRXClass().DxfName))
        End Using
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Http_Lister_Ahref_GivesNothingForAFailedRequestAndNoLinksForAnEmptyPage()
        Dim url As String = Nothing
        Dim server = Serve(New Dictionary(Of String, Byte()) From {{"/empty/", Text.Encoding.UTF8.GetBytes("<html></html>")}}, url)
        Try
            ' OE_Inserer_Cadastre tells "Pas de fichier trouvé" only for Nothing.
            Assert.Null(OE_Http.Http_Lister_Ahref(url & "missing/"))
            ' A page that loads but holds no anchor gives an empty list, not Nothing, so callers
            ' can tell "no files" from "request failed".
            Assert.Empty(OE_Http.Http_Lister_Ahref(url & "empty/"))
            ' A 404 for the archive gives False rather than an exception.
            Assert.False(OE_Http.Http_Telecharger_Fichier(url & "missing.tar.bz2", Path.Combine(Path.GetTempPath(), "callalix_missing.tar.bz2")))
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TarBz2_Extract_Dxf_IsFalseWithoutThrowingForABrokenArchiveOrOneWithoutDxf()
        Dim dir = NewFolder()
        Dim broken = Path.Combine(dir, "broken.tar.bz2")
        ' Plain text is not bzip2 data. Each case extracts into its own subfolder, "a" or "b", so
        ' the two results cannot mix.
        File.WriteAllText(broken, "not an archive")
        Assert.False(OE_Compress.TarBz2_Extract_Dxf(broken, Path.Combine(dir, "a")))
        Dim noDxf = Path.Combine(dir, "readme.tar.bz2")
        ' A valid archive whose only entry is readme.txt still gives False, because no DXF comes
        ' out of it.
        File.WriteAllBytes(noDxf, TarBz2("readme.txt", "x"))
        Assert.False(OE_Compress.TarBz2_Extract_Dxf(noDxf, Path.Combine(dir, "b")))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Block_Insertion_From_File_ReusesTheBlockOfThatNameOnASecondInsertion()
        Dim db = OpenDrawing().Database
        Dim dir = NewFolder()
        Dim sheet = Path.Combine(dir, "feuille.dxf")
        File.WriteAllText(sheet, SheetDxf)
        Dim first = Block_Insertion_From_File_ObjectId(sheet, New Point3d(0, 0, 0), 0, 1)
        ' The rewritten file gains a POINT after the LINE. If it were read again, the block would
        ' hold two entities.
        File.WriteAllText(sheet, SheetDxf.Replace("ENTITIES" & vbCrLf, "ENTITIES" & vbCrLf & "  0" & vbCrLf & "POINT" & vbCrLf))
        Dim second = Block_Insertion_From_File_ObjectId(sheet, New Point3d(0, 0, 0), 0, 1)
        Using tr = db.TransactionManager.StartTransaction()
            Dim a = CType(tr.GetObject(first, OpenMode.ForRead), BlockReference)
            Dim b = CType(tr.GetObject(second, OpenMode.ForRead), BlockReference)
            ' Two distinct references share one block definition, found by the name taken from the
            ' file.
            Assert.NotEqual(a.ObjectId, b.ObjectId)
            Assert.Equal(a.BlockTableRecord, b.BlockTableRecord)
            ' Not reloaded from the file: the block keeps its one LINE.
            Assert.Single(CType(tr.GetObject(a.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId)())
        End Using
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub InsIgn_InsertsTheTileOnTheLayerAndSendsItToBack()
        Dim db = OpenDrawing(Dxf(0, "SECTION", 2, "ENTITIES", 0, "LINE", 5, "A0", 8, "0", 10, 0, 20, 0, 11, 1, 21, 1, 0, "ENDSEC", 0, "EOF")).Database
        ' The spaces in the name are kept as they stand. The same string becomes the file name and
        ' the key of the image definition.
        Dim name = "IGN_IGNFLAMB93_ HRHOPHOTOS_ 1024_ 1000-2000_2000-3000"
        ' The folder of this fixed path must already exist, or Bitmap.Save fails.
        Dim tile = "C:\Wellevio_zw\_tmp\_Ign tiles\" & name & ".png"
        ' A 40 by 20 pixel image: with the width set to the 1000 tile side, the height comes out
        ' at 1000 * 20 / 40 = 500.
        Using bmp As New Drawing.Bitmap(40, 20)
            bmp.Save(tile, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' Index 0 is the tile's path and index 1 its name. InsererRaster3 takes them in the other
        ' order.
        Dim result = New List(Of String) From {tile, name}
        ' The form's formats that System.Drawing can save each get their image format; svg is kept as downloaded.
        For Each f In {"image/gif", "image/png; mode=8bit", "image/tiff8", "image/geotiff8"}
            Assert.NotNull(Oe_Ign_F.ImageFormatTypeDraw(f))
        Next
        Assert.Null(Oe_Ign_F.ImageFormatTypeDraw("image/svg+xml"))

        ' What InsertIgnTiles does next with the tile of lower corner 1000,2000 and side 1000.
        OE_Calques_F.CalqueCourant("0_IGN")
        ' 1000 is the tile side, giving the X axis length, and 30 is the fade checked below. The
        ' point is the tile's lower corner.
        Assert.True(OE_Xref.InsererRaster3(result(1), result(0), 0, 1000, 30, New Point3d(1000, 2000, 0)))
        OE_Xref.OE_SendAllRasterImagesToBack()

        Using tr = db.TransactionManager.StartTransaction()
            Assert.Equal("0_IGN", CType(tr.GetObject(db.Clayer, OpenMode.ForRead), LayerTableRecord).Name)
            Dim images = CType(tr.GetObject(RasterImageDef.GetImageDictionary(db), OpenMode.ForRead), DBDictionary)
            Dim def = CType(tr.GetObject(images.GetAt(name), OpenMode.ForRead), RasterImageDef)
            Assert.Equal(tile, def.SourceFileName)
            Dim ms = CType(tr.GetObject(CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            ' FullOrder lists the kept order, then the other entities. After sending to back, that
            ' gives the image first and the LINE second, two in all.
            Dim order = CType(tr.GetObject(ms.DrawOrderTableId, OpenMode.ForRead), DrawOrderTable).FullOrder()
            Assert.Equal(2, order.Count)
            ' First in the order means drawn at the bottom, under the LINE.
            Dim img = Assert.IsType(Of RasterImage)(order(0))
            Assert.Equal(def.ObjectId, img.ImageDefId)
            Assert.Equal("0_IGN", img.Layer)
            Assert.Equal(New Point3d(1000, 2000, 0), img.Orientation.Origin)
            ' Width the tile's side, height after the 40 x 20 px file.
            Assert.Equal(New Vector3d(1000, 0, 0), img.Orientation.Xaxis)
            Assert.Equal(New Vector3d(0, 500, 0), img.Orientation.Yaxis)
            Assert.Equal(30, CInt(img.Fade))
        End Using
        ' The same tile inserted again by a later run on that window reuses its definition.
        Assert.True(OE_Xref.InsererRaster3(result(1), result(0), 0, 1000, 30, New Point3d(1000, 2000, 0)))
        File.Delete(tile)
    End Sub

    <Fact>
    Public Sub CalqueCourant_ThawsAFrozenLayerItMakesCurrent()
        ' Layer FOND has flag 70 set to 1, which in DXF marks it frozen, and colour 7.
        Dim db = OpenDrawing(Dxf(0, "SECTION", 2, "TABLES", 0, "TABLE", 2, "LAYER", 0, "LAYER", 5, "10", 2, "FOND", 70, 1, 62, 7,
                                 0, "ENDTAB", 0, "ENDSEC", 0, "EOF")).Database
        ' A frozen layer cannot be the current one in the host, so CalqueCourant must thaw it as
        ' it makes it current. Both checks below depend on that.
        OE_Calques_F.CalqueCourant("FOND")
        Using tr = db.TransactionManager.StartTransaction()
            Dim layer = CType(tr.GetObject(db.Clayer, OpenMode.ForRead), LayerTableRecord)
            Assert.Equal("FOND", layer.Name)
            Assert.False(layer.IsFrozen)
        End Using
    End Sub

End Class
