Imports System.Drawing.Drawing2D
Imports ZwSoft.Windows
Imports ZwSoft.ZwCAD.ApplicationServices
Module CallaLix_Ribbon
    ''' <summary>
    ''' Builds the tab with four panels and seven buttons. Each call adds another tab, and nothing
    ''' checks whether CALLALIX_TAB already exists.
    ''' </summary>
    Public Sub CallaLix_Ribbon_Maker()
        '_ .RIBBON
        Application.DocumentManager.MdiActiveDocument.SendStringToExecute(("_RIBBON  "), True, False, False)
        ' At start-up the ribbon is created by the queued _RIBBON command: the tab is built once it exists.
        Dim Ribbon As RibbonControl = ComponentManager.Ribbon
        If Ribbon Is Nothing Then
            ' While the ribbon does not exist yet, the tab is not built here;
            ' CallaLix_Ribbon_Ready is subscribed instead and calls this method again later. That
            ' second call sends _RIBBON once more and reaches the build path only because the
            ' ribbon is then non-null.
            AddHandler ComponentManager.ItemInitialized, AddressOf CallaLix_Ribbon_Ready
            Exit Sub
        End If
        ' Title and Name are shown to the user, while Id is the fixed key CALLALIX_TAB. Keep all
        ' three if code elsewhere looks the tab up.
        Dim tab As RibbonTab = New RibbonTab With {.Title = "Oe ZW Tools", .Name = "Oe ZW Tools", .Id = "CALLALIX_TAB"}
        Ribbon.Tabs.Add(tab)
        ' Makes the new tab the selected one as soon as it is added, so it is in front after
        ' loading.
        tab.IsActive = True

        ' PANEL CRS
        Dim CRSSource As RibbonPanelSource = New RibbonPanelSource() With {.Name = "CRS", .Title = "CRS"}
        ' Each panel is added to the tab before its buttons exist. The buttons are added later
        ' through the same source object, so the order of panels on the tab follows the order of
        ' these Add calls: CRS, Cadastre, Wms IGN, Object Data.
        Dim panneau As New RibbonPanel
        panneau.Source = CRSSource
        tab.Panels.Add(panneau)

        ' CRS Select
        Dim Bitmap_CRS As New System.Drawing.Bitmap("C:\Wellevio_zw\_stup\_res\crs.png")
        ' This bitmap is loaded once and drawn at both sizes for the favourites button.
        Dim Bitmap_CRS_F As New System.Drawing.Bitmap("C:\Wellevio_zw\_stup\_res\crs_f.png")
        ' This single variable is reused for all seven buttons. Each New below creates a separate
        ' button, and the earlier ones stay in their source's Items.
        Dim ButtonItem As RibbonButton = New RibbonButton
        ButtonItem.Name = "CRS Select"
        ButtonItem.Text = "Choisir un CRS"
        ButtonItem.Description = "Choisir un système de coordonnées"
        ButtonItem.ShowText = True
        ButtonItem.Orientation =
        System.Windows.Controls.Orientation.Vertical
        ButtonItem.Size = RibbonItemSize.Large
        ' The same bitmap is passed at 48 and at 32 pixels. Only these calls read the bitmap, so
        ' it can be disposed once the buttons are built.
        ButtonItem.Image = ToBitmapSource(Bitmap_CRS, 48, 48)
        ButtonItem.LargeImage = ToBitmapSource(Bitmap_CRS, 32, 32)
        ' Every CommandParameter ends with a space, which submits the command name the way Enter
        ' would. Keep it when adding buttons.
        ButtonItem.CommandParameter = "OE_CRS_SET "
        ' The handler keeps no state and reads the command from the button it receives, so any
        ' instance serves any button.
        ButtonItem.CommandHandler = New CallaLix_Command_Handler()
        ' A button appears in the panel whose Source owns the Items collection it is added to.
        ' Adding it to CRSSource here and to panneau.Source would give the same result.
        CRSSource.Items.Add(ButtonItem)

        ' CRS Favoris
        ButtonItem = New RibbonButton
        ButtonItem.Name = "CRS Favoris"
        ButtonItem.Text = "CRS favoris"
        ButtonItem.Description = "Choisir un CRS parmi les favoris"
        ButtonItem.ShowText = True
        ButtonItem.Orientation =
        System.Windows.Controls.Orientation.Vertical
        ButtonItem.Size = RibbonItemSize.Large
        ButtonItem.Image = ToBitmapSource(Bitmap_CRS_F, 48, 48)
        ButtonItem.LargeImage = ToBitmapSource(Bitmap_CRS_F, 32, 32)
        ' The command names differ only in the _F suffix. The favourites button is otherwise set
        ' up like CRS Select, with its own bitmap.
        ButtonItem.CommandParameter = "OE_CRS_SET_F "
        ButtonItem.CommandHandler = New CallaLix_Command_Handler()
        CRSSource.Items.Add(ButtonItem)

        ' PANEL Cadastre 
        Dim CadastreSource As RibbonPanelSource = New RibbonPanelSource() With {.Name = "Cadastre", .Title = "Cadastre"}
        Dim panneau2 As New RibbonPanel
        panneau2.Source = CadastreSource
        tab.Panels.Add(panneau2)

        ' Cadastre
        Dim Bitmap_Cadastre As New System.Drawing.Bitmap("C:\Wellevio_zw\_stup\_res\OE_inscad.png")
        ' If a PNG file named in this method is missing, the Bitmap constructor throws. Building
        ' then stops with only the panels and buttons made so far on the tab, and the bitmaps
        ' already loaded are not disposed.
        ButtonItem = New RibbonButton
        ButtonItem.Name = "Cadastre"
        ButtonItem.Text = "Insertion Cadastre"
        ButtonItem.Description = "Insertion du Cadastre"
        ButtonItem.ShowText = True
        ButtonItem.Orientation =
        System.Windows.Controls.Orientation.Vertical
        ButtonItem.Size = RibbonItemSize.Large
        ButtonItem.Image = ToBitmapSource(Bitmap_Cadastre, 48, 48)
        ButtonItem.LargeImage = ToBitmapSource(Bitmap_Cadastre, 32, 32)
        ' Command names are sent as typed text, so the lower case here reaches the command line
        ' unchanged.
        ButtonItem.CommandParameter = "oe_inscad "
        ButtonItem.CommandHandler = New CallaLix_Command_Handler()
        ' panneau2.Source is CadastreSource, so this adds to the same source the panel was given
        ' above.
        panneau2.Source.Items.Add(ButtonItem)

        ' PANEL Wms IGN
        Dim InsignSource As RibbonPanelSource = New RibbonPanelSource() With {.Name = "Wms IGN", .Title = "Wms IGN"}
        Dim panneau3 As New RibbonPanel
        panneau3.Source = InsignSource
        tab.Panels.Add(panneau3)

        ' Ajout de l'icône de raccourci
        Dim Bitmap_Insign As New System.Drawing.Bitmap("C:\Wellevio_zw\_stup\_res\OE_insign.png")
        ButtonItem = New RibbonButton
        ButtonItem.Name = "Wms IGN"
        ButtonItem.Text = "Insertion Wms IGN"
        ButtonItem.Description = "Insertion Wms IGN"
        ButtonItem.ShowText = True
        ButtonItem.Orientation =
        System.Windows.Controls.Orientation.Vertical
        ButtonItem.Size = RibbonItemSize.Large
        ButtonItem.Image = ToBitmapSource(Bitmap_Insign, 48, 48)
        ButtonItem.LargeImage = ToBitmapSource(Bitmap_Insign, 32, 32)
        ButtonItem.CommandParameter = "oe_insign "
        ButtonItem.CommandHandler = New CallaLix_Command_Handler()
        panneau3.Source.Items.Add(ButtonItem)

        ' PANEL OBJECT DATA
        Dim TableSource As RibbonPanelSource = New RibbonPanelSource() With {.Name = "Object Data", .Title = "Object Data"}
        Dim panneau4 As New RibbonPanel
        panneau4.Source = TableSource
        tab.Panels.Add(panneau4)

        ' Table Manager
        Dim Bitmap_Table_M As New System.Drawing.Bitmap("C:\Wellevio_zw\_stup\_res\OE_table_manager_48.png")
        ButtonItem = New RibbonButton
        ButtonItem.Name = "OD Manager"
        ButtonItem.Text = "OD Manager"
        ButtonItem.Description = "Table Manager"
        ButtonItem.ShowText = True
        ButtonItem.Orientation =
        System.Windows.Controls.Orientation.Vertical
        ButtonItem.Size = RibbonItemSize.Large
        ButtonItem.Image = ToBitmapSource(Bitmap_Table_M, 48, 48)
        ButtonItem.LargeImage = ToBitmapSource(Bitmap_Table_M, 32, 32)
        ButtonItem.CommandParameter = "OE_OD_TABLEMANAGER "
        ButtonItem.CommandHandler = New CallaLix_Command_Handler()
        ' All three Object Data buttons go into panneau4, in the order they are added here.
        panneau4.Source.Items.Add(ButtonItem)

        ' ATTACHER DONNEES VTABLE
        Dim Bitmap_OD_A As New System.Drawing.Bitmap("C:\Wellevio_zw\_stup\_res\OE_OD_Attach_48.png")
        ButtonItem = New RibbonButton
        ButtonItem.Name = "OD Attach"
        ButtonItem.Text = "OD Attach"
        ButtonItem.Description = "Attacher données Objet"
        ButtonItem.ShowText = True
        ButtonItem.Orientation =
        System.Windows.Controls.Orientation.Vertical
        ButtonItem.Size = RibbonItemSize.Large
        ButtonItem.Image = ToBitmapSource(Bitmap_OD_A, 48, 48)
        ButtonItem.LargeImage = ToBitmapSource(Bitmap_OD_A, 32, 32)
        ButtonItem.CommandParameter = "OE_OD_ATTACH "
        ButtonItem.CommandHandler = New CallaLix_Command_Handler()
        panneau4.Source.Items.Add(ButtonItem)

        ' OD Palette
        Dim Bitmap_OD_Pal As New System.Drawing.Bitmap("C:\Wellevio_zw\_stup\_res\OE_OD_Palette_48png.png")
        ButtonItem = New RibbonButton
        ButtonItem.Name = "OD Palette"
        ButtonItem.Text = "OD Palette"
        ButtonItem.Description = "Afficher palette"
        ButtonItem.ShowText = True
        ButtonItem.Orientation =
        System.Windows.Controls.Orientation.Vertical
        ButtonItem.Size = RibbonItemSize.Large
        ButtonItem.Image = ToBitmapSource(Bitmap_OD_Pal, 48, 48)
        ButtonItem.LargeImage = ToBitmapSource(Bitmap_OD_Pal, 32, 32)
        ButtonItem.CommandParameter = "OE_OD_PALETTE "
        ButtonItem.CommandHandler = New CallaLix_Command_Handler()
        panneau4.Source.Items.Add(ButtonItem)
        ' Runs only after every ToBitmapSource call above, so the GDI bitmaps are released once
        ' the ribbon images have been built from them. Any new icon bitmap should be added to this
        ' array and used before this loop.
        For Each Bitmap_Icone In {Bitmap_CRS, Bitmap_CRS_F, Bitmap_Cadastre, Bitmap_Insign, Bitmap_Table_M, Bitmap_OD_A, Bitmap_OD_Pal}
            Bitmap_Icone.Dispose()
        Next
    End Sub

    Private Sub CallaLix_Ribbon_Ready(sender As Object, e As EventArgs)
        ' ItemInitialized can fire before the ribbon is available. In that case the handler stays
        ' subscribed and waits for a later event.
        If ComponentManager.Ribbon Is Nothing Then Exit Sub
        ' The handler is removed before the tab is built. Otherwise later ItemInitialized events
        ' would call CallaLix_Ribbon_Maker again, and each call would add another copy of the tab.
        RemoveHandler ComponentManager.ItemInitialized, AddressOf CallaLix_Ribbon_Ready
        ' By now ComponentManager.Ribbon is non-null, so this call skips the subscription branch
        ' and builds the tab.
        CallaLix_Ribbon_Maker()
    End Sub
End Module
