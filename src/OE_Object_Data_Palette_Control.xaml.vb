Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports ZwSoft.ZwCAD.DatabaseServices

Public Class OE_Object_Data_Palette_Control

    ' Entité actuellement sélectionnée (ou nouvellement ajoutée) dont on affiche les données
    Private _currentEntId As ObjectId = Nothing

    ' Toutes les entités actuellement sélectionnées
    Private ReadOnly _currentEntIds As New List(Of ObjectId)()

    ' Efface toutes les données et l'entité courante
    Public Sub ClearObjectData()
        ' The entity list is emptied along with the rows, so an edit made after clearing is never
        ' written to the previous selection.
        TreeViewOD.Items.Clear()
        _currentEntIds.Clear()
    End Sub

    ' Définit l'entité courante (pour les écritures de champ)
    Public Sub SetCurrentEntity(entId As ObjectId)
        ' A single entity goes through the same null and duplicate filtering as a multi-selection.
        SetCurrentEntities(New ObjectId() {entId})
    End Sub

        ' Définit toutes les entités courantes (pour les écritures de champ multi-sélection)
        Public Sub SetCurrentEntities(entIds As ObjectId())
            _currentEntIds.Clear()
            ' With Nothing, the list stays empty and every later edit is dropped in
            ' TxtValue_LostFocus.
            If entIds Is Nothing Then Return
            For Each entId As ObjectId In entIds
                ' Null ids and repeated ids are skipped, so each object gets a field written once
                ' per edit.
                If Not entId.IsNull AndAlso Not _currentEntIds.Contains(entId) Then
                    _currentEntIds.Add(entId)
                End If
            Next
        End Sub

    ' Charge  valeur avec titre, utiliser cette commande itérativement

    Public Sub LoadObjectData(tableName As String, values As Dictionary(Of String, Object))

            ' 1. Create the "Header" row for the Table Name

            ' Create the table container
            Dim tableContainer As New Border()

            ' The header row uses its own colours so tables stand apart from the field rows
            ' beneath them.
            tableContainer.Background = New SolidColorBrush(Color.FromRgb(54, 64, 74))

            tableContainer.BorderBrush = New SolidColorBrush(Color.FromRgb(80, 92, 104))
            tableContainer.BorderThickness = New Thickness(0, 0, 0, 1)
            tableContainer.HorizontalAlignment = HorizontalAlignment.Stretch
            ' Without this width binding, the header would size to its text instead of filling the
            ' tree.
            BindToTreeWidth(tableContainer)

            Dim headerText As New TextBlock() With {
                .Text = tableName,
                .FontWeight = FontWeights.Bold,
                .Margin = New Thickness(6, 3, 6, 3)
            }

            tableContainer.Child = headerText

            ' Wrap header in a TreeViewItem so it matches Field/Value row structure
            Dim tableItem As New TreeViewItem() With {
                .Header = tableContainer,
                .IsExpanded = True,
                .HorizontalContentAlignment = HorizontalAlignment.Stretch,
                .Background = New SolidColorBrush(Color.FromRgb(63, 74, 85))
            }

            ' 2. Loop through the record fields

            For Each kvp In values
                Dim fieldGrid As New Grid() With {
                .HorizontalAlignment = HorizontalAlignment.Stretch
            }

                fieldGrid.Background = New SolidColorBrush(Color.FromRgb(63, 74, 85))

                ' Two equal star columns split the row in half. For example, a 280 px tree gives
                ' about 140 px each to the name and the value, minus margins.
                fieldGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                fieldGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

                ' Create a TextBlock for the field name
                Dim nameText As New TextBlock() With {
                .Text = kvp.Key,
                .VerticalAlignment = VerticalAlignment.Center,
                .Margin = New Thickness(6, 2, 6, 2),
                .TextTrimming = TextTrimming.CharacterEllipsis
            }

            ' Create a TextBox for the field value
            Dim valueTextBox As New TextBox() With {
                .Text = If(kvp.Value Is Nothing, "", kvp.Value.ToString()),
                .HorizontalAlignment = HorizontalAlignment.Stretch,
                .Background = New SolidColorBrush(Color.FromRgb(63, 74, 85)),
                .Foreground = Brushes.White,
                .BorderThickness = New Thickness(0),
                .Padding = New Thickness(4, 1, 4, 1)
            }
            ' Item3 is the text shown at load time, "*" included. LostFocus compares against it to
            ' decide whether anything changed.
            valueTextBox.Tag = New Tuple(Of String, String, String)(tableName, kvp.Key, valueTextBox.Text) ' Store context in the tag

            ' Writes happen only when focus leaves the box, not on every keystroke.
            AddHandler valueTextBox.LostFocus, AddressOf TxtValue_LostFocus

            ' Place text elements manually into the inner grid
            Grid.SetColumn(nameText, 0)
            Grid.SetColumn(valueTextBox, 1)

            fieldGrid.Children.Add(nameText)
            fieldGrid.Children.Add(valueTextBox)

            ' Wrap the inner grid in a border to draw the horizontal bottom line separator
            Dim cellBorder As New Border() With {
                .Background = New SolidColorBrush(Color.FromRgb(63, 74, 85)),
                .BorderBrush = New SolidColorBrush(Color.FromRgb(80, 92, 104)),
                .BorderThickness = New Thickness(0, 0, 0, 1),
                .HorizontalAlignment = HorizontalAlignment.Stretch,
                .Child = fieldGrid
            }

                BindToTreeWidth(cellBorder)

                Dim fieldItem As New TreeViewItem() With {
                    .Header = cellBorder,
                    .HorizontalContentAlignment = HorizontalAlignment.Stretch,
                    .Background = New SolidColorBrush(Color.FromRgb(63, 74, 85)),
                    .Padding = New Thickness(0),
                    .Margin = New Thickness(0)
                }

                tableItem.Items.Add(fieldItem)

        Next

            ' Add the complete filled-out table block to the main TreeView
            TreeViewOD.Items.Add(tableItem)

    End Sub


        Private Sub BindToTreeWidth(element As FrameworkElement)
            Dim binding As New Binding("ActualWidth") With {
                .Source = TreeViewOD,
                .Mode = BindingMode.OneWay
            }
            ' The binding is one-way from the tree's ActualWidth, so resizing the palette resizes
            ' every row.
            element.SetBinding(FrameworkElement.WidthProperty, binding)
        End Sub


    ' Gère la perte de focus sur une zone de saisie de valeur
    Private Sub TxtValue_LostFocus(sender As Object, e As RoutedEventArgs)
            ' With no selected entities, the edit stays in the box but is not written, and the tag
            ' keeps its old value.
            If _currentEntIds Is Nothing OrElse _currentEntIds.Count = 0 Then Return

            Dim txt = CType(sender, TextBox)
            Dim context = CType(txt.Tag, Tuple(Of String, String, String))  ' TableName, FieldName

            Dim tableName = context.Item1
            Dim fieldName = context.Item2
            Dim oldValue = context.Item3  ' valeur initiale affichée
            Dim newValue = txt.Text

            ' Cas 1 : si les valeurs sont indéterminées (*), ignorer la modification
            If oldValue = "*" AndAlso newValue = "*" Then
                ' A field still showing "*" for mixed values is left untouched on every object.
                Return
            End If

            ' Cas 2 : aucune modification, ne pas mettre à jour
            If newValue = oldValue Then
                Return
            End If

            ' Cas 3 : mise à jour des données sur toutes les entités sélectionnées
            For Each entId In _currentEntIds
                If entId.IsNull Then Continue For
                ' The same text is written to every selected object. For example, replacing "*"
                ' with "A" makes the field "A" on all of them.
                OE_OD_UpdateFieldValue(entId, tableName, fieldName, newValue)
            Next

            ' Met à jour la référence de la valeur affichée pour la prochaine modification
            txt.Tag = New Tuple(Of String, String, String)(tableName, fieldName, newValue)
    End Sub

End Class
