' A WPF dialog that collects the settings for inserting IGN WMS tiles: theme key, service, source,
' image size, format, layer, tile size, fade and output folder. On load it fills the combo boxes
' from sheets of one workbook chosen by WMs_Stat, puts each value saved by Bdr_LireOption at the
' front, and selects the first item. Choosing a theme rebuilds the service list from ListesCOnfig,
' and choosing a service shows its column-2 value. OK validates every field, writes them back with
' Bdr_EcrireOption, sets Status and MonApp, then closes. The caller must set WMs_Stat before the
' form loads and read Status and MonApp after it closes.
Imports CallaLix.OE_Calques_F
Imports CallaLix.OE_Epp_F
Imports CallaLix.OE_Base_de_registres_F
Imports CallaLix.OE_Fichiers_Repertoires_F
Imports System.Windows
Imports System.IO
Imports System.Windows.Controls
Imports System

Public Class OE_Ign_Form
    ''' <summary>
    ''' True only after OK passes VerifierSelection; cancel and a failed load set it False, and
    ''' closing the window any other way leaves its default False.
    ''' </summary>
    Public Status As Boolean = False
    ''' <summary>
    ''' Suffix that picks the "WMS_", "Src_" and "Format_" sheets and most option keys; it is read
    ''' during Loaded, so it must be set before the form is shown.
    ''' </summary>
    Public WMs_Stat As String = String.Empty
    ''' <summary>
    ''' Filled on OK with the part of the chosen format before its first "/".
    ''' </summary>
    Public MonApp As String = String.Empty

    Dim ListesServices As New List(Of String)

    Dim ListeSrc As New List(Of String)
    Dim ListeSize As New List(Of String)
    Dim ListesFormats As New List(Of String)
    ''' <summary>
    ''' Rows of the WMS sheet; the lookups treat column 0 as the theme key, column 1 as the service
    ''' and column 2 as the service value.
    ''' </summary>
    Dim ListesCOnfig As New List(Of List(Of String))
    Dim ListClef As New List(Of String)
    Dim ListesFormatsApp As New List(Of List(Of String))

    ''' <summary>
    ''' Set while lists are refilled in code, so the SelectionChanged handlers ignore the selections
    ''' that this causes; it also stops Loaded from running twice at once.
    ''' </summary>
    Private _isInitializing As Boolean = False

    Private Sub OE_Ign_Form_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If _isInitializing Then
            Exit Sub
        End If

        _isInitializing = True

        ' Any exception while loading is shown to the user and forces Status to False; Finally
        ' clears the flag so later user selections are handled again.
        Try
            InitialiserFormulaire()
        Catch ex As Exception
            MessageBox.Show(
                "Une erreur est survenue pendant le chargement de la configuration IGN." & vbCrLf & vbCrLf &
                ex.Message,
                "Insertion IGN",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
            Status = False
        Finally
            _isInitializing = False
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: ListClef is deduplicated and reordered before ListClef(0) picks the services,
    ''' and ItemsSource is assigned before the first items are selected. The selection handlers are
    ''' muted here, so the service label is refreshed explicitly at the end.
    ''' </summary>
    Private Sub InitialiserFormulaire()
        Dim ConfigXL As String = "C:\Wellevio_zw\_res\ign\Ign_Config.xlsx"
        Dim LastValue As String
        Dim LastService As String

        ListClef = ClasseurToList(ConfigXL, "WMS_" & WMs_Stat)
        If ListClef Is Nothing Then
            ListClef = New List(Of String)
        End If
        ' Also drops blank entries, so ListClef(0) is never an empty key.
        ListClef = ListRemoveDouble(ListClef)
        LastValue = Bdr_LireOption("InsIgn_LastClef_" & WMs_Stat)
        InsererEnPremierSiPresent(ListClef, LastValue)

        ListesCOnfig = ClasseurToLists(ConfigXL, "WMS_" & WMs_Stat)
        If ListesCOnfig Is Nothing Then
            ListesCOnfig = New List(Of List(Of String))
        End If

        If ListClef.Count > 0 Then
            ' The first key is the saved one when an option existed, so the service list matches
            ' the theme shown.
            ListesServices = ChargerListInListCOl(ListesCOnfig, 0, 1, ListClef(0))
        Else
            ListesServices = New List(Of String)
        End If

        LastService = Bdr_LireOption("InsIgn_LastService_" & WMs_Stat)
        InsererEnPremierSiPresent(ListesServices, LastService)

        ListeSrc = ClasseurToList(ConfigXL, "Src_" & WMs_Stat)
        If ListeSrc Is Nothing Then
            ListeSrc = New List(Of String)
        End If
        LastValue = Bdr_LireOption("InsIgn_LastSrc_" & WMs_Stat)
        InsererEnPremierSiPresent(ListeSrc, LastValue)

        ListeSize = ClasseurToList(ConfigXL, "Size")
        If ListeSize Is Nothing Then
            ListeSize = New List(Of String)
        End If
        LastValue = Bdr_LireOption("InsIgn_LastSize_" & WMs_Stat)
        InsererEnPremierSiPresent(ListeSize, LastValue)

        ListesFormats = ClasseurToList(ConfigXL, "Format_" & WMs_Stat)
        If ListesFormats Is Nothing Then
            ListesFormats = New List(Of String)
        End If

        ListesFormatsApp = ClasseurToLists(ConfigXL, "Format_" & WMs_Stat)
        If ListesFormatsApp Is Nothing Then
            ListesFormatsApp = New List(Of List(Of String))
        End If

        LastValue = Bdr_LireOption("InsIgn_LastFormat_" & WMs_Stat)
        InsererEnPremierSiPresent(ListesFormats, LastValue)

        ' This key has no WMs_Stat suffix, so the tile size is shared by every stat; the same goes
        ' for the fader, layer and path.
        LastValue = Bdr_LireOption("InsIgn_LastTileSize")
        Dim TileSizeValue As Double
        ' An empty or unparsable option leaves the slider at its XAML value; a parsed value is
        ' clamped to the slider range.
        If Double.TryParse(LastValue, TileSizeValue) Then
            HS_Tile_Size.Value = LimiterValeur(TileSizeValue, HS_Tile_Size.Minimum, HS_Tile_Size.Maximum)
        End If

        LastValue = Bdr_LireOption("InsIgn_LastFader")
        Dim FadeValue As Double
        If Double.TryParse(LastValue, FadeValue) Then
            HS_Fade.Value = LimiterValeur(FadeValue, HS_Fade.Minimum, HS_Fade.Maximum)
        End If

        Dim ListeClqs As List(Of String) = ListerCalquesToLIst()
        If ListeClqs Is Nothing Then
            ListeClqs = New List(Of String)
        End If
        ' The saved layer is put first even if the current layer list does not contain it.
        LastValue = Bdr_LireOption("InsIgn_LastCalque")
        InsererEnPremierSiPresent(ListeClqs, LastValue)

        CB_Clef.ItemsSource = ListClef
        CB_Services.ItemsSource = ListesServices
        CB_Src.ItemsSource = ListeSrc
        CB_Size.ItemsSource = ListeSize
        CB_Format.ItemsSource = ListesFormats
        CB_Layer.ItemsSource = ListeClqs

        SelectionnerPremierElement(CB_Clef)
        SelectionnerPremierElement(CB_Services)
        SelectionnerPremierElement(CB_Src)
        SelectionnerPremierElement(CB_Size)
        SelectionnerPremierElement(CB_Format)
        SelectionnerPremierElement(CB_Layer)

        LastValue = Bdr_LireOption("InsIgn_LastPath")
        ' No saved path falls back to the fixed default folder that BT_Target_Click also passes.
        If LastValue = "" Then
            TB_OutputPath.Text = "C:\Wellevio_zw\_tmp\_Ign tiles"
        Else
            TB_OutputPath.Text = LastValue
        End If

        MettreAJourValeurService(CB_Services.Text)

        ' CInt rounds to the nearest integer with ties to even, so a value of 2.5 shows as "2 m".
        LB_Tile_Size_Value.Text = CInt(HS_Tile_Size.Value).ToString & " m"
        LB_Fade_Value.Text = CInt(HS_Fade.Value).ToString & " %"
    End Sub

    Private Sub BT_OK_Click(sender As Object, e As RoutedEventArgs) Handles BT_OK.Click
        If Not VerifierSelection() Then
            Exit Sub
        End If

        Status = True

        Bdr_EcrireOption("InsIgn_LastClef_" & WMs_Stat, CB_Clef.Text)
        Bdr_EcrireOption("InsIgn_LastService_" & WMs_Stat, CB_Services.Text)
        Bdr_EcrireOption("InsIgn_LastSrc_" & WMs_Stat, CB_Src.Text)
        Bdr_EcrireOption("InsIgn_LastSize_" & WMs_Stat, CB_Size.Text)
        Bdr_EcrireOption("InsIgn_LastFormat_" & WMs_Stat, CB_Format.Text)
        ' Stored as integer text, which Double.TryParse reads back on the next load.
        Bdr_EcrireOption("InsIgn_LastTileSize", CInt(HS_Tile_Size.Value).ToString)
        Bdr_EcrireOption("InsIgn_LastFader", CInt(HS_Fade.Value).ToString)
        Bdr_EcrireOption("InsIgn_LastCalque", CB_Layer.Text)
        Bdr_EcrireOption("InsIgn_LastPath", TB_OutputPath.Text)

        ' Ici on recupere juste la premiere partie (avant le slash) pour n'avoir que l'application pere
        Dim SelectedFormat As String = CB_Format.Text.Trim()
        ' Example: "image/png" gives MonApp "image"; a format with no slash is used whole after
        ' trimming.
        If SelectedFormat.Contains("/") Then
            MonApp = SelectedFormat.Split(CChar("/"))(0).Trim()
        Else
            MonApp = SelectedFormat
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel: Status is set False so the caller can tell this close from OK.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click
        Status = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' An OpenFileDialog serves as a folder picker: with CheckFileExists and ValidateNames off, the
    ''' user confirms the placeholder file name inside a folder. The directory part of FileName plus
    ''' "\_Ign tiles" becomes the output path and is created, e.g. confirming in D:\Proj gives
    ''' D:\Proj\_Ign tiles.
    ''' </summary>
    Private Sub BT_Browse_Click(sender As Object, e As RoutedEventArgs) Handles BT_Browse.Click
        Dim DialogueSelectionRepertoire As Microsoft.Win32.OpenFileDialog
        Dim ResultatDialogue As Nullable(Of Boolean)
        Dim MonChemin As String
        Dim CheminActuel As String

        DialogueSelectionRepertoire = New Microsoft.Win32.OpenFileDialog With
                                      {
                                          .Title = "Sélectionner un dossier",
                                          .CheckFileExists = False,
                                          .CheckPathExists = True,
                                          .FileName = "Sélectionner ce dossier",
                                          .ValidateNames = False
                                      }

        ' CheminActuel is set only when the box names an existing folder; otherwise it stays
        ' Nothing and a cancelled dialog leaves the box empty.
        If (Not String.IsNullOrWhiteSpace(TB_OutputPath.Text)) AndAlso Directory.Exists(TB_OutputPath.Text) Then
            DialogueSelectionRepertoire.InitialDirectory = TB_OutputPath.Text
            CheminActuel = TB_OutputPath.Text
        End If

        ResultatDialogue = DialogueSelectionRepertoire.ShowDialog()

        If ResultatDialogue = True Then
            MonChemin = Path.GetDirectoryName(DialogueSelectionRepertoire.FileName) & "\_Ign tiles"
            Test_et_creer_repertoire(MonChemin)
            TB_OutputPath.Text = MonChemin
        Else
            TB_OutputPath.Text = CheminActuel
        End If
    End Sub

    Private Sub BT_Target_Click(sender As Object, e As RoutedEventArgs) Handles BT_Target.Click
        Dim RepIgn As String

        ' Creer_Repertoire_Racine_Dessin receives the subfolder name and the same default path
        ' that is used at load.
        RepIgn = Creer_Repertoire_Racine_Dessin("_Ign tiles", "C:\Wellevio_zw\_tmp\_Ign tiles")

        TB_OutputPath.Text = RepIgn
    End Sub

    Private Sub HS_Tile_Size_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles HS_Tile_Size.ValueChanged
        ' ValueChanged can fire while the XAML is still being built, before the label exists, so
        ' the update is skipped then.
        If LB_Tile_Size_Value Is Nothing Then
            Exit Sub
        End If

        LB_Tile_Size_Value.Text = CInt(HS_Tile_Size.Value).ToString & " m"
    End Sub

    Private Sub HS_Fade_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles HS_Fade.ValueChanged
        If LB_Fade_Value Is Nothing Then
            Exit Sub
        End If

        LB_Fade_Value.Text = CInt(HS_Fade.Value).ToString & " %"
    End Sub

    Private Sub CB_Clef_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles CB_Clef.SelectionChanged
        ' Ignored while InitialiserFormulaire or MettreAJourListeServices refill the combos.
        If _isInitializing Then
            Exit Sub
        End If

        MettreAJourListeServices()
    End Sub

    Private Sub CB_Services_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles CB_Services.SelectionChanged
        If _isInitializing Then
            Exit Sub
        End If

        Dim selectedValue As Object = CB_Services.SelectedItem
        ' SelectedItem is Nothing when the service list is empty or has just been cleared.
        If selectedValue Is Nothing Then
            Exit Sub
        End If

        MettreAJourValeurService(selectedValue)
    End Sub

    ''' <summary>
    ''' Raises the flag so that clearing and refilling CB_Services does not run its handler, then
    ''' updates the service label once after the refill. Setting ItemsSource to Nothing first makes
    ''' the combo drop its old items and selection.
    ''' </summary>
    Private Sub MettreAJourListeServices()
        Dim ClefSelectionnee As String
        Dim NouvellesValeurs As List(Of String)

        _isInitializing = True

        ClefSelectionnee = CB_Clef.SelectedValue.ToString()
        Debug.Print(ClefSelectionnee)
        NouvellesValeurs = ChargerListInListCOl(ListesCOnfig, 0, 1, ClefSelectionnee)
        If NouvellesValeurs Is Nothing Then
            NouvellesValeurs = New List(Of String)
        End If

        Try
            CB_Services.ItemsSource = Nothing
            CB_Services.ItemsSource = NouvellesValeurs
            SelectionnerPremierElement(CB_Services)
        Finally
            _isInitializing = False
        End Try

        MettreAJourValeurService(CB_Services.Text)
    End Sub

    Private Sub MettreAJourValeurService(Val As Object)
        Dim SousListe As New List(Of String)
        ' Val reaches the String parameter through implicit conversion; the first matching row's
        ' column-2 value is shown, cut to 59 characters, and no match or a failed lookup clears
        ' the label.
        SousListe = ChargerListInListCOl(ListesCOnfig, 1, 2, Val)
        If SousListe Is Nothing OrElse SousListe.Count = 0 Then
            LB_Service_Value.Text = ""
            Exit Sub
        End If
        LB_Service_Value.Text = Strings.Left(SousListe(0), 59)
    End Sub

    '******* Cette fct sert à créer un sous-ensemble dans une listes de listes.

    ' MaLstes : Listes de listes entrante
    ' ColPram : index de la colone dans laquelle o recherche le paramètre
    ' ColReturned : Idem pour la colone de renvoi
    ' ParamString : La chaine recherchée.

    Public Function ChargerListInListCOl(MaLstes As List(Of List(Of String)), ColPram As Integer, ColReturned As Integer, ParamString As String) As List(Of String)
        Dim SousList As New List(Of String)

        Try
            For Each MaList As List(Of String) In MaLstes
                If MaList(ColPram) = ParamString Then
                    SousList.Add(MaList(ColReturned))
                End If
            Next

            Return SousList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps the first occurrence of each value in its original order, skips null or blank entries
    ''' and compares case-sensitively; a null input gives an empty list.
    ''' </summary>
    Private Function ListRemoveDouble(liste As List(Of String)) As List(Of String)
        Dim ListeSansDoublons As New List(Of String)

        If liste Is Nothing Then
            Return ListeSansDoublons
        End If

        For Each TmpStr As String In liste
            If String.IsNullOrWhiteSpace(TmpStr) Then
                Continue For
            End If

            If Not ListeSansDoublons.Contains(TmpStr) Then
                ListeSansDoublons.Add(TmpStr)
            End If
        Next

        Return ListeSansDoublons
    End Function

    ''' <summary>
    ''' Checks the fields in screen order and stops at the first empty one, focusing that combo so
    ''' only one message appears.
    ''' </summary>
    Private Function VerifierSelection() As Boolean
        If String.IsNullOrWhiteSpace(CB_Clef.Text) Then
            AfficherSelectionManquante("Veuillez sélectionner un thème.")
            CB_Clef.Focus()
            Return False
        End If

        If String.IsNullOrWhiteSpace(CB_Services.Text) Then
            AfficherSelectionManquante("Veuillez sélectionner un service.")
            CB_Services.Focus()
            Return False
        End If

        If String.IsNullOrWhiteSpace(CB_Src.Text) Then
            AfficherSelectionManquante("Veuillez sélectionner une source.")
            CB_Src.Focus()
            Return False
        End If

        If String.IsNullOrWhiteSpace(CB_Size.Text) Then
            AfficherSelectionManquante("Veuillez sélectionner une taille d'image.")
            CB_Size.Focus()
            Return False
        End If

        If String.IsNullOrWhiteSpace(CB_Format.Text) Then
            AfficherSelectionManquante("Veuillez sélectionner un format d'image.")
            CB_Format.Focus()
            Return False
        End If

        If String.IsNullOrWhiteSpace(CB_Layer.Text) Then
            AfficherSelectionManquante("Veuillez sélectionner un calque.")
            CB_Layer.Focus()
            Return False
        End If

        Return True
    End Function

    Private Sub AfficherSelectionManquante(message As String)
        MessageBox.Show(
            message,
            "Insertion IGN",
            MessageBoxButton.OK,
            MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Removes every case-insensitive match and inserts the given spelling at index 0; the value is
    ''' inserted even if the list did not contain it. Example: ["a", "B"] with "b" becomes ["b",
    ''' "a"]. A null list or blank value leaves the list unchanged.
    ''' </summary>
    Private Sub InsererEnPremierSiPresent(liste As List(Of String), valeur As String)
        If liste Is Nothing OrElse String.IsNullOrWhiteSpace(valeur) Then
            Exit Sub
        End If

        liste.RemoveAll(Function(element) String.Equals(element, valeur, StringComparison.OrdinalIgnoreCase))
        liste.Insert(0, valeur)
    End Sub

    Private Sub SelectionnerPremierElement(combo As ComboBox)
        If combo Is Nothing Then
            Exit Sub
        End If

        ' An empty combo is left with no selection, so its Text stays empty and VerifierSelection
        ' rejects it.
        If combo.Items.Count > 0 Then
            combo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Clamps into [minimum, maximum]; for example, with range 0 to 100, a value of 150 gives 100
    ''' and -5 gives 0.
    ''' </summary>
    Private Function LimiterValeur(valeur As Double, minimum As Double, maximum As Double) As Double
        If valeur < minimum Then
            Return minimum
        End If

        If valeur > maximum Then
            Return maximum
        End If

        Return valeur
    End Function

End Class
