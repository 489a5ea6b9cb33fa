Imports System.Windows
Imports System.Windows.Controls

Public Class OE_Crs_Fav_Form

    ' ------------------------------------------------------------------
    ' Chemins utilisés pour charger la configuration CRS
    ' ------------------------------------------------------------------
    Private ReadOnly EPSG_CONFIG As String = "C:\Wellevio_zw\_res\crs\_Crs_Wkt"
    Private ReadOnly CRSCONF As String = "C:\Wellevio_zw\_res\crs\epsg.xlsx"

    ' ------------------------------------------------------------------
    ' Résultats exposés au chargeur du CRS choisi
    ' ------------------------------------------------------------------
    Public SelectedEpsg As String = ""
    Public state As Boolean = False

    ' ------------------------------------------------------------------
    ' Données brutes issues de EPP
    ' ListeCrs : chaque ligne contient au moins Code, Type, Pays, Libellé
    ' ------------------------------------------------------------------
    Private ListeCrs As New List(Of List(Of String))
    Private ListeType As New List(Of String)
    Private ListePays As New List(Of String)

    ' ------------------------------------------------------------------
    ' Initialisation de la fenêtre
    ' ------------------------------------------------------------------
    Private Sub OE_Crs_Fav_Form_Loaded(Sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        InitialiserFormulaire()
    End Sub

    ' ------------------------------------------------------------------
    ' Initialisation globale
    ' ------------------------------------------------------------------
    Private Sub InitialiserFormulaire()

        Dim crsCourant As List(Of String) = OE_Crs_F.OE_Load_CRS_To_Form()
        ' Index 0 holds the code and index 1 the name. With fewer than two entries, both labels
        ' stay blank.
        If crsCourant IsNot Nothing AndAlso crsCourant.Count >= 2 Then
            Me.OE_TX_CrsCourant.Text = crsCourant(1)
            Me.OE_TX_CodeCourant.Text = crsCourant(0)
        End If

        ' Chargement des CRS nationaux et des différents types depuis le classeur EPP
        ListeCrs = OE_Epp_F.Fast_ClasseurToLists(CRSCONF, "selected_nationals")
        ' A missing result is treated as empty, so the combo boxes hold only "All".
        If ListeCrs Is Nothing Then ListeCrs = New List(Of List(Of String))
        ListeType = OE_Epp_F.ClasseurToList(CRSCONF, "crs_type")
        If ListeType Is Nothing Then ListeType = New List(Of String)

        ' Both combo boxes must be filled before the grid is built. Setting SelectedIndex in
        ' ChargerTypes already triggers Update_Grid, which stops early while Pays has no selection
        ' yet.
        ChargerTypes()
        ChargerPays()
        Update_Grid()

        Me.OE_TB_Recherche.Focus()
    End Sub


    ' ------------------------------------------------------------------
    ' Alimentation de la combobox "Types"
    '    - On ajoute "All" puis les libellés en excluant une entrée "All"
    '      potentielle présente dans la feuille
    ' ------------------------------------------------------------------
    Private Sub ChargerTypes()

        Me.OE_CB_Type.Items.Clear()
        ' A sheet entry "All", in any case, is skipped so it is not listed twice.
        Me.OE_CB_Type.Items.Add("All")

        For Each typeCrs In ListeType
            If Not String.IsNullOrWhiteSpace(typeCrs) AndAlso
               Not typeCrs.Equals("All", StringComparison.OrdinalIgnoreCase) Then
                Me.OE_CB_Type.Items.Add(typeCrs)
            End If
        Next

        Me.OE_CB_Type.SelectedIndex = 0
    End Sub

    ' ------------------------------------------------------------------
    ' Alimentation de la combobox "Pays" à partir des données EPP
    '   - Chaque ligne contient Pays en quatrième position (index 3)
    '   - On ignore les pays vides et on dédoublonne sans tenir compte de la casse
    ' ------------------------------------------------------------------
    Private Sub ChargerPays()

        ' Distinct keeps the first spelling met for each country. Blank or short rows add nothing,
        ' and "All" is always at index 0.
        Me.OE_CB_Pays.Items.Clear()

        ' En cas d'absence de données EPP, seule l'entrée "All" est présente
        ListePays = ListeCrs _
            .Where(Function(Ligne) Ligne IsNot Nothing AndAlso Ligne.Count > 3) _
            .Select(Function(Ligne) Ligne(3).Trim()) _
            .Where(Function(Pays) Not Pays = "") _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList

        Me.OE_CB_Pays.Items.Add("All")

        For Each paysCrs In ListePays
            Me.OE_CB_Pays.Items.Add(paysCrs)
        Next

        Me.OE_CB_Pays.SelectedIndex = 0
    End Sub

    ' ------------------------------------------------------------------
    ' Mise à jour du datagrid en fonction des filtres
    '   - Le type et le pays sont comparés sans tenir compte de la casse (sauf "All")
    '   - Le nom et le code sont filtrés via un contains insensible à la casse
    ' ------------------------------------------------------------------
    Private Sub Update_Grid()

        ' Each refilter drops the current selection and code, so Valider can never return a row
        ' that the new filter hides.
        Me.OE_DG_Crs.SelectedItem = Nothing
        Me.OE_TX_CrsSelectionne.Text = ""
        SelectedEpsg = ""

        Me.OE_DG_Crs.Items.Clear()

        If ListeCrs Is Nothing Then Exit Sub
        If Me.OE_CB_Type.SelectedItem Is Nothing Then Exit Sub
        ' During initialisation, Type gets a selection before Pays is filled, so this exit is
        ' expected.
        If Me.OE_CB_Pays.SelectedItem Is Nothing Then Exit Sub

        Dim typeSelectionne As String = Me.OE_CB_Type.SelectedItem.ToString
        Dim paysSelectionne As String = Me.OE_CB_Pays.SelectedItem.ToString
        Dim filtrePhrase As String = Me.OE_TB_Recherche.Text.Trim

        For Each ligneCrs In ListeCrs
            ' Rows need at least seven columns because the name is read from index 6. Rows with
            ' four to six columns still feed the country list but never appear in the grid.
            If ligneCrs Is Nothing OrElse ligneCrs.Count <= 6 Then Continue For

            Dim epsg As String = ligneCrs(0)
            Dim nom As String = ligneCrs(6)
            Dim pays As String = ligneCrs(3)
            Dim typeCrs As String = ligneCrs(1)

            ' "All" is compared case-sensitively against the combo item. ChargerTypes removes any
            ' sheet entry named "All", so here it always means "no type filter".
            If Not typeSelectionne = "All" AndAlso Not typeCrs.Equals(typeSelectionne, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            If Not paysSelectionne = "All" AndAlso Not pays.Equals(paysSelectionne, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            If Not filtrePhrase = "" Then
                ' Name and code are joined with a space before searching. For example, "Lambert"
                ' and "2154" give "Lambert 2154", so "t 21" also matches across the join.
                Dim name_filter = nom & " " & epsg
                If name_filter.IndexOf(filtrePhrase, StringComparison.OrdinalIgnoreCase) < 0 Then
                    Continue For
                End If
            End If

            Me.OE_DG_Crs.Items.Add(New With {.Name = nom, .Country = pays, .Type = typeCrs, .Code = epsg})
        Next
    End Sub

    ' ------------------------------------------------------------------
    ' Gestion des événements de filtrage
    ' ------------------------------------------------------------------
    Private Sub OE_CB_Type_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles OE_CB_Type.SelectionChanged
        Update_Grid()
    End Sub

    Private Sub OE_CB_Pays_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles OE_CB_Pays.SelectionChanged
        Update_Grid()
    End Sub

    Private Sub OE_TB_Recherche_TextChanged(sender As Object, e As TextChangedEventArgs) _
        Handles OE_TB_Recherche.TextChanged
        Update_Grid()
    End Sub

    ' ------------------------------------------------------------------
    ' Récupération de la sélection dans le datagrid
    ' ------------------------------------------------------------------
    Private Sub OE_DG_Crs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles OE_DG_Crs.SelectionChanged

        If OE_DG_Crs.SelectedItem Is Nothing Then
            Me.OE_TX_CrsSelectionne.Text = ""
            SelectedEpsg = ""
            Exit Sub
        End If

        Dim selection As Object = OE_DG_Crs.SelectedItem
        ' These members are read late-bound from the anonymous object. Renaming Name or Code in
        ' the grid rows must also be done here and in the XAML bindings.
        Me.OE_TX_CrsSelectionne.Text = selection.Name
        SelectedEpsg = selection.Code
    End Sub

    ' ------------------------------------------------------------------
    ' Validation / Annulation
    ' ------------------------------------------------------------------
    Private Sub OE_BT_Valider_Click(sender As Object, e As RoutedEventArgs) Handles OE_BT_Valider.Click
        ' Without a selected row, Valider does nothing and the window stays open.
        If String.IsNullOrWhiteSpace(SelectedEpsg) Then
            Exit Sub
        End If

        ' state becomes True only here, and only with a non-empty code.
        state = True
        Me.Hide()
    End Sub

    Private Sub OE_BT_Annuler_Click(sender As Object, e As RoutedEventArgs) Handles OE_BT_Annuler.Click
        ' After cancelling, the caller sees an empty code with state False.
        SelectedEpsg = ""
        state = False
        Me.Hide()
    End Sub

End Class
