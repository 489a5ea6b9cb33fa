' Extracts a few descriptive fields from a WKT1 CRS string: the root keyword and name, the root
' AUTHORITY and the root UNIT. ReadWkt1 parses the text into OE_Wkt_Node and then reads only
' direct children of the root. An AUTHORITY or UNIT nested deeper, for example inside the GEOGCS
' of a PROJCS, is therefore not seen. Parse errors propagate as exceptions, and absent elements
' leave the matching fields Nothing.
Imports System.Globalization
Public Class OE_Wkt1_Info
    Property WktType As String
    Property Name As String
    Property AuthorityName As String
    Property EpsgCode As String
    Property Unit As String
    Property UnitToSi As System.Nullable(Of Double)
    Property UnitIsLinear As Boolean
End Class

Module OE_Wkt1_reader
    Public Function ReadWkt1(wkt As String) As OE_Wkt1_Info
        Dim parser As New OE_Wkt1_Parser.OeWkt1Parser
        Dim root As OE_Wkt_Node = parser.Parse(wkt)
        Dim result As New OE_Wkt1_Info

        result.WktType = root.Keyword
        result.Name = GetStringValue(root, 0)

        ReadRootAuthority(root, result)
        ReadRootUnit(root, result)

        Return result
    End Function

    Private Sub ReadRootAuthority(root As OE_Wkt_Node, result As OE_Wkt1_Info)
        Dim authority As OE_Wkt_Node = root.GetDirectChild("AUTHORITY")

        If authority Is Nothing Then
            Exit Sub
        End If

        result.AuthorityName = GetStringValue(authority, 0)
        ' The second AUTHORITY value is stored whatever the authority name. An unquoted code
        ' parses as a Double and becomes text through the invariant culture, so 1234 gives "1234".
        result.EpsgCode = GetStringValue(authority, 1)
    End Sub

    Private Sub ReadRootUnit(root As OE_Wkt_Node, result As OE_Wkt1_Info)
        Dim rootUnit As OE_Wkt_Node = root.GetDirectChild("UNIT")

        If rootUnit Is Nothing Then
            Exit Sub
        End If

        result.Unit = GetStringValue(rootUnit, 0)
        ' This is the conversion factor to SI; it is Nothing when the value is missing or not
        ' numeric.
        result.UnitToSi = GetDoubleValue(rootUnit, 1)

        ' These root types have a linear unit; any other root, such as GEOGCS, is treated as
        ' angular and gets False.
        Select Case root.Keyword.ToUpperInvariant()
            Case "PROJCS", "GEOCCS", "VERT_CS", "LOCAL_CS"
                result.UnitIsLinear = True
            Case Else
                result.UnitIsLinear = False
        End Select
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing node, an out-of-range index or a null value.
    ''' </summary>
    Private Function GetStringValue(node As OE_Wkt_Node, index As Integer) As String
        If node Is Nothing OrElse index < 0 OrElse index >= node.Values.Count Then
            Return Nothing
        End If

        If node.Values(index) Is Nothing Then
            Return Nothing
        End If

        Return Convert.ToString(node.Values(index), CultureInfo.InvariantCulture)
    End Function

    Private Function GetDoubleValue(node As OE_Wkt_Node, index As Integer) As Double?
        If node Is Nothing OrElse index < 0 OrElse index >= node.Values.Count Then
            Return Nothing
        End If

        Dim value = node.Values(index)

        If TypeOf value Is Double Then
            Return CDbl(value)
        End If

        Dim result As Double
        Dim text = Convert.ToString(value, CultureInfo.InvariantCulture)

        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            Return result
        End If

        Return Nothing
    End Function

End Module
