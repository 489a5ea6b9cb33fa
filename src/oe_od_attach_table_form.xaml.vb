' Modal dialog reporting through its public flag whether Add (True) or Cancel closed it; closing
' the window otherwise leaves the flag False.
Imports System.Windows

Public Class OE_OD_Attach_Table_Form
    Public OE_OD_Attach_Table_Form_Valid As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        OE_OD_Attach_Table_Form_Valid = False
        Me.Close()
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As RoutedEventArgs) Handles BtnAdd.Click
        OE_OD_Attach_Table_Form_Valid = True
        Me.Close()
    End Sub

End Class
