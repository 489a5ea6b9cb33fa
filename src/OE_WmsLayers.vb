''' <summary>
''' Groups WMS layers with a parent CRS list and derives a distinct theme list from them.
''' BuildThemes has to be rerun after Layers changes. It rebuilds Themes in layer order, skips blank
''' themes, and keeps the first spelling among case-insensitive duplicates.
''' </summary>
Public Class OE_WmsLayers

    Public Property Layers As New List(Of OE_WmsLayer)
    Public Property Themes As New List(Of String)
    Public Property ParentCRS As New List(Of String)

    Public Sub BuildThemes()
        Themes.Clear()
        For Each lyr As OE_WmsLayer In Layers
            If String.IsNullOrWhiteSpace(lyr.Theme) Then Continue For
            Dim exists As Boolean = False
            For Each t As String In Themes
                If String.Equals(t, lyr.Theme, StringComparison.OrdinalIgnoreCase) Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then Themes.Add(lyr.Theme)
        Next
    End Sub

End Class
