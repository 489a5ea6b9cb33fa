' Groups four diagnostic commands that probe the active drawing for Object Data and write what
' they find to the log through OE_Logger. Two of them query the drawing database directly through
' OE_Map_OD_HexTools. The other two first export the drawing to a temporary DXF with
' ExportCurrentDrawingToTempDxf. The last command then reads that DXF back as text and searches it
' for the IRD dictionary and its records. The two DXF-based commands catch any exception and log
' its full text, so the error never reaches the host.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Runtime

Namespace Global.CallaLix
Public Class OE_Map_OD_Command

    <CommandMethod("OE_MAPOD_TEST_DETECT")>
    Public Sub OE_MAPOD_TEST_DETECT()

        Dim db = Application.DocumentManager.MdiActiveDocument.Database

        ' The result carries three values, Storage, HasIrdDictionary and HasXData, and each is
        ' written to the log as text below.
        Dim res = CallaLix.OE_Map_OD_HexTools.DetectObjectData(db)

        CallaLix.OE_Logger.Logger_ecrire_raw("")
        CallaLix.OE_Logger.Logger_ecrire_raw("===== OBJECT DATA DETECTION =====")
        CallaLix.OE_Logger.Logger_ecrire_raw("Storage           : " & res.Storage.ToString())
        CallaLix.OE_Logger.Logger_ecrire_raw("Has IRD           : " & res.HasIrdDictionary.ToString())
        CallaLix.OE_Logger.Logger_ecrire_raw("Has XDATA         : " & res.HasXData.ToString())
        CallaLix.OE_Logger.Logger_ecrire_raw("===== END =====")

    End Sub

    <CommandMethod("OE_MAPOD_TEST_IRD")>
    Public Sub OE_MAPOD_TEST_IRD()

        Dim db = Application.DocumentManager.MdiActiveDocument.Database

        ' This is only a yes or no check, and the outcome is reported in French.
        Dim ok As Boolean = CallaLix.OE_Map_OD_HexTools.HasIrdObjectData(db)

        If ok Then
            CallaLix.OE_Logger.Logger_ecrire_raw("Object Data IRD détectées.")
        Else
            CallaLix.OE_Logger.Logger_ecrire_raw("Aucune Object Data IRD.")
        End If

    End Sub

    <CommandMethod("OE_MAPOD_TEST_DXFOUT")>
    Public Sub OE_MAPOD_TEST_DXFOUT()
        Try
            Dim dxfPath As String = CallaLix.OE_Map_OD_HexTools.ExportCurrentDrawingToTempDxf()
            CallaLix.OE_Logger.Logger_ecrire_raw("")
            CallaLix.OE_Logger.Logger_ecrire_raw("===== DXFOUT REFLECTION OK =====")
            CallaLix.OE_Logger.Logger_ecrire_raw(dxfPath)
            CallaLix.OE_Logger.Logger_ecrire_raw("===== END =====")
        Catch ex As System.Exception
            CallaLix.OE_Logger.Logger_ecrire_raw("")
            CallaLix.OE_Logger.Logger_ecrire_raw("===== DXFOUT REFLECTION ERREUR =====")
            CallaLix.OE_Logger.Logger_ecrire_raw(ex.ToString())
        End Try
    End Sub

    <CommandMethod("OE_MAPOD_TEST_READ_IRD_DXF")>
    Public Sub OE_MAPOD_TEST_READ_IRD_DXF()
        Try
            Dim dxfPath As String = CallaLix.OE_Map_OD_HexTools.ExportCurrentDrawingToTempDxf()

            CallaLix.OE_Logger.Logger_ecrire_raw("")
            CallaLix.OE_Logger.Logger_ecrire_raw("======================================")
            CallaLix.OE_Logger.Logger_ecrire_raw(" DXF TEMPORAIRE")
            CallaLix.OE_Logger.Logger_ecrire_raw("======================================")
            CallaLix.OE_Logger.Logger_ecrire_raw(dxfPath)

            ' Checks that the path returned by the export points to an existing file before the
            ' read below, and logs an error instead of reading a missing file.
            If Not IO.File.Exists(dxfPath) Then
                CallaLix.OE_Logger.Logger_ecrire_raw("ERREUR : le fichier DXF n'existe pas.")
                Exit Sub
            End If

            ' Decodes the file with Encoding.Default rather than UTF-8. Each element of the array
            ' is one DXF line, either a group code or a value, and the array feeds every lookup
            ' below.
            Dim dxfLines() As String = IO.File.ReadAllLines(dxfPath, System.Text.Encoding.Default)

            ' The handle found here is the key for the block dump that follows. It is logged
            ' before use, so an empty or unexpected result shows up in the log.
            Dim hIrdDict As String = CallaLix.OE_Map_OD_HexTools.FindIrdDscDictionaryHandle(dxfLines)

            CallaLix.OE_Logger.Logger_ecrire_raw("")
            CallaLix.OE_Logger.Logger_ecrire_raw("======================================")
            CallaLix.OE_Logger.Logger_ecrire_raw("HANDLE IRD_DSC_DICT = " & hIrdDict)
            CallaLix.OE_Logger.Logger_ecrire_raw("======================================")

            CallaLix.OE_Map_OD_HexTools.LogDxfBlockByHandle(dxfLines, hIrdDict, 300)

            CallaLix.OE_Logger.Logger_ecrire_raw("")
            CallaLix.OE_Logger.Logger_ecrire_raw("Nombre de lignes DXF : " & dxfLines.Length.ToString())

            ' Looks up the dictionary and record objects by type name, independently of the handle
            ' above. The last call then lists the lines that contain the text IRD.
            CallaLix.OE_Map_OD_HexTools.LogDxfObjectsByName2(dxfLines, "IRD_DSC_DICT", 80)
            CallaLix.OE_Map_OD_HexTools.LogDxfObjectsByName2(dxfLines, "IRD_OBJ_RECORD", 80)
            CallaLix.OE_Map_OD_HexTools.LogDxfLinesContaining(dxfLines, "IRD", 20)

            CallaLix.OE_Logger.Logger_ecrire_raw("")
            CallaLix.OE_Logger.Logger_ecrire_raw("===== FIN LECTURE IRD DXF =====")

        Catch ex As System.Exception
            CallaLix.OE_Logger.Logger_ecrire_raw("")
            CallaLix.OE_Logger.Logger_ecrire_raw("===== ERREUR OE_MAPOD_TEST_READ_IRD_DXF =====")
            CallaLix.OE_Logger.Logger_ecrire_raw(ex.ToString())
        End Try
    End Sub

End Class
End Namespace
