' Code-behind class for a WPF progress window, adding no members of its own.
Imports System.Windows

Public Class OE_Progress_Form

End Class
