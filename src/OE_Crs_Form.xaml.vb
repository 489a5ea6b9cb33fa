' Shows the current coordinate reference system returned by OE_Crs_F.OE_Load_CRS_To_Form, then
' fills a type combo box and a grid from two sheets of a workbook read through OE_Epp_F. The user
' narrows the grid by type and by search text, and picking a row stores its code in SelectedEpsg.
' The validate and cancel buttons hide the window and set state, so a caller reads state and
' SelectedEpsg once the window is hidden. Each grid row is an anonymous object built from a row
' list where index 0 is type, 1 authority, 2 code and 3 name.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class OE_Crs_Form
    Private ReadOnly EPSG_CONFIG As String = "C:\Wellevio_zw\_res\crs\_Crs_Wkt"
    Public SelectedEpsg As String
    ''' <summary>
    ''' True only after the validate button; cancel sets it back to False.
    ''' </summary>
    Public state As Boolean = False

    ''' <summary>
    ''' Every inner list must hold at least four entries, since the grid loaders read indexes 0 to
    ''' 3.
    ''' </summary>
    Private ListeCrs As New List(Of List(Of String))
    Private ListeType As New List(Of String)
    Private CRSCONF As String = "C:\Wellevio_zw\_res\crs\epsg.xlsx"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OE_Crs_Form_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        InitialiserFormulaire()
    End Sub
    Private Sub InitialiserFormulaire()
        Dim line As New List(Of String)
        line = OE_Crs_F.OE_Load_CRS_To_Form()

        ' When nothing comes back, the current-CRS labels keep their designer text.
        If Not IsNothing(line) Then
            OE_TX_CrsCourant.Text = line(1)
            OE_TX_CodeCourant.Text = line(0)
        End If

        ListeType = OE_Epp_F.ClasseurToList(CRSCONF, "crs_type")
        ' Setting SelectedIndex to 0 raises SelectionChanged, so Update_Grid runs here while
        ' ListeCrs is still empty; the grid is only filled by ChargerListeCrs below.
        ChargerTypes()

        ListeCrs = OE_Epp_F.Fast_ClasseurToLists(CRSCONF, "epsg_full")
        ChargerListeCrs()

        OE_TB_Recherche.Focus()
    End Sub


    Private Sub OE_DG_Crs_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles OE_DG_Crs.SelectionChanged
        If OE_DG_Crs.SelectedItem Is Nothing Then
            OE_TX_CrsSelectionne.Text = ""
            SelectedEpsg = ""
        Else
            ' Typed as Object so Name and Code resolve late against the anonymous row type.
            Dim selectedItem As Object = OE_DG_Crs.SelectedItem
            OE_TX_CrsSelectionne.Text = selectedItem.Name
            SelectedEpsg = selectedItem.Code
        End If
    End Sub

    Private Sub OE_BT_Valider_Click(sender As Object, e As RoutedEventArgs) Handles OE_BT_Valider.Click
        ' Hide keeps the instance alive, so its fields stay readable after the dialog ends.
        Hide()
        state = True
    End Sub
    Private Sub OE_BT_Annuler_Click(sender As Object, e As RoutedEventArgs) Handles OE_BT_Annuler.Click
        Hide()
        state = False
    End Sub


    Private Sub OE_CB_Type_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles OE_CB_Type.SelectionChanged
        Update_Grid()
    End Sub
    Private Sub OE_TB_Recherche_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles OE_TB_Recherche.TextChanged
        Update_Grid()
    End Sub

    Private Sub ChargerListeCrs()
        OE_DG_Crs.Items.Clear()
        For Each line In ListeCrs
            OE_DG_Crs.Items.Add(New With {
                .Name = line(3),
                .Type = line(0),
                .Authority = line(1),
                .Code = line(2)
            })
        Next
    End Sub

    Private Sub ChargerTypes()
        OE_CB_Type.Items.Clear()
        For Each type_ In ListeType
            OE_CB_Type.Items.Add(type_)
        Next
        If OE_CB_Type.Items.Count > 0 Then
            OE_CB_Type.SelectedIndex = 0
        End If
    End Sub

    Private Sub Update_Grid_By_Type()
        ' "All" reloads every row; any other type keeps only rows whose index 0 equals it exactly.
        If OE_CB_Type.SelectedValue.ToString <> "All" Then
            Debug.Print(OE_CB_Type.SelectedValue.ToString)
            OE_DG_Crs.Items.Clear()
            For Each line In ListeCrs
                If line(0) = OE_CB_Type.SelectedValue.ToString Then
                    OE_DG_Crs.Items.Add(New With {
                        .Name = line(3),
                        .Type = line(0),
                        .Authority = line(1),
                        .Code = line(2)
                    })
                End If

            Next
        Else
            ChargerListeCrs()
        End If
    End Sub
    Private Sub Update_Grid()

        ' Cleared before rebuilding so SelectedEpsg never keeps a code from a row the new filter
        ' removes.
        OE_DG_Crs.SelectedItem = Nothing
        OE_TX_CrsSelectionne.Text = ""
        SelectedEpsg = ""

        OE_DG_Crs.Items.Clear()

        ' "All" must match a crs_type entry exactly, case included, to disable type filtering.
        Dim CrsType = OE_CB_Type.SelectedItem.ToString
        ' Search ignores case and surrounding spaces, e.g. " WGS " becomes "wgs" and keeps a row
        ' named "WGS 84"; it also matches inside the code column.
        Dim FiltredText As String = OE_TB_Recherche.Text.Trim().ToLower()



        For Each line In ListeCrs
            If CrsType <> "All" Then
                If CrsType <> line(0) Then
                    Continue For
                End If

            End If

            If FiltredText <> "" Then
                If line(3).ToLower.Contains(FiltredText) = False AndAlso line(2).ToLower.Contains(FiltredText) = False Then
                    Continue For
                End If
            End If

            OE_DG_Crs.Items.Add(New With {
                        .Name = line(3),
                        .Type = line(0),
                        .Authority = line(1),
                        .Code = line(2)
                    })


        Next


    End Sub
End Class
