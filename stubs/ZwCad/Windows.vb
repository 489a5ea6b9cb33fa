' ZWCAD stand-in: the ribbon and palette types, WPF- and Windows Forms-typed as the plug-in uses
' them. They build, and do not run here (WPF does not run under Mono): plain declarations.
Namespace ZwSoft.Windows

    Public Enum RibbonItemSize
        Standard = 0
        Large = 1
    End Enum

    Public Class RibbonButton
        Public Property Name As String
        Public Property Text As String
        Public Property Description As String
        Public Property ShowText As Boolean
        Public Property Orientation As System.Windows.Controls.Orientation
        Public Property Size As RibbonItemSize
        Public Property Image As System.Windows.Media.ImageSource
        Public Property LargeImage As System.Windows.Media.ImageSource
        Public Property CommandParameter As Object
        Public Property CommandHandler As System.Windows.Input.ICommand
    End Class

    Public Class RibbonPanelSource
        Public Property Name As String
        Public Property Title As String
        Public ReadOnly Property Items As New List(Of RibbonButton)
    End Class

    Public Class RibbonPanel
        Public Property Source As RibbonPanelSource
    End Class

    Public Class RibbonTab
        Public Property Title As String
        Public Property Name As String
        Public Property Id As String
        Public Property IsActive As Boolean
        Public ReadOnly Property Panels As New List(Of RibbonPanel)
    End Class

    Public Class RibbonControl
        Public ReadOnly Property Tabs As New List(Of RibbonTab)
    End Class

    Public Class ComponentManager
        ''' <summary>
        ''' Ribbon here is a ready, empty control from the start, and ItemInitialized is never
        ''' raised. In the host, Ribbon stays Nothing until the ribbon has been built.
        ''' </summary>
        Public Shared ReadOnly Property Ribbon As New RibbonControl()
        Public Shared Event ItemInitialized As EventHandler
    End Class

End Namespace

Namespace ZwSoft.ZwCAD.Windows

    <Flags>
    Public Enum PaletteSetStyles
        ShowPropertiesMenu = 2
        ShowAutoHideButton = 4
        ShowCloseButton = 8
    End Enum

    <Flags>
    Public Enum DockSides
        None = 0
        Left = 4096
        Right = 8192
        Top = 16384
        Bottom = 32768
    End Enum

    Public Class PaletteSet
        Public Property Name As String
        Public Property Style As PaletteSetStyles
        Public Property DockEnabled As DockSides
        Public Property Dock As DockSides
        Public Property Size As System.Drawing.Size
        Public Property Visible As Boolean
        Public ReadOnly Property Palettes As New Dictionary(Of String, System.Windows.Forms.Control)
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Sub Add(name As String, control As System.Windows.Forms.Control)
            Palettes(name) = control
        End Sub
    End Class

End Namespace

Namespace ZwSoft.ZwCAD.GraphicsInterface
End Namespace

Namespace ZwSoft.ZwCAD.GraphicsSystem
End Namespace
