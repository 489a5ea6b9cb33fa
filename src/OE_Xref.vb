' Inserts raster images into the model space of the active drawing, and pushes raster images to
' the back of each layout's draw order. The three insertion routines follow the same path. Each
' finds or creates the image dictionary, then reuses the definition stored under the given name or
' creates one and loads it from the file. It then builds a RasterImage whose orientation vectors
' fix its size, appends it, links it to its definition and commits. The routines differ in how
' they size the image and how they report failure. Only the draw-order routine locks the document.
Imports System.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Imports System.Runtime.InteropServices
Imports ZwSoft.ZwCAD.Runtime

Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Module OE_Xref
    ''' <summary>
    ''' Width and height come from the definition's millimetres per pixel times the image's pixel
    ''' counts, multiplied by Echelle. Any exception is logged, and the transaction is disposed
    ''' without commit, so nothing is kept.
    ''' </summary>
    Public Sub InsererRaster(Nom As String, Chemin As String, LaRotation As Double, Echelle As Double, PointInsert As Point3d)
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        Try
            Using tr As Transaction = db.TransactionManager.StartTransaction

                Dim imageName As String = Nom
                Dim imageFile As String = Chemin

                Dim ptIns As Point3d = PointInsert
                Dim ImageDefId As ObjectId = Nothing
                Dim rasterDef As RasterImageDef
                Dim rasterDefCreated As Boolean = False
                ' The image dictionary is created on first use, so a drawing with no images still
                ' gets a place to register the definition.
                Dim imgDictId As ObjectId = RasterImageDef.GetImageDictionary(db)

                If imgDictId.IsNull Then
                    imgDictId =
                    RasterImageDef.CreateImageDictionary(db)
                End If

                Dim imgDict As DBDictionary =
                tr.GetObject(imgDictId, OpenMode.ForRead)
                ' A name already in the dictionary reuses its definition and Chemin is ignored, so
                ' the same name with another path still shows the first file.
                If imgDict.Contains(imageName) Then
                    ImageDefId = imgDict.GetAt(imageName)
                    rasterDef =
                tr.GetObject(ImageDefId, OpenMode.ForWrite)
                Else
                    Dim newRasterDef As RasterImageDef =
                    New RasterImageDef()
                    newRasterDef.SourceFileName = imageFile
                    newRasterDef.Load()
                    ' The dictionary was opened for read and must be upgraded before SetAt adds
                    ' the new definition under Nom.
                    imgDict.UpgradeOpen()
                    ImageDefId = imgDict.SetAt(imageName,
                    newRasterDef)
                    ' rasterDefCreated records that this definition was made here, so it is
                    ' disposed after the image is linked to it.
                    tr.AddNewlyCreatedDBObject(newRasterDef, True)
                    rasterDef = newRasterDef
                    rasterDefCreated = True
                End If


                Dim bt As BlockTable =
                tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim btr As BlockTableRecord =
                tr.GetObject(bt(BlockTableRecord.ModelSpace),
                OpenMode.ForWrite)

                Using rasterImg As New RasterImage()

                    rasterImg.ImageDefId = ImageDefId
                    Dim uInsert As Vector3d
                    Dim vInsert As Vector3d

                    ' In drawings with English measurement, millimetres are divided by 25.4 to
                    ' give inches. For example, 0.5 mm per pixel times 1000 pixels gives 500 mm,
                    ' or about 19.69 units.
                    If db.Measurement =
                    MeasurementValue.English Then

                        uInsert = New Vector3d(rasterDef.ResolutionMMPerPixel.X * rasterImg.ImageWidth / 25.4, 0, 0)
                        vInsert = New Vector3d(0, rasterDef.ResolutionMMPerPixel.Y * rasterImg.ImageHeight / 25.4, 0)
                    Else
                        uInsert = New Vector3d(rasterDef.ResolutionMMPerPixel.X * rasterImg.ImageWidth, 0, 0)
                        vInsert = New Vector3d(0, rasterDef.ResolutionMMPerPixel.Y * rasterImg.ImageHeight, 0)
                    End If
                    Dim insPoint As Point3d = New Point3d(5, 5, 0)
                    ' The image's origin is placed at PointInsert and its edges follow the two
                    ' vectors, so Echelle 2 doubles both width and height.
                    Dim coordSystem As CoordinateSystem3d = New CoordinateSystem3d(ptIns, uInsert * Echelle, vInsert * Echelle)
                    rasterImg.Orientation = coordSystem

                    rasterImg.Rotation = LaRotation

                    btr.AppendEntity(rasterImg)
                    tr.AddNewlyCreatedDBObject(rasterImg, True)

                    ' Reactors are enabled before AssociateRasterDef links the new image to its
                    ' definition.
                    RasterImage.EnableReactors(True)
                    rasterImg.AssociateRasterDef(rasterDef)
                    If rasterDefCreated Then
                        rasterDef.Dispose()
                    End If
                End Using

                tr.Commit()

            End Using
        Catch ex As System.Exception
            ' The full exception text, including the stack trace, goes to the log; the caller gets
            ' no signal that the insertion failed.
            OE_Logger.Logger_ecrire(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Locks the active document, then handles each layout block (model space and paper layouts).
    ''' It gathers every raster image in the layout and moves them together below all other entities
    ''' in that layout's draw order.
    ''' </summary>
    Public Sub OE_SendAllRasterImagesToBack()
        Dim doc As Document =
        Application.DocumentManager.MdiActiveDocument
        Dim database As Database = doc.Database
        Using doc.LockDocument()
            Using tr As Transaction = database.TransactionManager.StartTransaction()
                Dim bt As BlockTable
                bt = tr.GetObject(database.BlockTableId, OpenMode.ForRead)
                For Each btrId As ObjectId In bt
                    Dim btr As BlockTableRecord
                    btr = tr.GetObject(btrId, OpenMode.ForWrite)
                    ' Ordinary block definitions are skipped, so rasters inside block definitions
                    ' keep their order.
                    If Not btr.IsLayout Then
                        Continue For
                    End If
                    Dim raster_ids As New ObjectIdCollection()
                    For Each entId As ObjectId In btr
                        ' TryCast yields Nothing for non-entity objects, and a Nothing reference
                        ' fails the TypeOf test, so such objects are ignored.
                        Dim ent As Entity = TryCast(tr.GetObject(entId, OpenMode.ForRead), Entity)
                        If TypeOf ent Is RasterImage Then
                            raster_ids.Add(entId)
                        End If
                    Next
                    ' The draw order table is opened for write only when the layout has at least
                    ' one raster image.
                    If raster_ids.Count > 0 Then
                        Dim DrawOrder_table As DrawOrderTable
                        DrawOrder_table = tr.GetObject(btr.DrawOrderTableId, OpenMode.ForWrite)
                        DrawOrder_table.MoveToBottom(raster_ids)
                    End If
                Next
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Follows the same insertion path as InsererRaster and adds a fade value. It returns True only
    ''' after the commit; any exception leaves the default False, with no logging.
    ''' </summary>
    Public Function InsererRaster2(Nom As String, Chemin As String, LaRotation As Double, Echelle As Double, Fade As Integer, PointInsert As Point3d) As Boolean
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        Try
            Using tr As Transaction = db.TransactionManager.StartTransaction

                Dim imageName As String = Nom
                Dim imageFile As String = Chemin

                Dim ptIns As Point3d = PointInsert
                Dim ImageDefId As ObjectId = Nothing
                Dim rasterDef As RasterImageDef
                Dim rasterDefCreated As Boolean = False
                Dim imgDictId As ObjectId = RasterImageDef.GetImageDictionary(db)

                If imgDictId.IsNull Then
                    imgDictId =
                    RasterImageDef.CreateImageDictionary(db)
                End If

                Dim imgDict As DBDictionary =
                tr.GetObject(imgDictId, OpenMode.ForRead)
                If imgDict.Contains(imageName) Then
                    ImageDefId = imgDict.GetAt(imageName)
                    rasterDef =
                tr.GetObject(ImageDefId, OpenMode.ForWrite)
                Else
                    Dim newRasterDef As RasterImageDef =
                    New RasterImageDef()
                    newRasterDef.SourceFileName = imageFile
                    newRasterDef.Load()
                    imgDict.UpgradeOpen()
                    ImageDefId = imgDict.SetAt(imageName,
                    newRasterDef)
                    tr.AddNewlyCreatedDBObject(newRasterDef, True)
                    rasterDef = newRasterDef
                    rasterDefCreated = True
                End If


                Dim bt As BlockTable =
                tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim btr As BlockTableRecord =
                tr.GetObject(bt(BlockTableRecord.ModelSpace),
                OpenMode.ForWrite)

                Using rasterImg As New RasterImage()

                    rasterImg.ImageDefId = ImageDefId
                    Dim uInsert As Vector3d
                    Dim vInsert As Vector3d

                    If db.Measurement =
                    MeasurementValue.English Then

                        uInsert = New Vector3d(rasterDef.ResolutionMMPerPixel.X * rasterImg.ImageWidth / 25.4, 0, 0)
                        vInsert = New Vector3d(0, rasterDef.ResolutionMMPerPixel.Y * rasterImg.ImageHeight / 25.4, 0)
                    Else
                        uInsert = New Vector3d(rasterDef.ResolutionMMPerPixel.X * rasterImg.ImageWidth, 0, 0)
                        vInsert = New Vector3d(0, rasterDef.ResolutionMMPerPixel.Y * rasterImg.ImageHeight, 0)
                    End If
                    Dim insPoint As Point3d = New Point3d(5, 5, 0)
                    Dim coordSystem As CoordinateSystem3d = New CoordinateSystem3d(ptIns, uInsert * Echelle, vInsert * Echelle)
                    rasterImg.Orientation = coordSystem

                    rasterImg.Rotation = LaRotation
                    ' CByte throws for a Fade outside 0 to 255; the exception is caught and the
                    ' function returns False with nothing committed.
                    rasterImg.Fade = CByte(Fade)

                    btr.AppendEntity(rasterImg)
                    tr.AddNewlyCreatedDBObject(rasterImg, True)

                    RasterImage.EnableReactors(True)
                    rasterImg.AssociateRasterDef(rasterDef)
                    If rasterDefCreated Then
                        rasterDef.Dispose()
                    End If
                End Using

                tr.Commit()

            End Using
            InsererRaster2 = True
        Catch ex As System.Exception

        End Try
    End Function

    ''' <summary>
    ''' Checks the file and the scale first, then sizes the image from its own pixel proportions
    ''' rather than its resolution. Echelle becomes the width in drawing units and the height
    ''' follows the aspect ratio. Returns False on any rejected input or exception.
    ''' </summary>
    Public Function InsererRaster3(Nom As String, Chemin As String, LaRotation As Double, Echelle As Double, Fade As Integer, PointInsert As Point3d) As Boolean
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        Try
            ' Both checks run before the transaction starts, so a missing file or a scale of zero
            ' or less leaves the drawing unchanged.
            If Not System.IO.File.Exists(Chemin) Then
                InsererRaster3 = False
                Exit Function
            End If

            If Echelle <= 0.0 Then
                InsererRaster3 = False
                Exit Function
            End If

            Using tr As Transaction = db.TransactionManager.StartTransaction


                Dim imageDefId As ObjectId = Nothing
                Dim imgDictId As ObjectId = RasterImageDef.GetImageDictionary(db)

                If imgDictId.IsNull Then
                    imgDictId = RasterImageDef.CreateImageDictionary(db)
                End If

                Dim imgDict As DBDictionary = tr.GetObject(imgDictId, OpenMode.ForRead)

                Dim rasterDef As RasterImageDef
                ' An existing definition under Nom is reused even if Chemin names a different
                ' file; Chemin is still read below for the pixel size.
                If imgDict.Contains(Nom) Then

                    imageDefId = imgDict.GetAt(Nom)
                    ' Associating the image writes to this definition, so it is opened for write.
                    rasterDef = tr.GetObject(imageDefId, OpenMode.ForWrite)

                Else

                    Dim newRasterDef As New RasterImageDef
                    newRasterDef.SourceFileName = Chemin
                    newRasterDef.Load()

                    imgDict.UpgradeOpen()
                    imageDefId = imgDict.SetAt(Nom, newRasterDef)

                    tr.AddNewlyCreatedDBObject(newRasterDef, True)
                    rasterDef = newRasterDef

                End If

                Dim picWidth As Integer
                Dim picHeight As Integer

                ' The file is opened through System.Drawing only to read its pixel dimensions, and
                ' the Using block releases it at once.
                Using img As System.Drawing.Image = System.Drawing.Image.FromFile(Chemin)
                    picWidth = img.Width
                    picHeight = img.Height
                End Using

                ' Exiting here disposes the transaction uncommitted, so a definition added to the
                ' dictionary above is discarded as well.
                If picWidth <= 0 OrElse picHeight <= 0 Then
                    InsererRaster3 = False
                    Exit Function
                End If

                ' For a 1200 by 800 image and Echelle 30, the ratio is 800 / 1200 ≈ 0.667, which
                ' gives a 30 by 20 image. The / operator divides as Double, so the ratio is not
                ' truncated.
                Dim realRatio As Double = picHeight / picWidth

                Dim largeur As Double = Echelle
                Dim hauteur As Double = largeur * realRatio

                Dim uVector As Vector3d = New Vector3d(largeur, 0, 0)
                Dim vVector As Vector3d = New Vector3d(0, hauteur, 0)

                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim btr As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                Using rasterImg As New RasterImage()

                    rasterImg.ImageDefId = imageDefId

                    rasterImg.Orientation = New CoordinateSystem3d(PointInsert, uVector, vVector)

                    rasterImg.Rotation = LaRotation

                    ' Fade is clamped to 0–100, so 150 becomes 100 and -5 becomes 0, and CByte
                    ' cannot overflow.
                    Dim fadeValue As Integer = Math.Max(0, Math.Min(100, Fade))
                    rasterImg.Fade = CByte(fadeValue)

                    btr.AppendEntity(rasterImg)
                    tr.AddNewlyCreatedDBObject(rasterImg, True)

                    RasterImage.EnableReactors(True)
                    rasterImg.AssociateRasterDef(rasterDef)

                End Using

                tr.Commit()
            End Using

            InsererRaster3 = True

        Catch ex As System.Exception
            ' Any failure, including an image file System.Drawing cannot read, reports False; the
            ' Using block has already disposed the transaction without commit.
            InsererRaster3 = False

        End Try
    End Function


End Module
