' Shows a dockable palette that hosts the WPF data control and keeps it in step with the editor
' selection of the active document. Selection handlers update the internal _selectedIds list one
' event at a time, and each update goes to OE_OD_RefreshPaletteFromIds, which clears the control
' and reloads it for one entity or for several merged entities. Document events move those
' handlers to whichever document becomes active, and PointMonitor empties everything once the
' implied selection is gone. OE_OD_ShowPalette must run first, because every handler returns early
' while _control is Nothing.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.Windows
Imports System.Windows.Forms.Integration
Imports System.Windows

Module OE_Object_Data_Palette_Manager

    ''' <summary>
    ''' Created lazily by the first OE_OD_ShowPalette call and then reused; nothing here sets it
    ''' back to Nothing.
    ''' </summary>
    Private _palette As PaletteSet = Nothing
    Private _control As OE_Object_Data_Palette_Control = Nothing
    ''' <summary>
    ''' _eventsHooked together with _hookedDoc records which document's editor currently carries the
    ''' selection handlers; _docEventsHooked makes sure the application-level document handlers are
    ''' added only once.
    ''' </summary>
    Private _eventsHooked As Boolean = False
    Private _docEventsHooked As Boolean = False
    Private _hookedDoc As Document = Nothing
    ''' <summary>
    ''' Duplicate-free list kept in the order of selection, built from SelectionAdded and
    ''' SelectionRemoved instead of re-reading the editor selection.
    ''' </summary>
    Private _selectedIds As New List(Of ObjectId)()

    ''' <summary>
    ''' The first call builds the palette, the control and the hooks; later calls only make the
    ''' palette visible and retry the hooks.
    ''' </summary>
    Public Sub OE_OD_ShowPalette()
        If _palette Is Nothing Then
            _palette = New PaletteSet("SYTETRO Object Data")
            _palette.Style =
                PaletteSetStyles.ShowAutoHideButton _
              Or PaletteSetStyles.ShowCloseButton _
              Or PaletteSetStyles.ShowPropertiesMenu

            _palette.DockEnabled = DockSides.Left _
                                Or DockSides.Right
            _palette.Dock = DockSides.Right

            _palette.Size = New System.Drawing.Size(280, 500)

            ' Créer le contrôle XAML
            _control = New OE_Object_Data_Palette_Control()
            ' ElementHost bridges the WPF control into the WinForms-based palette container.
            Dim host As New ElementHost()
            host.Dock = System.Windows.Forms.DockStyle.Fill
            host.Child = _control

            _palette.Add("Données objet", host)

            ' Attacher les gestionnaires d'événements ZWCAD
            OE_OD_HookDocumentEvents()
            OE_OD_HookSelectionEvents()
        End If
        _palette.Visible = True
        ' Re-hook events in case the document was not available at load time
        OE_OD_HookDocumentEvents()
        OE_OD_HookSelectionEvents()
    End Sub

    Private Sub OE_OD_HookDocumentEvents()
        If _docEventsHooked Then Return
        AddHandler ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.DocumentActivated,
            AddressOf OE_OD_OnDocumentActivated
        AddHandler ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.DocumentToBeDestroyed,
            AddressOf OE_OD_OnDocumentToBeDestroyed
        _docEventsHooked = True
    End Sub

    Private Sub OE_OD_HookSelectionEvents()
        Dim doc = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' With no active document the old handlers are removed and the palette is emptied, so
        ' stale data is never left on screen.
        If doc Is Nothing Then
            OE_OD_UnhookSelectionEvents()
            OE_OD_ClearPalette()
            Return
        End If
        ' Returning here avoids attaching the handlers twice to the same editor, which would run
        ' every refresh twice; a different document is unhooked from the previous one first.
        If _eventsHooked AndAlso _hookedDoc Is doc Then Return
        OE_OD_UnhookSelectionEvents()
        AddHandler doc.Editor.SelectionAdded, AddressOf OE_OD_OnSelectionAdded
        AddHandler doc.Editor.SelectionRemoved, AddressOf OE_OD_OnSelectionRemoved
        AddHandler doc.Editor.PointMonitor, AddressOf OE_OD_OnPointMonitor

        _hookedDoc = doc
        _eventsHooked = True
    End Sub

    ' ZWCAD-friendly selection monitoring:
    ' refresh palette only if current implied selection becomes empty
    ' (PointMonitor fires very frequently).
    Private Sub OE_OD_OnPointMonitor(sender As Object, e As PointMonitorEventArgs)
        Try
            If _control Is Nothing Then Return
            Dim doc = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then
                OE_OD_ClearSelectionAndPalette()
                Return
            End If

            ' Any status other than OK, or a selection set with zero ids, counts as an empty
            ' selection.
            Dim res = doc.Editor.SelectImplied()
            Dim hasSelection = (res.Status = PromptStatus.OK AndAlso res.Value IsNot Nothing AndAlso res.Value.GetObjectIds().Length > 0)

            If Not hasSelection Then
                OE_OD_ClearSelectionAndPalette()
            End If
        Catch
            ' Ne pas interrompre l'utilisation de ZWCAD en cas d'erreur
        End Try
    End Sub

    Private Sub OE_OD_UnhookSelectionEvents()
        ' When the flag is not set, only the document reference is reset, because there are no
        ' handlers to remove.
        If Not _eventsHooked Then
            _hookedDoc = Nothing
            Return
        End If
        If _hookedDoc Is Nothing Then
            _eventsHooked = False
            Return
        End If
        Try
            ' RemoveHandler matches the same AddressOf targets used in OE_OD_HookSelectionEvents,
            ' so exactly those subscriptions are removed.
            RemoveHandler _hookedDoc.Editor.SelectionAdded, AddressOf OE_OD_OnSelectionAdded
            RemoveHandler _hookedDoc.Editor.SelectionRemoved, AddressOf OE_OD_OnSelectionRemoved
            RemoveHandler _hookedDoc.Editor.PointMonitor, AddressOf OE_OD_OnPointMonitor
        Catch
            ' Ne pas interrompre l'utilisation de ZWCAD en cas d'erreur lors du déraccrochage des événements
        End Try
        _hookedDoc = Nothing
        _eventsHooked = False
    End Sub

    ''' <summary>
    ''' Switching drawings empties the palette, then moves the selection handlers onto the newly
    ''' active document.
    ''' </summary>
    Private Sub OE_OD_OnDocumentActivated(sender As Object, e As DocumentCollectionEventArgs)
        OE_OD_ClearPalette()
        OE_OD_HookSelectionEvents()
    End Sub

    Private Sub OE_OD_OnDocumentToBeDestroyed(sender As Object, e As DocumentCollectionEventArgs)
        ' Handlers are removed only when the document being destroyed is the one that holds them.
        If _hookedDoc IsNot Nothing AndAlso e.Document Is _hookedDoc Then
            OE_OD_UnhookSelectionEvents()
        End If
        OE_OD_ClearPalette()
    End Sub

    ''' <summary>
    ''' Exceptions are swallowed so that clearing the display never interrupts the editor event that
    ''' triggered it.
    ''' </summary>
    Private Sub OE_OD_ClearPalette()
        Try
            If _control IsNot Nothing Then
                _control.ClearObjectData()
            End If
        Catch
        End Try
    End Sub

    Private Sub OE_OD_ClearSelectionAndPalette()
        _selectedIds.Clear()
        OE_OD_ClearPalette()
    End Sub

    ' Utilise la liste de sélection interne (incrémentale), sans re-interroger ZWCAD de manière destructive

    Private Sub OE_OD_OnSelectionRemoved(sender As Object, e As SelectionRemovedEventArgs)
        Try
            If _control Is Nothing Then Return
            ' Retire les objets de la liste de sélection interne
            Dim removedIds = e.RemovedObjects.GetObjectIds()
            If removedIds IsNot Nothing Then
                For Each id As ObjectId In removedIds
                    ' RemoveAll takes out every matching entry, although the Contains check in
                    ' OE_OD_OnSelectionAdded keeps at most one.
                    _selectedIds.RemoveAll(Function(x) x = id)
                Next
            End If

            ' Si plus rien n'est sélectionné, vide la palette

            If _selectedIds.Count = 0 Then
                OE_OD_ClearPalette()
            Else
                ' The remaining ids are reloaded, so the palette shows the merged values of
                ' whatever is still selected.
                OE_OD_RefreshPaletteFromIds(_selectedIds.ToArray())
            End If
        Catch
            ' On any failure the internal list is dropped as well, so it cannot drift away from
            ' the real selection.
            OE_OD_ClearSelectionAndPalette()
        End Try
    End Sub

    Private Sub OE_OD_OnSelectionAdded(sender As Object, e As SelectionAddedEventArgs)
        Try
            If _control Is Nothing Then Return
            Dim doc = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Return

            Dim addedIds = e.AddedObjects.GetObjectIds()
            If addedIds Is Nothing OrElse addedIds.Length = 0 Then Return

            ' Ajoute à la liste de sélection interne les nouveaux objets
            For Each id As ObjectId In addedIds
                ' The Contains check keeps the list duplicate-free: adding A, then A and B, gives
                ' [A, B].
                If Not _selectedIds.Contains(id) Then _selectedIds.Add(id)
            Next

            ' Met à jour l'affichage en fonction de la liste de sélection interne
            OE_OD_RefreshPaletteFromIds(_selectedIds.ToArray())
        Catch ex As System.Exception
            ' Nested Try so that reporting the error can never throw out of the editor event
            ' handler.
            Try
                Dim doc = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                If doc IsNot Nothing Then
                    doc.Editor.WriteMessage(vbLf & "Erreur palette OD : " & ex.Message)
                End If
            Catch
            End Try
        End Try
    End Sub
    Private Sub OE_OD_RefreshPaletteFromIds(ids As ObjectId())
        ' The control appends table blocks, so it is cleared first; each refresh then replaces the
        ' display instead of adding to it.
        OE_OD_ClearPalette()
        If ids Is Nothing OrElse ids.Length = 0 Then Return
        If ids.Length = 1 Then
            OE_OD_LoadSingleSelection(ids(0))
        Else
            OE_OD_LoadMultiSelection(ids)
        End If
    End Sub

    Private Sub OE_OD_LoadSingleSelection(entId As ObjectId)
        ' ✅ Définit l'entité courante
        _control.SetCurrentEntities(New ObjectId() {entId})
        ' Tables are read one at a time, and a table whose record is empty or Nothing is skipped
        ' rather than shown.
        Dim tables As List(Of String) = OE_OD_GetTablesFromEntity(entId)
        If tables Is Nothing OrElse tables.Count = 0 Then Return
        For Each tableName In tables
            Dim values As Dictionary(Of String, Object) = OE_OD_ReadRecordFromEntity(entId, tableName)
            If values IsNot Nothing AndAlso values.Count > 0 Then
                _control.LoadObjectData(tableName, values)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first entity serves as the reference. Every other entity must have the same tables and,
    ''' per table, the same field names; any mismatch, or an entity with no tables or an empty
    ''' record, empties the palette. A field whose values differ becomes "*": for example Type "A"
    ''' on the first entity and "B" on the second shows "*".
    ''' </summary>
    Private Sub OE_OD_LoadMultiSelection(ids As ObjectId())
        Dim tableNames As List(Of String) = Nothing
        Dim tableValues As New Dictionary(Of String, Dictionary(Of String, Object))()

        ' Collecte les noms de tables et les valeurs de champs pour toutes les entités sélectionnées
        For Each entId In ids
            Dim names As List(Of String) = OE_OD_GetTablesFromEntity(entId)
            If names Is Nothing OrElse names.Count = 0 Then
                OE_OD_ClearPalette()
                Return
            End If

            ' Sorting lets OE_OD_SameTableList compare position by position, so {"B","A"} and
            ' {"A","B"} match.
            names.Sort()
            If tableNames Is Nothing Then
                ' Mémorise les noms de la première entité
                tableNames = New List(Of String)(names)
                ' Initialise les valeurs à partir des données de la première entité
                For Each tableName In tableNames
                    Dim values As Dictionary(Of String, Object) = OE_OD_ReadRecordFromEntity(entId, tableName)
                    If values Is Nothing OrElse values.Count = 0 Then
                        OE_OD_ClearPalette()
                        Return
                    End If
                    ' Values are copied into a new dictionary owned here, so writing "*" changes
                    ' only this merged copy.
                    tableValues(tableName) = New Dictionary(Of String, Object)()
                    For Each kvp In values
                        tableValues(tableName)(kvp.Key) = kvp.Value
                    Next
                Next
            Else
                If Not OE_OD_SameTableList(tableNames, names) Then
                    OE_OD_ClearPalette()
                    Return
                End If

                ' Compare les données de la table et du champ par rapport à la référence ; indique une valeur non définie avec *
                For Each tableName In tableNames
                    Dim values As Dictionary(Of String, Object) = OE_OD_ReadRecordFromEntity(entId, tableName)
                    If values Is Nothing OrElse values.Count = 0 Then
                        OE_OD_ClearPalette()
                        Return
                    End If
                    If Not OE_OD_SameFieldList(tableValues(tableName), values) Then
                        OE_OD_ClearPalette()
                        Return
                    End If

                    ' The keys are taken as a snapshot with ToList because the loop assigns into
                    ' the same dictionary.
                    For Each fieldName As String In tableValues(tableName).Keys.ToList()
                        ' values belongs to the entity being compared, while tableValues holds the
                        ' merged result built so far.
                        Dim refValue = values(fieldName)
                        Dim currentValue = tableValues(tableName)(fieldName)
                        ' Once a field has become "*" it stays "*" for the rest of the entities.
                        If currentValue IsNot Nothing AndAlso currentValue.ToString() = "*" Then
                            Continue For
                        End If
                        If Not OE_OD_ValueEquals(currentValue, refValue) Then
                            tableValues(tableName)(fieldName) = "*"
                        End If
                    Next
                Next
            End If
        Next

        If tableNames Is Nothing OrElse tableNames.Count = 0 Then
            OE_OD_ClearPalette()
            Return
        End If

        ' The entities are set only after all of them agree, so edits made in the control are
        ' written to every selected id.
        _control.SetCurrentEntities(ids)
        For Each tableName In tableNames
            _control.LoadObjectData(tableName, tableValues(tableName))
        Next
    End Sub
    Private Function OE_OD_SameTableList(refTables As List(Of String), tableNames As List(Of String)) As Boolean
        If refTables Is Nothing OrElse tableNames Is Nothing Then Return False
        If refTables.Count <> tableNames.Count Then Return False
        For i = 0 To refTables.Count - 1
            ' Compared position by position and ignoring case: "Parcel" matches "PARCEL".
            If Not String.Equals(refTables(i), tableNames(i), StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function OE_OD_SameFieldList(refValues As Dictionary(Of String, Object), values As Dictionary(Of String, Object)) As Boolean
        If refValues Is Nothing OrElse values Is Nothing Then Return False
        ' Equal counts plus every reference key being present means the two dictionaries hold the
        ' same set of field names.
        If refValues.Count <> values.Count Then Return False
        For Each fieldName In refValues.Keys
            If Not values.ContainsKey(fieldName) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function OE_OD_ValueEquals(value1 As Object, value2 As Object) As Boolean
        If value1 Is Nothing AndAlso value2 Is Nothing Then Return True
        If value1 Is Nothing OrElse value2 Is Nothing Then Return False
        ' Values are compared through ToString with ordinal rules, so Integer 1 and the string "1"
        ' count as equal; Nothing equals only Nothing.
        Return String.Equals(value1.ToString(), value2.ToString(), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Shows the palette first so that _control exists, then appends one table block without
    ''' clearing what is already displayed.
    ''' </summary>
    Public Sub OE_OD_LoadObjectDataInPalette(tableName As String, values As Dictionary(Of String, Object))
        OE_OD_ShowPalette()
        If _control IsNot Nothing Then
            _control.LoadObjectData(tableName, values)
        End If
    End Sub
End Module
