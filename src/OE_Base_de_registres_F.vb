' Reads and writes string values in the Windows registry. Readers take a full key path that starts
' with the hive name. The writer always works under HKEY_CURRENT_USER with a relative path. The
' option pair wraps both around one fixed options subkey, so an option written by Bdr_EcrireOption
' reads back through Bdr_LireOption as a string. LaClef is shared module state that each write
' reopens and closes.
Imports Microsoft.Win32

Module OE_Base_de_registres_F

    Private LaClef As Microsoft.Win32.RegistryKey
    Private LaValeur As String

    Public Function Bdr_LireClef(Chemin As String, Valeur As String)


        ' GetValue gives Nothing both for a missing key and for a missing value name, so both
        ' cases return Nothing; a present value is then fetched a second time.
        If My.Computer.Registry.GetValue(Chemin, Valeur, Nothing) Is Nothing Then
            Return Nothing
        Else
            Return My.Computer.Registry.GetValue(Chemin, Valeur, Nothing)
        End If

    End Function

    Public Function Bdr_LireClefVide(Chemin As String, Valeur As String)


        If My.Computer.Registry.GetValue(Chemin, Valeur, Nothing) Is Nothing Then
            Return ""
        Else
            Return My.Computer.Registry.GetValue(Chemin, Valeur, Nothing)
        End If

    End Function


    Public Sub Bdr_EcrireClefChaine(Chemin As String, Valeur As String, Contenu As String)
        ' The key is opened writable; when it is absent, CreateSubKey builds the whole path, so a
        ' first write also works on a fresh profile.
        LaClef = Registry.CurrentUser.OpenSubKey(Chemin, True)
        If LaClef Is Nothing Then
            LaClef = Registry.CurrentUser.CreateSubKey(Chemin)
            LaClef.SetValue(Valeur, Contenu)
        Else
            LaClef.SetValue(Valeur, Contenu)
        End If
        LaClef.Close()
    End Sub

    Public Function Bdr_LireOption(Clef As String) As String
        Try
            ' Same subkey that Bdr_EcrireOption writes, prefixed with the hive name because the
            ' reader needs a full path.
            Dim res = Bdr_LireClef("HKEY_CURRENT_USER\" & "Software\Elisa_zw\Options", Clef)

            If Not IsNothing(res) Then
                Return res.ToString
            Else
                Return ""
            End If

        Catch ex As Exception
            Debug.Print("")
        End Try

    End Function

    Public Function Bdr_EcrireOption(Clef As String, Valeur As String)
        Bdr_EcrireClefChaine("Software\Elisa_zw\Options", Clef, Valeur)

    End Function

End Module
