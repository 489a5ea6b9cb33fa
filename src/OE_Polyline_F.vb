' Reads lightweight polyline vertices into 2D lists or 3D collections at zero elevation, reduces a
' 2D point list to a rounded bounding box, and opens a polyline by id in the active drawing. Each
' helper catches exceptions and returns Nothing instead of throwing, so callers must test for
' Nothing.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.ApplicationServices
Module OE_Polyline_F

    Public Function OE_Polyline_GetVertexs3D(ByVal Poly As Polyline) As Point3dCollection
        Dim P1 As Point3d
        Dim P2 As Point2d
        Dim PCol As New Point3dCollection
        Try
            ' A polyline with no vertices gives an empty collection, while a Nothing polyline
            ' throws and ends in the Catch.
            For I = 0 To Poly.NumberOfVertices - 1
                P2 = Poly.GetPoint2dAt(I)
                ' GetPoint2dAt gives coordinates in the polyline's own plane, and Z is fixed at 0,
                ' so the polyline's Elevation is not carried over.
                P1 = New Point3d(P2.X, P2.Y, 0)
                PCol.Add(P1)
            Next
            Return PCol
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function OE_Polyline_GetMaxAndMinVertex(ByVal LListPnt As List(Of Point2d)) As List(Of Point2d)
        Dim Pmin As New Point2d
        Dim Pmax As New Point2d
        ' The sentinels are ±10^8, because ^ binds before the minus sign. Bounds are right only
        ' for coordinates inside that range, and an empty list returns Pmin (10^8, 10^8) lying
        ' above and right of Pmax (-10^8, -10^8).
        Dim Xmin As Double = 10 ^ 8
        Dim Xmax As Double = -10 ^ 8
        Dim Ymin As Double = 10 ^ 8
        Dim Ymax As Double = -10 ^ 8
        Try
            Dim ListePntMaxET_MiN As New List(Of Point2d)
            For Each Pt As Point2d In LListPnt
                If Pt.X < Xmin Then Xmin = Pt.X
                If Pt.Y < Ymin Then Ymin = Pt.Y
                If Pt.X > Xmax Then Xmax = Pt.X
                If Pt.Y > Ymax Then Ymax = Pt.Y
            Next
            ' The two rounding modes differ only at .5: Xmin 2.5 becomes 3, Xmax 2.5 becomes 2,
            ' and Xmax 3.5 becomes 4. Other values round to the nearest integer, so each side can
            ' move up to 0.5 in or out; for example, Xmin 2.6 becomes 3.
            Pmin = New Point2d(Math.Round(Xmin, 0, MidpointRounding.AwayFromZero), Math.Round(Ymin, 0, MidpointRounding.AwayFromZero))
            Pmax = New Point2d(Math.Round(Xmax, 0, MidpointRounding.ToEven), Math.Round(Ymax, 0, MidpointRounding.ToEven))
            ' Index 0 holds the lower-left corner and index 1 the upper-right corner.
            ListePntMaxET_MiN.Add(Pmin)
            ListePntMaxET_MiN.Add(Pmax)
            Return ListePntMaxET_MiN
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The id is opened from the active drawing's database. An id from another drawing, or an
    ''' object that is not a Polyline, throws; the exception is printed to debug output, and the
    ''' function falls through, returning Nothing. The object is returned after its transaction has
    ''' committed and been disposed.
    ''' </summary>
    Public Function OE_GetPolylineFromObjectID(ByVal lObjectID As ObjectId, ByVal lopenMode As OpenMode) As Polyline
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim lDb As Database = doc.Database
        Try
            Dim Plinge As Polyline
            Using ltrans As Transaction = lDb.TransactionManager.StartTransaction
                Plinge = ltrans.GetObject(lObjectID, lopenMode)
                ltrans.Commit()
            End Using
            Return Plinge
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
    End Function
    Public Function OE_GetVertexs3D(ByVal Poly As Polyline) As Point3dCollection
        Dim P1 As Point3d
        Dim P2 As Point2d
        Dim PCol As New Point3dCollection
        Try
            For I = 0 To Poly.NumberOfVertices - 1
                P2 = Poly.GetPoint2dAt(I)
                P1 = New Point3d(P2.X, P2.Y, 0)
                PCol.Add(P1)
            Next
            Return PCol
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Computes the same bounds, with the same rounding, as OE_Polyline_GetMaxAndMinVertex.
    ''' </summary>
    Public Function OE_GetMaxAndMinVertex(ByVal LListPnt As List(Of Point2d)) As List(Of Point2d)
        Dim Pmin As New Point2d
        Dim Pmax As New Point2d
        Dim Xmin As Double = 10 ^ 8
        Dim Xmax As Double = -10 ^ 8
        Dim Ymin As Double = 10 ^ 8
        Dim Ymax As Double = -10 ^ 8
        Try
            Dim ListePntMaxET_MiN As New List(Of Point2d)
            For Each Pt As Point2d In LListPnt
                If Pt.X < Xmin Then Xmin = Pt.X
                If Pt.Y < Ymin Then Ymin = Pt.Y
                If Pt.X > Xmax Then Xmax = Pt.X
                If Pt.Y > Ymax Then Ymax = Pt.Y
            Next
            Pmin = New Point2d(Math.Round(Xmin, 0, MidpointRounding.AwayFromZero), Math.Round(Ymin, 0, MidpointRounding.AwayFromZero))
            Pmax = New Point2d(Math.Round(Xmax, 0, MidpointRounding.ToEven), Math.Round(Ymax, 0, MidpointRounding.ToEven))
            ListePntMaxET_MiN.Add(Pmin)
            ListePntMaxET_MiN.Add(Pmax)
            Return ListePntMaxET_MiN
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Keeps the raw 2D vertices in order, which is the input OE_GetMaxAndMinVertex takes, so its
    ''' result can go straight there to get the polyline's rounded bounding box.
    ''' </summary>
    Public Function OE_GetVertexs2D_tollist(ByVal Poly As Polyline) As List(Of Point2d)
        Dim P2 As Point2d
        Dim PCol As New List(Of Point2d)
        Try
            For I = 0 To Poly.NumberOfVertices - 1
                P2 = Poly.GetPoint2dAt(I)
                PCol.Add(P2)
            Next
            Return PCol
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
