Imports ZwSoft.ZwCAD.Runtime
Imports System.IO

Module OE_Fichiers_Repertoires_F

    ''' <summary>
    ''' Returns True only when it created the folder. An existing folder or an error both give
    ''' False.
    ''' </summary>
    Public Function Test_et_creer_repertoire(Chemin) As Boolean
        Try
            If IO.Directory.Exists(Chemin) = False Then
                IO.Directory.CreateDirectory(Chemin)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' trouver le répertoire du dessin actuel
    ' renvoie un chemin vide si la fonction n'aboutit pas ou si le dessin n'est pas encore sauvegardé
    Public Function GetCurrentDrawingFolder() As String
        Dim doc = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        If doc Is Nothing Then Return ""
        If String.IsNullOrWhiteSpace(doc.Name) Then Return ""
        Return Path.GetDirectoryName(doc.Name)
    End Function


''' <summary>
''' Retourne le chemin d’un sous-répertoire à partir du répertoire du dessin courant.
''' Si le dessin n’est pas sauvegardé ou en cas d’erreur, retourne la valeur par défaut.
''' </summary>
    Public Function Creer_Repertoire_Racine_Dessin(NomRep As String, defaut As String) As String

        Try
            Dim RepDessin As String = GetCurrentDrawingFolder()

            If RepDessin <> "" Then
                ' NomRep is joined with a backslash, so it must be a relative name. The path is
                ' returned even if creation failed.
                Dim RepCible As String = RepDessin + "\" + NomRep
                Test_et_creer_repertoire(RepCible)
                Return RepCible
            Else
                ' An unsaved drawing, or any exception, gives defaut unchanged.
                Return defaut
            End If
        Catch ex As Exception
            Return defaut
        End Try

    End Function

End Module
