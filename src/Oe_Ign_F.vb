' Downloads map tiles from the geopf.fr WMS service for one or more rectangular areas of the
' drawing and, in image mode, inserts each tile as a raster image. InsertIgnTiles drives the work:
' it reads options from OE_Ign_Form, takes the area from two picked corners or from the extents of
' each selected lightweight polyline, cuts each area into a grid of square tiles, and calls
' IgnDownloadTiles once per tile. ImageFormatType and ImageFormatTypeDraw turn the chosen MIME
' format into the file extension and the System.Drawing encoder that IgnDownloadTiles uses to name
' and save each file. A file already on disk is reused and not downloaded again.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports _ZwSoft = ZwSoft
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.GraphicsInterface
Imports ZwSoft.ZwCAD.GraphicsSystem
Imports DM = ZwSoft.ZwCAD.ApplicationServices.Application

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.IO.TextReader
Imports System.Data.SqlClient
Imports System.Web

Imports CallaLix.FC_Structure_F

Module Oe_Ign_F

    Structure UnPoint
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim LaLat As Double
        Dim LaLong As Double
    End Structure

    ''' <summary>
    ''' One downloaded tile: PointInsert is the tile's lower-left corner in drawing units, Chemin
    ''' the full file path and Nom the file name without folder or extension, as returned by
    ''' IgnDownloadTiles.
    ''' </summary>
    Structure Fichier
        Dim PointInsert As Point2d
        Dim Nom As String
        Dim Chemin As String
        Dim Fader As Integer
    End Structure

    ''' <summary>
    ''' VecRas is passed to the options form as WMs_Stat and ends up as the suffix of the service
    ''' URL. OptionObj "N" means the area is picked as a window, and any other value means it comes
    ''' from selected polylines. Nothing happens unless the form closes with Status set.
    ''' </summary>
    Sub InsertIgnTiles(VecRas As String, OptionObj As String)

        Dim l_doc As Document = DM.DocumentManager.MdiActiveDocument
        Dim l_db As Database = l_doc.Database
        Dim PointInterpole As PromptPointResult
        Dim PointInterpole1 As PromptPointResult
        Dim listSelPolyline As SelectionSet
        Dim Polyligne3D As _ZwSoft.ZwCAD.DatabaseServices.Polyline
        Dim ListListvertexCopyClean As New List(Of List(Of Point2d))
        Dim ListvertexClean As List(Of Point2d)

        Dim Listvertex As List(Of Point2d)

        Dim IgnOptForm As New OE_Ign_Form
        IgnOptForm.WMs_Stat = VecRas
        IgnOptForm.ShowDialog()

        If IgnOptForm.Status Then
            If OptionObj = "N" Then
                Dim PointWin As New Point3d(0, 0, 0)
                PointInterpole = l_doc.Editor.GetPoint("Entrer Point fenetre 1")
                PointInterpole1 = l_doc.Editor.GetPoint("Entrer Point fenetre 2")
                Dim Pt3d As Point3d = PointInterpole.Value
                Dim Pt3d2 As Point3d = PointInterpole1.Value
                ' A corner exactly at the origin for either pick ends the command with nothing
                ' downloaded.
                If Pt3d = PointWin Or Pt3d2 = PointWin Then Return

                ' Corners are ordered and rounded to whole units so that Ville(0) is the
                ' lower-left and Ville(1) the upper-right corner, as the grid code assumes; picks
                ' (10.6, 5) and (2.2, 9.4) give (2, 5) and (11, 9).
                Dim PtMin As New Point2d(Math.Round(Math.Min(Pt3d.X, Pt3d2.X), 0), Math.Round(Math.Min(Pt3d.Y, Pt3d2.Y), 0))
                Dim PtMax As New Point2d(Math.Round(Math.Max(Pt3d.X, Pt3d2.X), 0), Math.Round(Math.Max(Pt3d.Y, Pt3d2.Y), 0))

                Dim new_listvertex As New List(Of Point2d)
                new_listvertex.Add(PtMin)
                new_listvertex.Add(PtMax)
                ListListvertexCopyClean.Add(new_listvertex)
            Else
                listSelPolyline = Oe_Selection_F.OE_Selection_Filter_Object_Layer("LWPOLYLINE", "*")

                ' A cancelled selection gives Nothing: there is no outline to cover.
                If IsNothing(listSelPolyline) Then Return

                ' Each polyline is read inside this transaction, which keeps it open while its vertices are read.
                Using trPoly As Transaction = l_db.TransactionManager.StartTransaction()
                    For Each ObjID In listSelPolyline
                        Polyligne3D = OE_Polyline_F.OE_GetPolylineFromObjectID(ObjID.objectid, OpenMode.ForRead)

                        Listvertex = New List(Of Point2d)
                        Listvertex = OE_Polyline_F.OE_GetVertexs2D_tollist(Polyligne3D)

                        ListvertexClean = New List(Of Point2d)
                        ' Reduces the outline to a two-point corner list, the same shape the
                        ' window case builds, which the tiling loop reads as Ville(0) and
                        ' Ville(1); the tiling therefore follows the polyline's extents, not its
                        ' exact shape.
                        ListvertexClean = OE_Polyline_F.OE_GetMaxAndMinVertex(Listvertex)

                        ListListvertexCopyClean.Add(ListvertexClean)
                    Next
                    trPoly.Commit()
                End Using

            End If
            For Each Ville In ListListvertexCopyClean
                ' Largeur and Hauteur are Long, so fractional extents are rounded on assignment. A
                ' zero height is not skipped and still gives one row of tiles.
                Dim Largeur As Long = (Ville(1).X - Ville(0).X)
                Dim Hauteur As Long = (Ville(1).Y - Ville(0).Y)
                Dim DecalageX As Long
                Dim DecalageY As Long
                ' An outline of zero width covers no area: it has no tile to download.
                If Largeur = 0 Then Continue For

                Dim ProgressForm As New OE_Progress_Form

                Try
                    Dim SizeTiles As Object
                    If OptionObj = "N" Then
                        SizeTiles = IgnOptForm.HS_Tile_Size.Value
                    Else
                        ' For polylines the tile side is the outline width capped at 1000 drawing
                        ' units; the slider value is used only for picked windows.
                        If Largeur < 1000 Then
                            SizeTiles = Largeur
                        Else
                            SizeTiles = 1000
                        End If

                    End If

                    ' Math.Round rounds half to even and one tile is always added: with Largeur
                    ' 2400 and SizeTiles 1000, Round(2.4)=2 gives 3 columns spanning 3000; with
                    ' 2500, Round(2.5)=2 also gives 3; with 500 (tile 500), 2 columns spanning
                    ' 1000.
                    Dim NbColonnes As Integer = Math.Round(Largeur / SizeTiles, 0) + 1
                    Dim NbLignes As Integer = Math.Round(Hauteur / SizeTiles, 0) + 1

                    Dim ListPointMax As List(Of Point2d) = New List(Of Point2d)
                    Dim ListPointMin As List(Of Point2d) = New List(Of Point2d)

                    ' Tiles go column by column, bottom to top within a column. ListPointMin and
                    ' ListPointMax are filled in the same order, so one index pairs the two
                    ' corners of a tile.
                    For i As Integer = 1 To NbColonnes
                        For f As Integer = 1 To NbLignes
                            DecalageX = SizeTiles * (i - 1)
                            DecalageY = SizeTiles * (f - 1)
                            Dim NewPtMi As New Point2d(Ville(0).X + DecalageX, Ville(0).Y + DecalageY)
                            Dim NewPtMa As New Point2d(CDbl(Ville(0).X + DecalageX + SizeTiles), CDbl(Ville(0).Y + DecalageY + SizeTiles))
                            ListPointMin.Add(NewPtMi)
                            ListPointMax.Add(NewPtMa)
                        Next
                    Next

                    Dim FormatTypy As String = ImageFormatType(IgnOptForm.CB_Format.Text)
                    Dim FormatTypyDraw As ImageFormat = ImageFormatTypeDraw(IgnOptForm.CB_Format.Text)
                    Dim ListPArentsPolys2 As New List(Of Fichier)

                    ProgressForm.PB_Progression.Maximum = ListPointMin.Count()
                    ProgressForm.Show()
                    ProgressForm.UpdateLayout()
                    ' Invoking an empty delegate at Background priority lets the dispatcher finish
                    ' higher-priority work such as rendering, so the progress window is drawn
                    ' before the blocking download loop starts.
                    ProgressForm.Dispatcher.Invoke(Sub()
                                                   End Sub, Windows.Threading.DispatcherPriority.Background)

                    If IgnOptForm.MonApp = "image" Then

                        ' km is the shared index into ListPointMax and, after each tile, the
                        ' progress bar value.
                        Dim km As Integer = 0

                        For Each Pointy In ListPointMin

                            Dim ListePt As List(Of String)
                            ListePt = New List(Of String)
                            Dim TileFichier As New Fichier

                            ' The path comes back at index 0 and the name at index 1 even when the
                            ' download failed, so failed tiles are only filtered out later by
                            ' File.Exists.
                            ListePt = IgnDownloadTiles(IgnOptForm.TB_OutputPath.Text, Pointy, ListPointMax.Item(km), IgnOptForm.CB_Format.Text, FormatTypy, FormatTypyDraw, IgnOptForm.CB_Size.Text, IgnOptForm.CB_Services.Text, IgnOptForm.CB_Src.Text, IgnOptForm.CB_Clef.Text, IgnOptForm.WMs_Stat)

                            km += 1

                            TileFichier.PointInsert = Pointy
                            TileFichier.Chemin = ListePt(0)
                            TileFichier.Nom = ListePt(1)

                            ListPArentsPolys2.Add(TileFichier)

                            ProgressForm.Dispatcher.Invoke(Sub()
                                                               ProgressForm.LB_Progression.Text = TileFichier.Nom
                                                               ProgressForm.PB_Progression.Value = km
                                                           End Sub, Windows.Threading.DispatcherPriority.Background)

                        Next

                        ProgressForm.Hide()


                        ' The layer is set after all downloads because IgnDownloadTiles makes
                        ' "0_IGN_" current on every call; this later call decides the layer the
                        ' rasters land on.
                        If IgnOptForm.CHK_CreateLayer.IsChecked Then
                            OE_Calques_F.CalqueCourant("0_IGN")
                        Else
                            OE_Calques_F.CalqueCourant(IgnOptForm.CB_Layer.Text)
                        End If

                        For Each Pointy In ListPArentsPolys2
                            If System.IO.File.Exists(Pointy.Chemin) Then
                                Dim RasterPointInsert As New Point3d(Pointy.PointInsert.X, Pointy.PointInsert.Y, 0)
                                ' Each tile is placed at its lower-left corner at Z 0, with the
                                ' tile size and the fade slider value passed along; tiles whose
                                ' files were never written are skipped.
                                OE_Xref.InsererRaster3(Pointy.Nom, Pointy.Chemin, 0, SizeTiles, IgnOptForm.HS_Fade.Value, RasterPointInsert)
                            End If
                        Next


                    ElseIf IgnOptForm.MonApp = "application" Then
                        ' In application mode the whole outline is requested as one file, with no
                        ' tiling and no insertion; the grid built above goes unused.
                        IgnDownloadTiles(IgnOptForm.TB_OutputPath.Text, Ville(0), Ville(1), IgnOptForm.CB_Format.Text, FormatTypy, FormatTypyDraw, IgnOptForm.CB_Size.Text, IgnOptForm.CB_Services.Text, IgnOptForm.CB_Src.Text, IgnOptForm.CB_Clef.Text, IgnOptForm.WMs_Stat)
                    End If

                    Debug.Print("prout")
                    ' Runs after each outline, so rasters from all outlines go behind other
                    ' objects.
                    OE_Xref.OE_SendAllRasterImagesToBack()
                    ProgressForm.Close()

                Catch ex As _ZwSoft.ZwCAD.Runtime.Exception
                    ' Only ZwCAD runtime exceptions are caught here, and returning abandons every
                    ' outline not yet processed; other exception types propagate to the caller.
                    ProgressForm.Close()
                    IgnOptForm.Hide()
                    Return
                End Try
            Next

        End If

    End Sub

    ''' <summary>
    ''' Maps the MIME type chosen in the form to the extension appended to tile files; several TIFF
    ''' and PNG variants share one extension. An unlisted type returns Nothing, which concatenates
    ''' as an empty string, so the file gets no extension.
    ''' </summary>
    Function ImageFormatType(ByVal Formatty As String) As String
        Dim ExtensionType As String
        Select Case Formatty
            Case "image/jpeg"
                ExtensionType = ".jpeg"
            Case "image/png"
                ExtensionType = ".png"
            Case "image/tiff"
                ExtensionType = ".tiff"
            Case "image/geotiff"
                ExtensionType = ".tiff"
            Case "image/geotiff8"
                ExtensionType = ".tiff"
            Case "image/gif"
                ExtensionType = ".gif"
            Case "image/png; mode=8bit"
                ExtensionType = ".png"
            Case "image/svg+xml"
                ExtensionType = ".svg"
            Case "image/tiff8"
                ExtensionType = ".tiff"
            Case "application/atom+xml"
                ExtensionType = ".atom"
            Case "application/json;type=utfgrid"
                ExtensionType = ".json"
            Case "application/pdf"
                ExtensionType = ".pdf"
            Case "application/rss+xml"
                ExtensionType = ".rss"
            Case "application/vnd.google-earth.kml+xml"
                ExtensionType = ".kml"
            Case "application/vnd.google-earth.kml+xml;mode=networklink"
                ExtensionType = ".kml"
            Case "application/vnd.google-earth.kmz"
                ExtensionType = ".kmz"
        End Select

        Return ExtensionType
    End Function

    ''' <summary>
    ''' Returns the System.Drawing encoder for raster MIME types only; svg and every application
    ''' type return Nothing, which makes IgnDownloadTiles write the response bytes unchanged.
    ''' </summary>
    Function ImageFormatTypeDraw(ByVal Formatty As String) As ImageFormat
        Dim ExtensionType As ImageFormat
        Select Case Formatty
            Case "image/jpeg"
                ExtensionType = ImageFormat.Jpeg
            Case "image/png"
                ExtensionType = ImageFormat.Png
            Case "image/tiff"
                ExtensionType = ImageFormat.Tiff
            Case "image/geotiff"
                ExtensionType = ImageFormat.Tiff
            Case "image/geotiff8"
                ExtensionType = ImageFormat.Tiff
            Case "image/gif"
                ExtensionType = ImageFormat.Gif
            Case "image/png; mode=8bit"
                ExtensionType = ImageFormat.Png
            Case "image/tiff8"
                ExtensionType = ImageFormat.Tiff
        End Select

        Return ExtensionType
    End Function

    ''' <summary>
    ''' Builds a WMS 1.3.0 GetMap request for one bounding box, saves the response under chemin with
    ''' a name made from CRS, layer, pixel size and corners, and returns the full path then the
    ''' name. When the target file already exists no request is made, so tiles act as a cache across
    ''' runs.
    ''' </summary>
    Function IgnDownloadTiles(chemin As String, PointsMin As Point2d, PointsMax As Point2d, Format As String, FormatFIle As String, FormatImage As ImageFormat, SIzeOfPixel As String, Service As String, Src As String, Clef As String, WMS_Type As String) As List(Of String)

        ' Keeps the first 2 and last 8 characters of the layer name; for names under 10 characters
        ' the parts overlap, so "ABCDE" gives "ABABCDE".
        Dim FormatYpos As String = Left(Service, 2) + Right(Service, 8)
        ' The MIME top-level type, e.g. "image" from "image/png; mode=8bit".
        Dim Formatu As String = Split(Format, "/")(0)
        Dim Inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' The invariant culture keeps a dot as decimal separator so commas only separate values:
        ' min (651000.5, 6862000) and max (652000.5, 6863000) give
        ' "651000.5,6862000,652000.5,6863000".
        Dim retorno As String = PointsMin.X.ToString(Inv) + "," + PointsMin.Y.ToString(Inv) + "," + PointsMax.X.ToString(Inv) + "," + PointsMax.Y.ToString(Inv)

        Debug.Print(retorno)

        CalqueCourant("0_IGN_")

        ' WMS_Type completes the endpoint name after "wms-". WIDTH and HEIGHT both take
        ' SIzeOfPixel, so each tile is requested as a square image.
        Dim urlco As String = "https://data.geopf.fr/wms-"
        urlco = urlco + WMS_Type
        urlco = urlco + "?LAYERS="
        urlco = urlco + Service
        urlco = urlco + "&Format="
        urlco = urlco + Format
        urlco = urlco + "&SERVICE=WMS&Version=1.3.0&REQUEST=GetMap&STYLES=&CRS="
        urlco = urlco + Src
        urlco = urlco + "&BBOX="
        urlco = urlco + retorno
        urlco = urlco + "&WIDTH="
        urlco = urlco + SIzeOfPixel
        urlco = urlco + "&HEIGHT="
        urlco = urlco + SIzeOfPixel

        ' Colons are removed from the CRS because Windows file names cannot contain them;
        ' RetourFile is the same name without folder or extension and becomes the raster's name.
        Dim Destimer As String = chemin + "\IGN_" + Replace(Src, ":", "") + "_ " + FormatYpos + "_ " + SIzeOfPixel + "_ " + CStr(PointsMin.X) + "-" + CStr(PointsMin.Y) + "_" + CStr(PointsMax.X) + "-" + CStr(PointsMax.Y) + FormatFIle
        Dim RetourFile As String = "IGN_" + Replace(Src, ":", "") + "_ " + FormatYpos + "_ " + SIzeOfPixel + "_ " + CStr(PointsMin.X) + "-" + CStr(PointsMin.Y) + "_" + CStr(PointsMax.X) + "-" + CStr(PointsMax.Y)
        Debug.Print(urlco)

        Dim ListRetour As New List(Of String)

        ListRetour.Add(Destimer)
        ListRetour.Add(RetourFile)


        If Not System.IO.File.Exists(Destimer) Then
            ' TLS 1.2 is set process-wide before each download.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim client As New WebClient
            Try
                Dim myImageData As Byte() = client.DownloadData(urlco)
                ' Image types that System.Drawing saves are decoded and re-saved with FormatImage.
                ' Any other type (svg included) is written as raw bytes, and its path is added a third time.
                If Formatu = "image" AndAlso FormatImage IsNot Nothing Then
                    Dim memoryStream As New System.IO.MemoryStream(myImageData)
                    Dim myImage As System.Drawing.Image = System.Drawing.Bitmap.FromStream(memoryStream)
                    myImage.Save(Destimer, FormatImage)
                    myImage.Dispose()
                    memoryStream.Dispose()
                Else
                    File.WriteAllBytes(Destimer, myImageData)
                    ListRetour.Add(Destimer)
                End If
            Catch ex As System.Exception
                ' Any exception from downloading, decoding or saving shows the same message, and
                ' the list is still returned, so the caller relies on File.Exists to decide
                ' whether to insert the tile.
                Debug.Print(ex.ToString)
                System.Windows.MessageBox.Show("problème de connexion avec le serveur")
            End Try

            client.Dispose()

        End If
        Return ListRetour
    End Function

End Module
