' Lets the user pick a DXF file and logs a scan of its objects between a start marker and an end
' marker, with the file name. The whole file is read into memory as an array of lines, and
' OE_OD_Debug.ScanDxfObjects walks that array. Cancelling the dialog ends the command before
' anything is logged.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Runtime

Namespace Global.CallaLix
Public Class OE_DXF_IRD_Reader

    <CommandMethod("OE_DXF_IRD_SCAN")>
    Public Sub OE_DXF_IRD_SCAN()
        Dim dlg As New System.Windows.Forms.OpenFileDialog()
        dlg.Filter = "DXF ASCII (*.dxf)|*.dxf|Tous les fichiers (*.*)|*.*"

        If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        Dim lines() As String =
            System.IO.File.ReadAllLines(dlg.FileName)

        CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "===== SCAN DXF IRD / PROXY =====")
        CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "Fichier : " & dlg.FileName)

        CallaLix.OE_OD_Debug.ScanDxfObjects(lines)

        CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "===== FIN SCAN DXF =====")
    End Sub
End Class
End Namespace
