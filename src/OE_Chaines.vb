''' <summary>
''' Left-pads Chaine by prepending Ajout once for each missing character, so ("7", 3, "0") gives
''' "007". A string already Taille long or longer comes back unchanged, and Nothing gives Nothing.
''' </summary>
Module OE_Chaines
    Public Function Chaine_Format_Taille(Chaine As String, Taille As Integer, Ajout As String)
        If Not IsNothing(Chaine) Then
            Dim Manque = Taille - Chaine.Length
            If Manque > 0 Then
                Dim Chain = Chaine
                For i = 1 To Manque
                    Chain = Ajout & Chain
                Next
                Return Chain
            Else
                Return Chaine
            End If
        Else
        End If
    End Function
End Module
