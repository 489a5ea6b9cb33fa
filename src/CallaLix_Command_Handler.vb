' Routes ribbon button clicks to the active drawing by queuing the button's CommandParameter text
' to its command line; a parameter that is not a RibbonButton is ignored.
Imports ZwSoft.Windows
Imports ZwSoft.ZwCAD.ApplicationServices
Public Class CallaLix_Command_Handler
    Implements System.Windows.Input.ICommand

    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Dim btn As RibbonButton = TryCast(parameter, RibbonButton)
        If btn IsNot Nothing Then
            ' The text is queued as typed input, so it runs after this click handler returns.
            Application.DocumentManager.MdiActiveDocument.SendStringToExecute(CStr(btn.CommandParameter), True, False, False)
        End If
    End Sub

End Class
