Imports System.IO
Imports ICSharpCode.SharpZipLib.BZip2
Imports ICSharpCode.SharpZipLib.Tar
Module OE_Compress


    ''' <summary>
    ''' Returns True only if the whole archive extracted; any exception gives False with no detail
    ''' kept.
    ''' </summary>
    Public Function Bz2_Extract(ByVal CheminArchive As String, ByVal chemindecomp As String) As Boolean

        Try
            ' Closed innermost first, on failure too: tar, then bzip2, then file stream.
            Using inStream As Stream = File.OpenRead(CheminArchive)
                Using bZinStream As Stream = New BZip2InputStream(inStream)
                    Using tarArchive As TarArchive = TarArchive.CreateInputTarArchive(bZinStream)
                        tarArchive.ExtractContents(chemindecomp)
                    End Using
                End Using
            End Using

            Return True
        Catch ex As Exception
            Return False

        End Try

    End Function


    ''' <summary>
    ''' True means at least one .dxf exists below CheminDecomp after extraction.
    ''' </summary>
    Public Function TarBz2_Extract_Dxf(CheminArchive As String, CheminDecomp As String) As Boolean
        Try
            ' Crée le dossier de destination s'il n'existe pas
            If Not Directory.Exists(CheminDecomp) Then
                Directory.CreateDirectory(CheminDecomp)
            End If

            ' Ouvre le fichier .bz2
            Using fs As Stream = File.OpenRead(CheminArchive)
                ' Décompression Bzip2
                Using bzis As New BZip2InputStream(fs)
                    ' Ouvre l'archive TAR
                    Using tarArchive As TarArchive = TarArchive.CreateInputTarArchive(bzis)
                        ' Extrait les fichiers dans le dossier cible
                        tarArchive.ExtractContents(CheminDecomp)
                    End Using
                End Using
            End Using

            ' Vérifie que le dossier contient bien un fichier .dxf
            Dim dxfCount = Directory.GetFiles(CheminDecomp, "*.dxf", SearchOption.AllDirectories).Length
            ' Counts subfolders too, and .dxf files already there before extraction.
            Return dxfCount > 0
        Catch ex As Exception
            ' Error text only reaches debug output.
            Debug.Print("Erreur extraction TAR.BZ2 : " & ex.Message)
            Return False
        End Try
    End Function

End Module
