' Lets the user pick one object-data table in a dialog and attaches an empty record of that table
' to every object returned by OE_Selection_Filter_Object_Layer("*", "*"). Tables come from
' OE_OD_GetAllTables. The command stops without changes if there are no tables, if the dialog is
' not confirmed, or if no selection set comes back.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput

Imports CallaLix.OE_Object_Data_Manager
Imports CallaLix.OE_Selection_F
Module OE_Object_Data_F

    Public Sub OE_OD_Attach_to_Selection_set()

        Dim doc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Dim list_tables As New List(Of String)
        list_tables = OE_OD_GetAllTables()

        If IsNothing(list_tables) OrElse list_tables.Count = 0 Then Exit Sub

        ' trigger form attach table
        Dim attach_form As New OE_OD_Attach_Table_Form

        attach_form.CmbTable.Items.Clear()
        For Each table As String In list_tables

            attach_form.CmbTable.Items.Add(table)

        Next
        ' Preselecting the first table gives SelectedItem a value when it is read after the dialog
        ' closes.
        If attach_form.CmbTable.Items.Count > 0 Then attach_form.CmbTable.SelectedIndex = 0

        attach_form.ShowDialog()

        ' When this flag is False the command ends before any record is attached.
        If attach_form.OE_OD_Attach_Table_Form_Valid = False Then
            Exit Sub
        End If
        Dim table_selected As String = attach_form.CmbTable.SelectedItem.ToString

        ' select all objects

        Dim selsetA As SelectionSet = OE_Selection_Filter_Object_Layer("*", "*")
        If IsNothing(selsetA) Then Exit Sub

        ' An object that fails is reported on the command line, and the others still get their record.
        For Each selectedObject As SelectedObject In selsetA
            Try

                OE_OD_AttachEmptyRecordToEntity(selectedObject.ObjectId, table_selected)

            Catch ex As Exception
                doc.Editor.WriteMessage(vbLf & "Objet " & selectedObject.ObjectId.Handle.ToString() & " : " & ex.Message)
            End Try
        Next

    End Sub

End Module
