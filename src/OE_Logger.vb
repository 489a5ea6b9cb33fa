' Appends log lines to a text file named from the machine's network address, the computer name and
' the current hour, so a new file starts each hour. Logger_ecrire and Logger_ecrire_raw build the
' same path from Logger_getMacAddress, NomDuPC and the clock, and differ only in what they write.
' CheminDessin supplies the active drawing's folder for the full form. Each call opens the file,
' appends one line and closes it, keeping no state between calls.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput

Module OE_Logger
    Public Sub Logger_ecrire(ByVal Valeur As String)
        Dim mac_address As String = Logger_getMacAddress()
        Dim dessin_path As String = CheminDessin.ToString

        Dim PCname As String = NomDuPC()
        ' Month, day and hour each go through Chaine_Format_Taille with width 2 and fill "0"
        ' before being joined after the year.
        Dim suffixe_heure As String = Now.Year.ToString & Chaine_Format_Taille(Now.Month.ToString, 2, "0") & Chaine_Format_Taille(Now.Day.ToString, 2, "0") & Chaine_Format_Taille(Now.Hour.ToString, 2, "0")
        Dim sw As System.IO.StreamWriter
        Dim fs As System.IO.FileStream = Nothing
        Dim Heure As DateTime = Now()
        Dim filePath As String = "C:\Wellevio_zw\_tmp\_log\" & mac_address & "_" & PCname & "_" & suffixe_heure & ".txt"

        If System.IO.File.Exists(filePath) = False Then
            Try
                ' File.Create returns an open stream, which is disposed at once so AppendText can
                ' open the same file on the next line.
                fs = System.IO.File.Create(filePath)
                fs.Dispose()
                sw = System.IO.File.AppendText(filePath)
                ' Tab-separated columns: local time, address, computer name, message, drawing
                ' folder.
                sw.WriteLine(Heure.ToString & vbTab & mac_address & vbTab & PCname & vbTab & Valeur & vbTab & dessin_path)
            Catch ex As Exception
                ' A failure to create or write a new file is swallowed here, so the calling
                ' command carries on.
                Debug.Print("")
            End Try
        Else
            sw = System.IO.File.AppendText(filePath)
            sw.WriteLine(Heure.ToString & vbTab & mac_address & vbTab & PCname & vbTab & Valeur & vbTab & dessin_path)
        End If
        ' Closing flushes the buffered line to disk and releases the file for the next call.
        If sw IsNot Nothing Then sw.Close()

    End Sub

    Public Sub Logger_ecrire_raw(ByVal Valeur As String)
        Dim mac_address As String = Logger_getMacAddress()
        Dim dessin_path As String = CheminDessin.ToString

        Dim PCname As String = NomDuPC()
        Dim suffixe_heure As String = Now.Year.ToString & Chaine_Format_Taille(Now.Month.ToString, 2, "0") & Chaine_Format_Taille(Now.Day.ToString, 2, "0") & Chaine_Format_Taille(Now.Hour.ToString, 2, "0")
        Dim sw As System.IO.StreamWriter
        Dim fs As System.IO.FileStream = Nothing
        Dim Heure As DateTime = Now()
        Dim filePath As String = "C:\Wellevio_zw\_tmp\_log\" & mac_address & "_" & PCname & "_" & suffixe_heure & ".txt"

        If System.IO.File.Exists(filePath) = False Then
            Try
                fs = System.IO.File.Create(filePath)
                fs.Dispose()
                sw = System.IO.File.AppendText(filePath)
                ' Only the message is written, with no time, address or folder columns.
                sw.WriteLine(Valeur)
            Catch ex As Exception
                Debug.Print("")
            End Try
        Else
            sw = System.IO.File.AppendText(filePath)
            sw.WriteLine(Valeur & vbTab)
        End If
        If sw IsNot Nothing Then sw.Close()

    End Sub

    Public Function Logger_getMacAddress() As Object

        Dim output As Object

        ' recherche numero serie
        For Each intface As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            ' Only Ethernet adapters whose description does not match *VPN* count, and the first
            ' one found is used.
            If intface.NetworkInterfaceType.ToString = "Ethernet" Then
                If Not intface.Description.ToString Like "*VPN*" Then
                    ' PhysicalAddress.ToString gives the hex digits with no separators, such as
                    ' 001A2B3C4D5E.
                    output = intface.GetPhysicalAddress.ToString()
                    Exit For
                End If
            End If
        Next

        Return output

    End Function
    Public Function CheminDessin()

        Dim doc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' Without an open drawing there is no folder to log.
        If doc Is Nothing Then Return ""
        Dim db As Database = doc.Database
        Dim Ed As Editor = doc.Editor

        ' Only the folder part of the drawing's full name is returned, not the file name.
        Return System.IO.Path.GetDirectoryName(doc.Name)
    End Function
    Public Function NomDuPC()

        Return Environment.MachineName
    End Function

End Module
