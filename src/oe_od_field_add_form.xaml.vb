' Dialog for a new field's name and type: when it loads it fills the type combo box with every
' OeFieldType value, and its flag is True only after Add.
Imports System.Windows

Public Class OE_OD_Table_Add_Form
    Public OE_OD_Table_Add_Form_Valid As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OE_OD_Create_Field_Form_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        CmbDataType.Items.Clear()

        For Each oneEnumValue As OeFieldType In [Enum].GetValues(GetType(OeFieldType))
            CmbDataType.Items.Add(oneEnumValue)
        Next

        ' With at least one value, the first is preselected so Add does not return without a type.
        If CmbDataType.Items.Count > 0 Then
            CmbDataType.SelectedIndex = 0
        End If

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        OE_OD_Table_Add_Form_Valid = False
        Me.Close()
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As RoutedEventArgs) Handles BtnAdd.Click
        OE_OD_Table_Add_Form_Valid = True
        Me.Close()
    End Sub

End Class
