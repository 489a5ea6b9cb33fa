' Reads a whole text file into one string, returning Nothing when the file is absent or cannot be
' read.
Imports System.IO

Module OE_Fichiers_Textes_F


    Function Oe_Fichier_String(Chemin As String) As String

        If File.Exists(Chemin) = False Then Return Nothing

        Try
            Return File.ReadAllText(Chemin)
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Return Nothing
        End Try
    End Function

End Module
