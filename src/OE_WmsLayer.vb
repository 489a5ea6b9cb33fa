''' <summary>
''' Describes one WMS map layer: its identity, keywords, CRS, geographic and projected bounds,
''' attribution, metadata and style links, and scale limits. Bounds and scales are nullable, so an
''' absent value stays distinct from zero. Theme is taken from Name as the text before the first
''' dot, so "roads.main" gives "roads", a name with no dot gives itself, and a blank name gives an
''' empty string. ToString shows Title and falls back to Name.
''' </summary>
Public Class OE_WmsLayer

    Public Property Name As String
    Public Property Title As String
    Public Property Abstract As String
    Public Property Keywords As New List(Of String)
    Public Property CRS As String

    Public Property GeographicWest As Double?
    Public Property GeographicEast As Double?
    Public Property GeographicSouth As Double?
    Public Property GeographicNorth As Double?

    Public Property BoundingBoxCRS As String
    Public Property BoundingBoxMinX As Double?
    Public Property BoundingBoxMinY As Double?
    Public Property BoundingBoxMaxX As Double?
    Public Property BoundingBoxMaxY As Double?

    Public Property AttributionTitle As String
    Public Property AttributionUrl As String

    Public Property MetadataUrl As String

    Public Property StyleName As String
    Public Property StyleTitle As String
    Public Property StyleAbstract As String
    Public Property LegendUrl As String

    Public Property MinScaleDenominator As Double?
    Public Property MaxScaleDenominator As Double?

    ' Calculated theme from layer name (prefix before first dot)
    Public ReadOnly Property Theme As String
        Get
            If String.IsNullOrWhiteSpace(Name) Then Return ""
            Dim idx = Name.IndexOf("."c)
            If idx = -1 Then Return Name
            Return Name.Substring(0, idx)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrWhiteSpace(Title), Name, Title)
    End Function

End Class
