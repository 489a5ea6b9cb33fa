Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports ZwSoft.Windows
Module OE_Ribbon_F

    <DllImport("gdi32.dll")>
    Public Function DeleteObject(hObject As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Scales the bitmap to largeur x hauteur and returns a WPF image, or Nothing if the conversion
    ''' fails. The source bitmap is not disposed here.
    ''' </summary>
    Public Function ToBitmapSource(bitmap As System.Drawing.Bitmap, largeur As Integer, hauteur As Integer) As System.Windows.Media.ImageSource
        ' Crée une nouvelle image à partir du bitmap avec les dimensions spécifiées
        Dim newImage As New System.Drawing.Bitmap(largeur, hauteur)

        ' Dessine l'image redimensionnée sur la nouvelle image
        Using graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(newImage)
            graphics.Clear(System.Drawing.Color.Transparent) ' Efface le fond avant de dessiner
            graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
            graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            ' Redimensionne l'image sans perte de qualité
            graphics.DrawImage(bitmap, 0, 0, largeur, hauteur)
        End Using

        ' Convertit l'image redimensionnée en un objet Bitmap WPF
        Dim hbitmap As IntPtr = newImage.GetHbitmap()
        ' GetHbitmap allocates a GDI handle that the garbage collector does not release, so
        ' Finally deletes it whether or not the conversion succeeds.
        Try
            ' Retourne l'image WPF convertie
            Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(
                hbitmap,
                IntPtr.Zero,
                System.Windows.Int32Rect.Empty,
                System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
        Catch ex As Exception
            ' Reporting the error needs an active document.
            ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & ex.Message)
        Finally
            DeleteObject(hbitmap)
            newImage.Dispose()
        End Try
        ' This line is reached only when the conversion threw.
        Return Nothing
    End Function
End Module
