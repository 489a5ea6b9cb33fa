' Fetches web content over HTTP in three ways: it collects anchor links from a page as absolute
' URLs on the cadastre site, downloads a file as-is, or downloads text and rewrites it as UTF-8
' without BOM. Each function reports failure by returning Nothing or False instead of throwing.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Module OE_Http

    Function Http_Lister_Ahref(Url As String) As List(Of String)
        Dim Liste As New List(Of String)
        ' SecurityProtocol is a process-wide ServicePointManager setting, so this forces TLS 1.2
        ' for every later request as well.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim req As HttpWebRequest = WebRequest.Create(Url)

        Try
            Using response As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    Dim html As String = reader.ReadToEnd()
                    Dim r As New Regex("<a href="".*"">(?<name>.*)</a>")
                    Dim mtches As MatchCollection = r.Matches(html)
                    If mtches.Count > 0 Then
                        For Each m As Match In mtches
                            If m.Success Then
                                ' For example, <a href="/x/">x</a> splits on double quotes into
                                ' {"<a href=", "/x/", ">x</a>"}, so nm(1) is the relative path
                                ' /x/, which is appended to the site root.
                                Dim nm() = m.Groups(0).ToString.Split(Chr(34))
                                Liste.Add("https://cadastre.data.gouv.fr" & nm(1))
                            End If
                        Next
                    End If
                End Using
            End Using

        Catch ex As Exception
            Return Nothing
        End Try
        Return Liste
    End Function

    Function Http_Telecharger_Fichier(FIhcierDIstant As String, FichierLocal As String) As Boolean
        Try
            Using webClient As New System.Net.WebClient
                webClient.DownloadFile(FIhcierDIstant, FichierLocal)
            End Using
            Return True
        Catch ex As System.Net.WebException
            ' Only WebException is caught here, so other errors, such as an invalid local path,
            ' reach the caller.
            Return False
        End Try
    End Function

    Public Function Http_TelechargerTexteVersFichier(URL As String, CheminFichier As String) As Boolean
        Try
            ' Téléchargement du texte avec gestion correcte de l’encodage
            Using w As New WebClient()
                w.Encoding = System.Text.Encoding.UTF8

                Dim texte As String = w.DownloadString(URL)

                ' Empty or whitespace-only content counts as failure, and no file is written.
                If String.IsNullOrWhiteSpace(texte) Then
                    Return False
                End If

                ' Écriture du texte en UTF-8 sans BOM
                File.WriteAllText(CheminFichier,
                                 texte,
                                 New System.Text.UTF8Encoding(False))
            End Using

            ' Validation post-écriture
            If Not File.Exists(CheminFichier) Then Return False
            ' A file that is still zero length after writing is also treated as failure.
            If New FileInfo(CheminFichier).Length = 0 Then Return False

            Return True

        Catch ex As Exception
            System.Diagnostics.Debug.Print(ex.ToString())
            Return False
        End Try
    End Function


End Module
