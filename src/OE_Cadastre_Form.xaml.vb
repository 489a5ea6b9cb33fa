' Dialog that collects the code and closes with a true result only when the trimmed entry is
' exactly five characters long.
Imports System.Windows

Public Class OE_Cadastre_Form
  Public ReadOnly Property CodeInsee As String
	Get
	  Return Me.TxtCodeInsee.Text.Trim()
	End Get
  End Property
  Private Sub BtnRun_Click(sender As Object, e As RoutedEventArgs) Handles BtnRun.Click
	' Any five characters pass, not only digits; on failure the dialog stays open.
	If String.IsNullOrWhiteSpace(Me.CodeInsee) OrElse Me.CodeInsee.Length <> 5 Then
	  MessageBox.Show("Veuillez saisir un code INSEE valide sur 5 caractères.", "Code INSEE invalide", MessageBoxButton.OK, MessageBoxImage.Exclamation)
	Else
	  ' Setting DialogResult makes ShowDialog return true, which the caller requires before
	  ' continuing.
	  Me.DialogResult = True
	  Me.Close()
	End If
  End Sub

  ''' <summary>
  ''' Only shows a message; no setting is read or changed.
  ''' </summary>
  Private Sub BtnSettings_Click(sender As Object, e As RoutedEventArgs) Handles BtnSettings.Click
	MessageBox.Show("Paramètres à implémenter.", "Paramètres", MessageBoxButton.OK, MessageBoxImage.Information)
  End Sub
End Class
