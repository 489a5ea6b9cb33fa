' Window for managing object data table definitions: it lists the tables the data manager reports,
' shows the fields of the selected table in a grid, and creates or deletes tables and adds or
' deletes fields. Each edit first collects input through a small modal dialog or a Yes/No
' confirmation, then calls the data manager. Afterwards it re-reads tables or fields from the
' manager instead of editing the bound collections. Deleting a table, deleting a field and adding
' a field also call matching sync methods that update entities, and both delete handlers report
' how many entities were updated.
Imports System.Windows

Partial Public Class OE_Object_Data_Table_Manager
    Inherits Window

    Public Sub New()
        InitializeComponent()

        ' Fills the table list once, after InitializeComponent has created the named controls.
        LoadTables()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the manager each time; the grid is emptied because the reload drops
    ''' the selection, and otherwise it would keep showing the fields of a table that is no longer
    ''' selected.
    ''' </summary>
    Private Sub LoadTables()
        LstTables.Items.Clear()

        Dim tables As List(Of String) = OE_Object_Data_Manager.OE_OD_GetAllTables()

        For Each t In tables
            LstTables.Items.Add(t)
        Next

        GridFields.ItemsSource = Nothing
    End Sub

    ''' <summary>
    ''' The list holds plain strings, so the table name is the item's text; a null selection, as
    ''' after LoadTables clears the items, empties the grid.
    ''' </summary>
    Private Sub LstTables_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If LstTables.SelectedItem Is Nothing Then
            GridFields.ItemsSource = Nothing
            Exit Sub
        End If

        Dim tableName As String = LstTables.SelectedItem.ToString()

        Dim fields As List(Of OeFieldDef) = OE_Object_Data_Manager.OE_OD_GetFieldsFromTable(tableName)

        GridFields.ItemsSource = fields
    End Sub

    Private Sub BtnAddTable_Click(sender As Object, e As RoutedEventArgs) Handles BtnAddTable.Click
        Dim form As New OE_OD_Create_Table_Form()
        form.ShowDialog()

        ' The dialog's flag becomes True only through its Add button, so cancelling or closing the
        ' window returns here silently.
        If form.OE_OD_Create_Table_Form_Valid = False Then Exit Sub

        ' The name is used as typed; the existence check below is the only test before creation.
        Dim tableName As String = form.TxtTableName.Text

        If OE_Object_Data_Manager.OE_OD_TableExists(tableName) Then
            MessageBox.Show("Cette table existe déjà.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim fields As New List(Of OeFieldDef)

        ' On crée la table sans champ.
        OE_Object_Data_Manager.OE_OD_CreateTable(tableName, fields)

        LoadTables()
        ' Selecting by string matches because the list holds the plain names added in LoadTables.
        LstTables.SelectedItem = tableName
    End Sub

    Private Sub BtnDeleteTable_Click(sender As Object, e As RoutedEventArgs) Handles BtnDeleteTable.Click

        If LstTables.SelectedItem Is Nothing Then
            MessageBox.Show("Veuillez sélectionner une table à supprimer.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim tableName As String = LstTables.SelectedItem.ToString()

        Dim res As MessageBoxResult = MessageBox.Show(
            "Supprimer la table '" & tableName & "' ?" & vbCrLf & vbCrLf &
            "Attention : cela supprime uniquement la définition de table." & vbCrLf &
            "Les données déjà attachées aux entités ne sont pas nettoyées pour le moment.",
            "Supprimer table",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning)

        ' Anything but Yes, including closing the box, leaves tables and entities unchanged.
        If res <> MessageBoxResult.Yes Then Exit Sub

        ' The entity sync runs first, while the table definition still exists; the field handler
        ' below does the reverse, deleting the definition before syncing.
        Dim nbEntitiesUpdated As Integer = OE_Object_Data_Manager.OE_OD_SyncDeleteTableOnEntities(tableName)

        Dim ok As Boolean = OE_Object_Data_Manager.OE_OD_DeleteTable(tableName)

        If ok = False Then
            MessageBox.Show("La table n'a pas pu être supprimée.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Reloading also clears the grid, since the deleted table can no longer be selected.
        LoadTables()

        MessageBox.Show("Table supprimée." & vbCrLf &
                        "Entités mises à jour : " & nbEntitiesUpdated.ToString(),
                         "Object Data",
                         MessageBoxButton.OK,
                         MessageBoxImage.Information)

    End Sub

    Private Sub BtnDeleteField_Click(sender As Object, e As RoutedEventArgs) Handles BtnDeleteField.Click
        If LstTables.SelectedItem Is Nothing Then
            MessageBox.Show("Veuillez sélectionner une table.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If GridFields.SelectedItem Is Nothing Then
            MessageBox.Show("Veuillez sélectionner un champ à supprimer.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim tableName As String = LstTables.SelectedItem.ToString()
        ' Grid rows are the OeFieldDef objects read from the manager, so the cast recovers the
        ' definition, whose Name drives the confirmation, the delete and the sync.
        Dim fieldDef As OeFieldDef = CType(GridFields.SelectedItem, OeFieldDef)

        Dim res As MessageBoxResult = MessageBox.Show(
            "Supprimer le champ '" & fieldDef.Name & "' de la table '" & tableName & "' ?" & vbCrLf & vbCrLf &
            "Attention : cela supprime uniquement le champ dans la définition de table." & vbCrLf &
            "Les enregistrements déjà attachés aux entités ne sont pas nettoyés pour le moment.",
            "Supprimer champ",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning)

        If res <> MessageBoxResult.Yes Then Exit Sub

        Dim okField As Boolean = OE_Object_Data_Manager.OE_OD_DeleteFieldFromTable(tableName, fieldDef.Name)
        If okField = False Then
            MessageBox.Show("Le champ n'a pas pu être supprimé.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Entities are synced only after the definition change succeeded.
        Dim nbUpdated As Integer = OE_Object_Data_Manager.OE_OD_SyncDeleteFieldOnEntities(tableName, fieldDef.Name)

        Dim fields As List(Of OeFieldDef) = OE_Object_Data_Manager.OE_OD_GetFieldsFromTable(tableName)
        ' A freshly read list is bound; a plain List raises no change notifications, so removing
        ' the row from the old list would not update the grid.
        GridFields.ItemsSource = fields

        MessageBox.Show("Champ supprimé." & vbCrLf &
                "Entités mises à jour : " & nbUpdated.ToString(),
                 "Object Data",
                 MessageBoxButton.OK,
                 MessageBoxImage.Information)
    End Sub

    Private Sub BtnAddField_Click(sender As Object, e As RoutedEventArgs) Handles BtnAddField.Click
        If LstTables.SelectedItem Is Nothing Then
            MessageBox.Show("Veuillez sélectionner une table.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim tableName As String = LstTables.SelectedItem.ToString()

        Dim form As New OE_OD_Table_Add_Form()
        form.ShowDialog()

        If form.OE_OD_Table_Add_Form_Valid = False Then Exit Sub

        ' The trimmed name is both validated and stored, so " Id " is saved as "Id" and a blank
        ' entry is rejected here rather than by the manager.
        Dim fieldName As String = form.TxtFieldName.Text.Trim()

        If String.IsNullOrWhiteSpace(fieldName) Then
            MessageBox.Show("Veuillez saisir un nom de champ.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        ' The dialog fills its combo box with OeFieldType values and preselects the first, so the
        ' selected item is an enum value.
        Dim fieldType As OeFieldType = CType(form.CmbDataType.SelectedItem, OeFieldType)

        ' False covers both a duplicate name and any other refusal, hence the combined message;
        ' nothing is synced then.
        Dim ok As Boolean = OE_Object_Data_Manager.OE_OD_AddFieldToTable(tableName, fieldName, fieldType)


        If ok = False Then
            MessageBox.Show("Le champ existe déjà ou n'a pas pu être ajouté.", "Object Data",
                MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim nbUpdated As Integer = OE_Object_Data_Manager.OE_OD_SyncAddFieldOnEntities(tableName, fieldName, fieldType)

        ' The grid is rebound to a re-read list so the new field appears.
        Dim fields As List(Of OeFieldDef) = OE_Object_Data_Manager.OE_OD_GetFieldsFromTable(tableName)
        GridFields.ItemsSource = fields
    End Sub
End Class
