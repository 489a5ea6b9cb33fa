' Turns WKT1 text into a tree of OE_Wkt_Node by recursive descent over one string, with a cursor
' held in two fields. Parse resets the cursor and requires exactly one root node. ParseNode and
' ParseValue call each other for nested brackets, while ParseIdentifier, ParseQuotedString and
' ParseNumber each consume one token and leave the cursor just after it. Malformed input ends in a
' FormatException carrying the position or the offending text.
Imports System.Globalization
Imports System.Text

''' <summary>
''' Parser simple de WKT1 vers un arbre de nœuds.
''' Ne fait volontairement pas de validation métier.
''' </summary>
Public Class OE_Wkt1_Parser

    Public Class OeWkt1Parser

        ''' <summary>
        ''' These hold the text being parsed and the index of the next unread character; every parse
        ''' method shares them, and each Parse call resets them.
        ''' </summary>
        Private _text As String
        Private _position As Integer

        Public Function Parse(wkt As String) As OE_Wkt_Node
            If String.IsNullOrWhiteSpace(wkt) Then
                Throw New ArgumentException("Le WKT est vide.", NameOf(wkt))
            End If

            _text = wkt.Trim()
            _position = 0

            SkipWhiteSpaces()

            Dim root = ParseNode()

            SkipWhiteSpaces()

            ' Rejects trailing content, such as two root nodes one after the other, instead of
            ' ignoring it.
            If _position <> _text.Length Then
                Throw New FormatException("Des caractères inattendus sont présents après la fin du WKT.")
            End If

            Return root
        End Function

        ''' <summary>
        ''' Parses KEYWORD[values] or KEYWORD(values). The closing character must match the opening
        ''' one, so UNIT["m",1) fails at the ')'. Values are appended in source order as String,
        ''' Double or nested OE_Wkt_Node.
        ''' </summary>
        Private Function ParseNode() As OE_Wkt_Node
            Dim keyword = ParseIdentifier()

            SkipWhiteSpaces()

            If IsEnd() OrElse (_text(_position) <> "["c AndAlso _text(_position) <> "("c) Then
                Throw New FormatException("Crochet ouvrant attendu après " & keyword & ".")
            End If

            Dim openChar = _text(_position)
            Dim closeChar As Char = If(openChar = "["c, "]"c, ")"c)

            _position += 1

            Dim node As New OE_Wkt_Node() With {.Keyword = keyword}

            SkipWhiteSpaces()

            ' Empty brackets such as NODE[] give a node with no values.
            If Not IsEnd() AndAlso _text(_position) = closeChar Then
                _position += 1
                Return node
            End If

            Do
                SkipWhiteSpaces()
                node.Values.Add(ParseValue())
                SkipWhiteSpaces()

                If IsEnd() Then
                    Throw New FormatException("Fin prématurée du WKT dans " & keyword & ".")
                End If

                ' After each value, only a comma or the matching closing character may follow.
                Select Case _text(_position)
                    Case ","c
                        _position += 1

                    Case closeChar
                        _position += 1
                        Exit Do

                    Case Else
                        Throw New FormatException("Caractère inattendu """ & _text(_position) & """ à la position " &
                                                  _position.ToString() & ".")
                End Select
            Loop

            Return node
        End Function

        ''' <summary>
        ''' Chooses the value type from its first character: a quote gives a string, a sign, dot or
        ''' digit gives a Double, and anything else is an identifier.
        ''' </summary>
        Private Function ParseValue() As Object
            SkipWhiteSpaces()

            If IsEnd() Then
                Throw New FormatException("Valeur WKT attendue.")
            End If

            Select Case _text(_position)
                Case """"c
                    Return ParseQuotedString()

                Case "-"c, "+"c, "."c
                    Return ParseNumber()

                Case Else
                    If Char.IsDigit(_text(_position)) Then
                        Return ParseNumber()
                    End If

                    Dim start = _position
                    Dim identifier = ParseIdentifier()

                    SkipWhiteSpaces()

                    ' An identifier followed by a bracket is a nested node, so the cursor is
                    ' rewound and ParseNode reads the keyword again. Otherwise it is a bare word
                    ' such as EAST in AXIS["X",EAST], kept as a String.
                    If Not IsEnd() AndAlso (_text(_position) = "["c OrElse _text(_position) = "("c) Then
                        _position = start
                        Return ParseNode()
                    End If

                    Return identifier
            End Select
        End Function

        ''' <summary>
        ''' Accepts letters, digits, '_', '.' and '-'. An empty run throws, which is how a missing
        ''' keyword or an unexpected character gets reported.
        ''' </summary>
        Private Function ParseIdentifier() As String
            SkipWhiteSpaces()

            Dim start = _position

            While Not IsEnd()
                Dim c = _text(_position)

                If Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c OrElse c = "-"c Then
                    _position += 1
                Else
                    Exit While
                End If
            End While

            If start = _position Then
                Throw New FormatException("Identifiant WKT attendu à la position " & _position.ToString() & ".")
            End If

            Return _text.Substring(start, _position - start)
        End Function

        ''' <summary>
        ''' Precondition: the cursor is on the opening quote. A doubled quote inside stands for one
        ''' literal quote, so "a""b" yields a"b.
        ''' </summary>
        Private Function ParseQuotedString() As String
            If _text(_position) <> """"c Then
                Throw New FormatException("Guillemet attendu.")
            End If

            _position += 1

            Dim sb As New StringBuilder()

            While Not IsEnd()
                Dim ch = _text(_position)
                _position += 1

                If ch = """"c Then
                    If Not IsEnd() AndAlso _text(_position) = """"c Then
                        sb.Append(""""c)
                        _position += 1
                    Else
                        Return sb.ToString()
                    End If
                Else
                    sb.Append(ch)
                End If
            End While

            Throw New FormatException("Chaîne WKT non terminée.")
        End Function

        ''' <summary>
        ''' Greedily collects digits, signs, '.', 'e' and 'E', then parses with the invariant
        ''' culture, so "1e-3" gives 0.001 and the decimal separator is always a dot. A run like
        ''' "1-2" is consumed whole and then rejected.
        ''' </summary>
        Private Function ParseNumber() As Double
            Dim start = _position

            While Not IsEnd()
                Dim c = _text(_position)

                If Char.IsDigit(c) OrElse c = "-"c OrElse c = "+"c OrElse c = "."c OrElse c = "e"c OrElse c = "E"c Then
                    _position += 1
                Else
                    Exit While
                End If
            End While

            Dim text = _text.Substring(start, _position - start)
            Dim result As Double

            If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
                Throw New FormatException("Nombre WKT invalide : " & text)
            End If

            Return result
        End Function

        Private Sub SkipWhiteSpaces()
            While Not IsEnd() AndAlso Char.IsWhiteSpace(_text(_position))
                _position += 1
            End While
        End Sub

        Private Function IsEnd() As Boolean
            Return _position >= _text.Length
        End Function

    End Class
End Class
