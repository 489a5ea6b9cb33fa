''' <summary>
''' A WKT element: a keyword plus its ordered values, which mix strings, doubles and child nodes.
''' Lookups scan direct values only and match keywords case-insensitively. GetDirectChild returns
''' the first match or Nothing, and GetDirectChildren returns all matches in order, possibly as an
''' empty list.
''' </summary>
Public Class OE_Wkt_Node
    Public Property Keyword As String
    Public Property Values As New List(Of Object)

    Public Function GetDirectChild(keyword As String) As OE_Wkt_Node
        For Each valueObject In Values
            Dim child = TryCast(valueObject, OE_Wkt_Node)

            If child IsNot Nothing AndAlso
               String.Equals(child.Keyword, keyword, StringComparison.OrdinalIgnoreCase) Then
                Return child
            End If
        Next

        Return Nothing
    End Function

    Public Function GetDirectChildren(keyword As String) As List(Of OE_Wkt_Node)
        Dim result As New List(Of OE_Wkt_Node)

        For Each valueObject In Values
            Dim child = TryCast(valueObject, OE_Wkt_Node)

            If child IsNot Nothing AndAlso
               String.Equals(child.Keyword, keyword, StringComparison.OrdinalIgnoreCase) Then
                result.Add(child)
            End If
        Next

        Return result
    End Function

End Class
