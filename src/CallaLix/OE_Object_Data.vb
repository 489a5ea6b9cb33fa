' Registers the Object Data commands: show a palette, open the table manager as a modal dialog,
' attach data to a selection, and read one entity's record into the palette. Only the last command
' does work of its own. It picks an entity, reads that entity's record from the CADASTRE table
' through OE_Object_Data_Manager, and passes the values to the palette manager.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Namespace Global.CallaLix
Public Class OE_Object_Data
    <CommandMethod("OE_OD_PALETTE", CommandFlags.Modal)>
    Public Sub OE_OD_Palette()
        CallaLix.OE_Object_Data_Palette_Manager.OE_OD_ShowPalette()
    End Sub

    <CommandMethod("OE_OD_TABLEMANAGER")>
    Public Sub OE_OD_TABLEMANAGER()
        Dim form As New CallaLix.OE_Object_Data_Table_Manager
        ' ShowDialog blocks the command until the form is closed.
        form.ShowDialog()
    End Sub

    <CommandMethod("OE_OD_ATTACH")>
    Public Sub OE_OD_ATTACH()
        CallaLix.OE_Object_Data_F.OE_OD_Attach_to_Selection_set()
    End Sub

    <CommandMethod("OE_OD_READ_PALETTE")>
    Public Sub Cmd_OE_OD_Read_Palette()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor

        ' Sélection d'une entité
        Dim peo As New PromptEntityOptions(
        vbLf & "Sélectionner une entité avec OD : ")

        Dim per As PromptEntityResult = ed.GetEntity(peo)
        If per.Status <> PromptStatus.OK Then Exit Sub

        ' The same table name, CADASTRE, is used both for reading the record and for loading the
        ' palette, so the values are shown under the table they came from.
        Dim objectId As ObjectId = per.ObjectId

        ' Lecture OD
        Dim dicoValeurs As Dictionary(Of String, Object) = OE_Object_Data_Manager.OE_OD_ReadRecordFromEntity(objectId, "CADASTRE")

        ' Affichage InfoPalette
        CallaLix.OE_Object_Data_Palette_Manager.OE_OD_LoadObjectDataInPalette("CADASTRE", dicoValeurs)
    End Sub
End Class
End Namespace
