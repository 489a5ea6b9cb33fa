' Reads and changes the layer table of the active drawing: it lists layer names, creates a layer,
' makes one current, isolates layers by exact name or VB Like pattern by thawing the matches and
' freezing the rest, and moves an entity onto a layer. Each routine fetches MdiActiveDocument
' itself and opens its own transaction. CalqueCourant, which many of the others call, starts its
' transaction while the caller's is still open and creates the layer through CalqueCreer when it
' is missing. A second group works through the database's LayerStateManager: it saves and exports
' a named state to a .las file, imports and restores one, and provides two prompt-driven routines.
' Those routines offer the names of the OE_*.las files in a fixed folder, remember the choice in
' an option store, then either export, or import and restore. Most failures are caught and only
' printed to the debug output, so callers see no exception.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Colors
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.DatabaseServices


''' <summary>
''' As a Module, every routine here is shared and called without an instance, and no module-level
''' field carries state between calls.
''' </summary>
Module OE_Calques_F

    ''' <summary>
    ''' Plain holder for one layer's settings, with public fields and no behaviour; the routines
    ''' below pass layer state around as lists of strings rather than through this class.
    ''' </summary>
    Public Class OELayerState
        Public IsCurrent As Boolean
        Public Nom As String
        Public IsOn As Boolean
        Public Freeze As Boolean
        Public Locked As Boolean
        Public ColorIndex As Integer
        Public Transparency As Integer
        Public NewVPFreeze As Boolean
    End Class

    ''' <summary>
    ''' Returns all layer names as a sorted String array; with no As clause the declared return type
    ''' is Object. The transaction is only read from and is disposed without Commit, which discards
    ''' nothing.
    ''' </summary>
    Public Function ListerCalques()
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument

        Dim db = acDoc.Database
        Dim maVariable() As String
        Using lTrans = db.TransactionManager.StartTransaction()
            Dim lymTbl As LayerTable
            lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
            Dim i As Integer = 0
            For Each ObjID As ObjectId In lymTbl
                ' ReDim Preserve grows the array by one slot per record, copying it each time; i
                ' always equals the number of names stored so far.
                ReDim Preserve maVariable(i)
                Dim lymTblRc As LayerTableRecord
                lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForRead)
                maVariable(i) = lymTblRc.Name
                i += 1
            Next
        End Using
        ' Array.Sort on strings uses the default culture-aware comparer, so under a typical
        ' culture "a1" sorts before "B2" even though "B" has the lower character code.
        Array.Sort(maVariable)
        Return maVariable

    End Function


    ''' <summary>
    ''' Same walk as ListerCalques, but the result is a List(Of String) in the layer table's own
    ''' order, unsorted. Returning inside the Using disposes the transaction uncommitted, which
    ''' loses nothing because records are only read.
    ''' </summary>
    Public Function ListerCalquesToLIst() As List(Of String)
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim CalquesList As New List(Of String)
        Dim db = acDoc.Database

        Using lTrans = db.TransactionManager.StartTransaction()
            Dim lymTbl As LayerTable
            lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
            For Each ObjID As ObjectId In lymTbl
                Dim lymTblRc As LayerTableRecord
                lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForRead)
                CalquesList.Add(lymTblRc.Name)

            Next
            Return CalquesList
        End Using

    End Function


    ''' <summary>
    ''' Unlocks every layer and tries to freeze it, then commits all the changes in one transaction
    ''' at the end.
    ''' </summary>
    Public Sub GelerTousLesCalques()
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database
        Using lTrans = db.TransactionManager.StartTransaction
            Dim lymTbl As LayerTable
            lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForWrite)
            For Each ObjID As ObjectId In lymTbl
                Dim lymTblRc As LayerTableRecord
                lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                ' The unlock is applied before the freeze attempt and is kept even when freezing
                ' that layer throws, because the Catch below only logs and the loop goes on.
                lymTblRc.IsLocked = False
                Debug.Print(lymTblRc.IsLocked.ToString)
                Try
                    ' An exception from this setter, for a layer that cannot be frozen, is
                    ' confined to that one layer, so the remaining layers are still processed and
                    ' the Commit still runs.
                    lymTblRc.IsFrozen = True
                Catch ex As Exception
                    Debug.Print(lymTblRc.Name + " : non gelé")
                End Try
            Next
            lTrans.Commit()
        End Using
    End Sub

    Public Sub CalqueCreer(NomCalque As String)
        '  FONCTION : Créé un calque
        '  ARGUMENTS : Nom du calque
        '  RETOUR : rien


        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database

        'Vérifions 
        If NomCalque <> "" Then

            ' Started the transaction
            Try
                Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                    ' Open the Layer table for read
                    Dim lymTbl As LayerTable
                    lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                    'verif existence
                    If Not lymTbl.Has(NomCalque) Then
                        Using lymTblRc As New LayerTableRecord
                            lymTblRc.Name = NomCalque
                            ' New layers get ACI colour 3. A layer that already has this name is
                            ' skipped entirely, so it keeps its own colour.
                            lymTblRc.Color = Color.FromColorIndex(ColorMethod.ByAci, 3)
                            ' The table was opened for read and is upgraded to write only here,
                            ' when a record is actually about to be added.
                            lymTbl.UpgradeOpen()
                            lymTbl.Add(lymTblRc)
                            ' Hands the new record to the transaction so it is committed with it.
                            ' Commit sits inside the If, so when the name already exists the
                            ' transaction ends uncommitted and nothing has changed.
                            lTrans.AddNewlyCreatedDBObject(lymTblRc, True)
                            lTrans.Commit()
                        End Using
                    End If
                End Using

            Catch ex As Exception
                ' A failure, such as a name the layer table rejects, is only printed; the caller
                ' gets no signal and no layer is created.
                Debug.Print(ex.ToString)
            End Try
        End If
    End Sub

    Public Sub CalqueCourant(NomCalque As String)
        '  FONCTION : Rendre un calque courant dans le dessin
        '  ARGUMENTS : Nom du calque
        '  RETOUR : rien


        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' A Nothing name is filtered out by the test below without error: VB compares Nothing as
        ' "", so Nothing <> "" is False, and evaluating both sides of And is harmless.
        Dim db = acDoc.Database

        'Vérifions 
        If Not IsNothing(NomCalque) And NomCalque <> "" Then

            ' Start the transaction
            Try
                Dim lymTblRc As LayerTableRecord
                Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                    Dim lymTbl As LayerTable
                    lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)

                    ' On regarde si le calque choisit existe
                    If lymTbl.Has(NomCalque) Then
                        ' ObjectId.GetObject opens the record for write through the top
                        ' transaction, which is the one started just above.
                        lymTblRc = lymTbl.Item(NomCalque).GetObject(OpenMode.ForWrite)
                        ' The layer is thawed before it becomes current, so this routine never
                        ' leaves a current layer frozen.
                        If lymTblRc.IsFrozen Then lymTblRc.IsFrozen = False
                        db.Clayer = lymTbl.Item(NomCalque)
                        lymTblRc = Nothing
                    Else
                        'le calque n'existe pas, il faut le créer, puis le mettre courant
                        CalqueCreer(NomCalque)
                        ' CalqueCreer runs its own transaction. The table opened here is then
                        ' checked again, and the routine calls itself only if the layer now
                        ' exists; that second call takes the first branch. If creation failed, for
                        ' example on a rejected name, there is no recursion and so no endless
                        ' loop.
                        If lymTbl.Has(NomCalque) Then CalqueCourant(NomCalque)
                    End If
                    ' The transactions of CalqueCreer and of the recursive call were started while
                    ' this one was open, so this Commit is what finalises their work together with
                    ' the thaw.
                    lTrans.Commit()
                End Using
            Catch ex As Exception
                Debug.Print(ex.ToString)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Isolates layers by exact name. The untyped arguments are cut with Split, so "A;B" with ";"
    ''' gives {"A","B"}, and a trailing separator adds an empty name that matches no layer.
    ''' </summary>
    Public Sub IsoCalqueListe(ListeDeNomDecalques, separateur)
        '  FONCTION : Isolation calque à partir dune liste
        '  ARGUMENTS : Liste de noms de calques séparés par un symbole (;)
        '  RETOUR : rien

        Dim FilterArray() As String = Split(ListeDeNomDecalques, separateur)

        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database

        Try
            ' Started the transaction
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim lymTbl As LayerTable
                lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                ' Each listed name gets its own pass over the whole table. That pass freezes every
                ' layer whose name is not in the list. The comparison is exact and, under the
                ' default Option Compare Binary, case-sensitive.
                For t As Integer = 0 To UBound(FilterArray)
                    For Each ObjID As ObjectId In lymTbl
                        ' Open the Layer table record for write 
                        Dim lymTblRc As LayerTableRecord
                        lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                        ' This runs for every record in every pass and makes the first listed name
                        ' current, creating it if it is missing, before the record is judged. That
                        ' way the layer frozen below is never the current one. When the branch
                        ' below makes FilterArray(t) current, the next record's call switches back
                        ' to the first name.
                        CalqueCourant(FilterArray(0).ToString)
                        ' Example with layers 0, A, B, C and the list "A;B": pass t=0 thaws A,
                        ' freezes 0 and C, and leaves B untouched because IndexOf finds it in the
                        ' list. Pass t=1 thaws B and freezes 0 and C again. Listed names that are
                        ' absent from the drawing are simply never matched.
                        If lymTblRc.Name.ToString = FilterArray(t).ToString Then
                            lymTblRc.IsFrozen = False
                            CalqueCourant(FilterArray(t).ToString)

                        ElseIf Array.IndexOf(FilterArray, lymTblRc.Name.ToString) < 0 Then
                            lymTblRc.IsFrozen = True
                        End If
                    Next

                Next
                lTrans.Commit()
            End Using

        Catch ex As Exception
            ' An exception anywhere in the passes leaves the transaction uncommitted, so the
            ' freezes and thaws made to records here are discarded.
            Debug.Print(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Same isolation, but each entry is a VB Like pattern (*, ?, #, [ ]), matched case-sensitively
    ''' under Option Compare Binary: "MUR*;P?" keeps "MUR_EXT" and "P1" thawed but not "mur_ext". A
    ''' first pass thaws and records each matching layer; a second pass freezes every layer not
    ''' recorded.
    ''' </summary>
    Public Sub IsoCalqueFiltres(ListeDeFiltres, separateur)
        '  FONCTION : Isolation calque à partir dune liste de filtres
        '  ARGUMENTS : Liste de filtres séparés par un symbole (;)
        '  RETOUR : rien

        Dim FilterArray() As String = Split(ListeDeFiltres, separateur)

        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database

        ' Started the transaction
        Try
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim lymTbl As LayerTable
                lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                Dim maVariable() As Object
                Dim i As Integer = 0
                For Each ObjID As ObjectId In lymTbl
                    ' Open the Layer table record for write 
                    Dim lymTblRc As LayerTableRecord
                    lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    For t As Integer = 0 To UBound(FilterArray)

                        If lymTblRc.Name.ToString Like FilterArray(t) Then
                            ' maVariable grows only on a match, so a layer matching two patterns
                            ' is stored twice, which only lengthens the search below.
                            ReDim Preserve maVariable(i)
                            Try
                                lymTblRc.IsFrozen = False
                                ' Each match becomes current in turn, leaving the last matching
                                ' layer in table order current, so the second pass never has to
                                ' freeze the current layer.
                                CalqueCourant(lymTblRc.Name)
                                maVariable(i) = lymTblRc.Name.ToString
                                i += 1
                            Catch ex As Exception
                                Debug.Print(ex.ToString)
                            End Try

                        End If
                    Next
                Next

                For Each ObjID As ObjectId In lymTbl
                    ' Open the Layer table record for write 
                    Dim lymTblRc As LayerTableRecord

                    lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    Dim present As Boolean = False
                    ' When no layer matched, maVariable is still Nothing and UBound throws here.
                    ' The outer Catch prints it and the transaction ends uncommitted, so no layer
                    ' is frozen.
                    For f As Integer = 0 To UBound(maVariable)
                        If lymTblRc.Name.ToString = maVariable(f) Then
                            present = True
                        End If
                    Next
                    If Not present Then
                        Try
                            ' This Try is per layer: a layer that refuses to freeze is logged and
                            ' skipped without aborting the others.
                            lymTblRc.IsFrozen = True
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                        End Try
                    End If
                Next
                lTrans.Commit()

            End Using
        Catch ex As Exception

            Debug.Print(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Isolates the layers matching a single Like pattern, using the same two-pass scheme of
    ''' recording matches and then freezing everything else.
    ''' </summary>
    Public Sub IsoCalqueFiltre(Filtre)
        '  FONCTION : Isoler des calques
        '  ARGUMENTS : Filtre que l'on veut appliquer
        '  RETOUR : rien

        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database

        ' Started the transaction
        Try
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim lymTbl As LayerTable
                lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                Dim maVariable() As Object
                Dim i As Integer = 0
                For Each ObjID As ObjectId In lymTbl
                    ' Open the Layer table record for write 
                    Dim lymTblRc As LayerTableRecord
                    lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    ' The array grows on every record, match or not, so it always has at least one
                    ' slot. Example with layers 0, A, B and the pattern "A*": the array ends as
                    ' {"A", Nothing}, since slot 0 is filled at A and slot 1 is added at B but
                    ' left empty.
                    ReDim Preserve maVariable(i)

                    If lymTblRc.Name.ToString Like Filtre Then

                        Try
                            lymTblRc.IsFrozen = False
                            CalqueCourant(lymTblRc.Name)
                            maVariable(i) = lymTblRc.Name.ToString
                            i += 1
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                        End Try

                    End If


                Next

                For Each ObjID As ObjectId In lymTbl
                    ' Open the Layer table record for write 
                    Dim lymTblRc As LayerTableRecord

                    lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    Dim present As Boolean = False
                    For f As Integer = 0 To UBound(maVariable)
                        ' Empty slots hold Nothing, which the late-bound = treats as "", so they
                        ' match no named layer. With no match at all UBound still succeeds, and
                        ' every layer is sent to be frozen.
                        If lymTblRc.Name.ToString = maVariable(f) Then
                            present = True
                        End If
                    Next
                    If Not present Then
                        Try
                            lymTblRc.IsFrozen = True
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                        End Try
                    End If
                Next
                lTrans.Commit()

            End Using
        Catch ex As Exception

            Debug.Print(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Same two-pass isolation as IsoCalqueFiltre, but with an exact, case-sensitive name
    ''' comparison instead of a pattern, so at most one layer stays thawed.
    ''' </summary>
    Public Sub IsoCalqueUnique(Filtre)
        '  FONCTION : Isoler un calque unique
        '  ARGUMENTS : Filtre que l'on veut appliquer
        '  RETOUR : rien


        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database

        ' Started the transaction
        Try
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim lymTbl As LayerTable
                lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                Dim maVariable() As Object
                Dim i As Integer = 0
                For Each ObjID As ObjectId In lymTbl
                    ' Open the Layer table record for write 
                    Dim lymTblRc As LayerTableRecord
                    lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    ReDim Preserve maVariable(i)

                    ' Filtre is untyped. If it is Nothing, Filtre.ToString throws on the first
                    ' record, and the outer Catch prints that before anything is committed.
                    If lymTblRc.Name.ToString = Filtre.ToString Then

                        Try
                            lymTblRc.IsFrozen = False
                            CalqueCourant(lymTblRc.Name)
                            maVariable(i) = lymTblRc.Name.ToString
                            i += 1
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                        End Try

                    End If


                Next

                For Each ObjID As ObjectId In lymTbl
                    ' Open the Layer table record for write 
                    Dim lymTblRc As LayerTableRecord

                    lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    Dim present As Boolean = False
                    For f As Integer = 0 To UBound(maVariable)
                        If lymTblRc.Name.ToString = maVariable(f) Then
                            present = True
                        End If
                    Next
                    If Not present Then
                        Try
                            lymTblRc.IsFrozen = True
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                        End Try
                    End If
                Next
                lTrans.Commit()

            End Using
        Catch ex As Exception

            Debug.Print(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Exact-name version of IsoCalqueFiltres: each split name is compared with =, and matches are
    ''' thawed, made current and recorded before everything else is frozen. Unlike IsoCalqueListe,
    ''' no name is made current up front; the last matching layer in table order ends up current.
    ''' </summary>
    Public Sub IsoCalqueListeFiltre(ListeDeFiltres, separateur)
        '  FONCTION : Isolation calque à partir dune liste
        '  ARGUMENTS : Liste de noms de calques séparés par un symbole (;)
        '  RETOUR : rien

        Dim FilterArray() As String = Split(ListeDeFiltres, separateur)

        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database

        Try
            ' Started the transaction
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim lymTbl As LayerTable
                lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                Dim maVariable() As Object
                Dim i As Integer = 0
                For Each ObjID As ObjectId In lymTbl
                    ' Open the Layer table record for write 
                    Dim lymTblRc As LayerTableRecord
                    lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    For t As Integer = 0 To UBound(FilterArray)
                        If lymTblRc.Name.ToString = FilterArray(t).ToString Then
                            '   tableau a créer
                            ReDim Preserve maVariable(i)
                            Try
                                lymTblRc.IsFrozen = False
                                CalqueCourant(lymTblRc.Name)
                                maVariable(i) = lymTblRc.Name.ToString
                                i += 1
                            Catch ex As Exception
                                Debug.Print(ex.ToString)
                            End Try

                        End If
                    Next
                Next

                For Each ObjID As ObjectId In lymTbl
                    ' Open the Layer table record for write 
                    Dim lymTblRc As LayerTableRecord

                    lymTblRc = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    Dim present As Boolean = False
                    For f As Integer = 0 To UBound(maVariable)
                        If lymTblRc.Name.ToString = maVariable(f) Then
                            present = True
                        End If
                    Next
                    If Not present Then
                        Try
                            lymTblRc.IsFrozen = True
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                        End Try
                    End If
                Next
                lTrans.Commit()

            End Using

        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Moves one entity onto the named layer. Declared without As, it returns Nothing whatever
    ''' happens, and any failure is swallowed.
    ''' </summary>
    Public Function AppliquerCalque(NomCalque As String, LObjectID As ObjectId)
        '  FONCTION : modifier l'aspect d'un ObjetID renvoi ObjetID
        '  ARGUMENTS : NomCalque, ObjectID(à traiter)
        '  RETOUR : rien
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database
        Try
            ' Changer le calque couant
            CalqueCourant(NomCalque)

            ' CalqueCourant runs first, in its own transaction, so the layer exists (it is created
            ' if missing) before Ent.Layer is assigned. As a side effect that layer is left
            ' current.
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim Ent As Entity
                ' With late binding, assigning a non-Entity object here throws an
                ' InvalidCastException. The Catch swallows it, and the object keeps its layer.
                Ent = lTrans.GetObject(LObjectID, OpenMode.ForWrite)
                Ent.Layer = NomCalque
                lTrans.Commit()
            End Using
        Catch ex As Exception
            'erreur
            Debug.Print("")
        End Try
    End Function

    ''' <summary>
    ''' Applies a layer state given as strings: index 0 is the status, 1 the name, 2 an on flag, 3
    ''' frozen, 4 locked, 5 plottable. Example: {"kCurrent","MUR","True","False","False","True"}
    ''' makes MUR current, on, thawed, unlocked and plottable.
    ''' </summary>
    Public Function CalqueAppliquerEtatChaine(ListeParam As List(Of String))
        '  FONCTION : applique état du calque
        '  ARGUMENTS : list (caractéristiques du calque)
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database
        ' CalqueExistsID yields ObjectId.Null, the structure's default value, when no layer has
        ' that name.
        Dim CObjectID = CalqueExistsID(ListeParam(1))
        If Not IsNothing(CObjectID) Then
            Try
                ' Open the transaction
                Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                    Dim elt As LayerTableRecord
                    elt = lTrans.GetObject(CObjectID, OpenMode.ForWrite)
                    ' For "kCurrent" the layer is thawed and made current first. The frozen flag
                    ' from index 3 is applied afterwards, on top of that.
                    If ListeParam(0) = "kCurrent" Then
                        elt.IsFrozen = False
                        CalqueCourant(ListeParam(1))
                    End If
                    ' Index 2 is read as an "on" flag: "True" gives IsOff = False, so the layer is
                    ' shown.
                    elt.IsOff = (Not (Convert.ToBoolean(ListeParam(2).ToLower)))
                    ' Convert.ToBoolean accepts only "true" or "false" text; anything else, such
                    ' as "1", throws a FormatException. The Catch below takes it, and nothing from
                    ' this call is committed.
                    elt.IsFrozen = (Convert.ToBoolean(ListeParam(3).ToLower))
                    elt.IsLocked = (Convert.ToBoolean(ListeParam(4).ToLower))
                    elt.IsPlottable = (Convert.ToBoolean(ListeParam(5).ToLower))
                    lTrans.Commit()
                End Using
            Catch ex As Exception
                Debug.Print("")
            End Try
        End If

    End Function

    ''' <summary>
    ''' Linear scan comparing each layer name with = under Option Compare Binary, so "Mur" does not
    ''' find "MUR".
    ''' </summary>
    Public Function CalqueExists(Nom As String) As Boolean
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database
        Try
            ' Open the transaction
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim lymTbl As LayerTable
                lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                For Each ObjID As ObjectId In lymTbl
                    Dim lymTblRc As LayerTableRecord = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    If lymTblRc.Name = Nom Then
                        Return True
                    End If
                Next
            End Using
            ' This is reached only when no name matched. An exception instead falls out of the
            ' Catch to the end of the function, which returns Boolean's default, False.
            Return False
        Catch ex As Exception
            Debug.Print("")
        End Try
    End Function

    ''' <summary>
    ''' Same scan as CalqueExists, but it returns the matching record's ObjectId.
    ''' </summary>
    Public Function CalqueExistsID(Nom As String) As ObjectId
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database
        Try
            ' Open the transaction
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim lymTbl As LayerTable
                lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                For Each ObjID As ObjectId In lymTbl
                    Dim lymTblRc As LayerTableRecord = lTrans.GetObject(ObjID, OpenMode.ForWrite)
                    If lymTblRc.Name = Nom Then
                        Return ObjID
                    End If
                Next
            End Using
            ' Returning Nothing for an ObjectId gives its default value, ObjectId.Null; the Catch
            ' path also ends with that default.
            Return Nothing
        Catch ex As Exception
            Debug.Print("")
        End Try
    End Function

    Public Function CalqueRecord() As Boolean
        Dim Chemin = "C:\Wellevio\_res\tab\LSLoadLsRec\LayersStates.xlsx"
        Dim mesNomsFeuilles As List(Of String)
        mesNomsFeuilles = OE_Epp_F.ListeNomFeuille(Chemin)

        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb = acDoc.Database
        Dim acDocEditor As Editor = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        Dim pWallKeywordOpts As New PromptKeywordOptions("")
        pWallKeywordOpts.Message = vbLf & vbLf & "Quelle Option ?"

        pWallKeywordOpts.Keywords.Add("Tout")
        pWallKeywordOpts.Keywords.Add("Selection")

    End Function


    ''' <summary>
    ''' Builds one list of eleven strings per layer and passes all of them to a workbook routine.
    ''' The order is: status, name, IsOff, IsFrozen, IsLocked, IsPlottable, colour index, three
    ''' fixed labels, then the new-viewport visibility default.
    ''' </summary>
    Function LayerStateRecord(CheminTableau As String, Feuille As String) As Boolean
        '  FONCTION : Enregistre un layer state dans un amas de listes
        '  RETOUR : un amas de liste et un booléen


        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db = acDoc.Database
        Dim MesCalques As New List(Of List(Of String))
        Try 'si pas de layers state
            ' Open the transaction
            Using lTrans As Transaction = db.TransactionManager.StartTransaction()
                Dim lymTbl As LayerTable
                lymTbl = lTrans.GetObject(db.LayerTableId, OpenMode.ForRead)
                For Each id As ObjectId In lymTbl
                    Dim dBpt As New List(Of String)
                    Dim lymTblRc As LayerTableRecord
                    lymTblRc = lTrans.GetObject(id, OpenMode.ForWrite)

                    Dim courant As Boolean = False
                    'verifier si calque en cours
                    If db.Clayer = lymTbl.Item(lymTblRc.Name) Then courant = True
                    Dim statut As String = Nothing
                    'verifier si calque utilisé
                    If lymTblRc.IsUsed Then statut = "kUsed"
                    ' The status is Nothing for a layer that is neither used nor current and
                    ' "kUsed" for a used one; "kCurrent" wins over "kUsed" because it is assigned
                    ' second.
                    If courant Then statut = "kCurrent"

                    dBpt.Add(statut)
                    dBpt.Add(lymTblRc.Name)
                    dBpt.Add(lymTblRc.IsOff.ToString)
                    dBpt.Add(lymTblRc.IsFrozen.ToString)
                    dBpt.Add(lymTblRc.IsLocked.ToString)
                    dBpt.Add(lymTblRc.IsPlottable.ToString)
                    ' ColorIndex is an Integer, which Add converts to decimal text under Option
                    ' Strict Off; for example, 3 becomes "3".
                    dBpt.Add(lymTblRc.Color.ColorIndex)
                    ' These three literal labels keep every list at eleven entries, which places
                    ' the viewport default at index 10.
                    dBpt.Add("LineType")
                    dBpt.Add("LineWeight")
                    dBpt.Add("Transparency")
                    dBpt.Add(lymTblRc.ViewportVisibilityDefault.ToString)
                    MesCalques.Add(dBpt)
                Next
            End Using
            ' The lists go, together with 0, to OE_Epp_F.ListeToTableauExistant, and its result is
            ' returned. If anything throws, the function falls through and returns False.
            Return OE_Epp_F.ListeToTableauExistant(0, CheminTableau, Feuille, MesCalques)
        Catch ex As Exception 'il n'y avait pas de layer state nommé
            Debug.Print("")
        End Try

    End Function


    ''' <summary>
    ''' Saves the current layer settings as the named state and exports it to Chemin, returning True
    ''' only if both steps complete without throwing.
    ''' </summary>
    Public Function LayerStateExport(Chemin As String, Nom As String) As Boolean
        '  FONCTION : sauvegarder un layer state
        '  ARGUMENTS : chemin ou l'enregistrer, nom du layer State Undefined
        '  RETOUR : vrai ou faux

        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb = acDoc.Database
        Dim lsMgr As LayerStateManager = acDoc.Database.LayerStateManager
        Dim Name As String = Nom
        ' The old file is deleted before the Try, so a later failure leaves no file at that path.
        If System.IO.File.Exists(Chemin) Then System.IO.File.Delete(Chemin)

        Try
            ' Either way the state is saved fresh from the drawing's current layers. An existing
            ' state with this name is deleted first so that the save replaces it.
            If Not lsMgr.HasLayerState(Name) Then


                lsMgr.SaveLayerState(Name, LayerStateMasks.[On] Or LayerStateMasks.Frozen Or LayerStateMasks.Locked Or LayerStateMasks.Plot Or LayerStateMasks.NewViewport Or LayerStateMasks.Color Or LayerStateMasks.LineType Or LayerStateMasks.LineWeight Or LayerStateMasks.CurrentViewport,
                                        ObjectId.Null)
            Else
                lsMgr.DeleteLayerState(Nom)
                lsMgr.SaveLayerState(Name, LayerStateMasks.[On] Or LayerStateMasks.Frozen Or LayerStateMasks.Locked Or LayerStateMasks.Plot Or LayerStateMasks.NewViewport Or LayerStateMasks.Color Or LayerStateMasks.LineType Or LayerStateMasks.LineWeight Or LayerStateMasks.CurrentViewport,
                                        ObjectId.Null)
            End If
            ' Writes the saved state to Chemin, which is now free because any earlier file was
            ' deleted above.
            lsMgr.ExportLayerState(Nom, Chemin)
            Return True
        Catch ex As Exception
            Debug.Print("")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the named state with the one read from a .las file. It returns True only when the
    ''' file exists and the import does not throw.
    ''' </summary>
    Function layerstateImport(chamin As String, nom As String) As Boolean
        '  FONCTION : import d'un layer state précédemment enregistré
        '  ARGUMENTS : chemin (fichier texte), nom du layer State
        '  RETOUR : un booléen

        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb = acDoc.Database
        Dim lsMgr As LayerStateManager = acDoc.Database.LayerStateManager
        Dim Name As String = nom


        Try 'si pas de layers state
            ' The state named nom is removed before the file is checked. A missing file therefore
            ' still leaves the drawing without that state, and the function returns False by
            ' falling through.
            If lsMgr.HasLayerState(nom) Then
                lsMgr.DeleteLayerState(nom)
            End If
            If System.IO.File.Exists(chamin) Then
                ' ImportLayerState takes only the path, so nom is used here only for the deletion
                ' above.
                lsMgr.ImportLayerState(chamin)
                Return True
            End If

        Catch ex As Exception 'il n'y avait pas de layer state nommé
            Debug.Print("")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Restores the named state with the same property mask used when saving, passing no viewport
    ''' id. An unknown name does nothing, and the function, declared without As, returns Nothing.
    ''' </summary>
    Function LayerStateRestore(nom)
        '  FONCTION : appliquer un layer state
        '  ARGUMENTS : nom du layer State

        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb = acDoc.Database
        Dim lsMgr As LayerStateManager = acDoc.Database.LayerStateManager

        If lsMgr.HasLayerState(nom) Then
            Try
                lsMgr.RestoreLayerState(nom, ObjectId.Null, 1, LayerStateMasks.[On] Or LayerStateMasks.Frozen Or LayerStateMasks.Locked Or LayerStateMasks.Plot Or LayerStateMasks.NewViewport Or LayerStateMasks.Color Or LayerStateMasks.LineType Or LayerStateMasks.LineWeight Or LayerStateMasks.CurrentViewport)
            Catch ex As Exception 'il n'y avait pas de layer state nommé
                Debug.Print("")
            End Try
        End If

    End Function


    ''' <summary>
    ''' Restores the named state against the given viewport by passing VP.ObjectId, where
    ''' LayerStateRestore passes ObjectId.Null.
    ''' </summary>
    Public Sub LayerStateRestoreViewPort(VP As Viewport, Nom As String)
        '  FONCTION : va isoler les calques d'une viewport en fonction d'un layer state
        '  ARGUMENTS : Une viewport et le Nom du layer state
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument

        Dim db = acDoc.Database
        Dim lsMgr As LayerStateManager = acDoc.Database.LayerStateManager
        If lsMgr.HasLayerState(Nom) Then
            Try
                Dim masque = lsMgr.GetLayerStateMask(Nom)
                Dim calques As System.Collections.ArrayList = lsMgr.GetLayerStateLayers(Nom, True)

                lsMgr.RestoreLayerState(Nom, VP.ObjectId, 1, LayerStateMasks.[On] Or LayerStateMasks.Frozen Or LayerStateMasks.Locked Or LayerStateMasks.Plot Or LayerStateMasks.NewViewport Or LayerStateMasks.Color Or LayerStateMasks.LineType Or LayerStateMasks.LineWeight Or LayerStateMasks.CurrentViewport)
            Catch ex As Exception 'il n'y avait pas de layer state nommé
                Debug.Print("")
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Asks which state to save: the keyword "Nouveau" or a name taken from an existing OE_*.las
    ''' file. Choosing "Nouveau" prompts for a new name. The chosen name is stored under the
    ''' "LayerStates" option and exported to OE_&lt;name&gt;.las in the same folder.
    ''' </summary>
    Public Function OELayerStateRecord() As Boolean
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument

        Dim LeDossier As String = "C:\Wellevio\_tmp\_las\LSRecLSLoad"
        Dim MonDossier As New System.IO.DirectoryInfo(LeDossier)
        ' Only files matching OE_*.las directly in the folder are offered. This listing sits
        ' before the Try, so a missing folder throws to the caller.
        Dim MesFichiersDllist2 As System.IO.FileSystemInfo() = (MonDossier.GetFileSystemInfos("OE_*.las", IO.SearchOption.TopDirectoryOnly))
        Dim KeySaved As String = OE_Base_de_registres_F.Bdr_LireOption("LayerStates")
        Try
            Dim liste As New List(Of String)
            For Each fich As System.IO.FileSystemInfo In MesFichiersDllist2
                Dim CheminFichier As String = fich.FullName.Replace(fich.Name, "")
                ' Replace removes every occurrence of each piece, so "OE_R1.las" becomes "R1".
                Dim monimage As String = fich.Name.Replace(".las", "")
                monimage = monimage.Replace("OE_", "")
                liste.Add(monimage)
            Next
            Dim maboite As New PromptKeywordOptions("")
            maboite.Message = vbLf & vbLf & "Quel Layer State ?"
            ' The local name "N" lets the user type N for "Nouveau"; each file name is then added
            ' below as its own global, local and display name.
            maboite.Keywords.Add("Nouveau", "N", "Nouveau")
            If liste.Count > 0 Then
                Dim cpt As Integer = 0
                For Each monelement In liste
                    maboite.Keywords.Add(monelement, monelement, monelement)
                Next
            End If
            ' The previously stored name becomes the default keyword. With nothing stored,
            ' "Nouveau" is the default.
            If KeySaved <> "" Then maboite.Keywords.Default = KeySaved Else maboite.Keywords.Default = "Nouveau"
            maboite.AllowNone = False
            Dim maReponse As PromptResult = acDoc.Editor.GetKeywords(maboite)
            ' A cancelled or failed prompt returns False, before any option is written or file is
            ' touched.
            If maReponse.Status <> PromptStatus.OK Then Return False
            Dim Nom As String
            If maReponse.StringResult = "Nouveau" Then
                Dim maDemande As New PromptStringOptions("Entrez nom sauvegarde, max 4 caratères :")
                maDemande.AllowSpaces = False
                Dim maReponseStr As PromptResult = acDoc.Editor.GetString(maDemande)
                If maReponseStr.Status <> PromptStatus.OK Then Return False
                Nom = maReponseStr.StringResult
            Else
                Nom = maReponse.StringResult
            End If
            OE_Base_de_registres_F.Bdr_EcrireOption("LayerStates", Nom)
            Dim Name As String = "OE_" + Nom + ".las"
            Dim Chemin As String = LeDossier + "\" + Name
            ' True is returned whatever LayerStateExport reported; only an exception in this block
            ' makes the function fall through to its default, False.
            Dim OK As Boolean = LayerStateExport(Chemin, Nom)
            Return True
        Catch ex As Exception
            Debug.Print("")
        End Try
    End Function

    ''' <summary>
    ''' Same prompt as OELayerStateRecord, but the chosen name is imported from its
    ''' OE_&lt;name&gt;.las file, restored, and the display regenerated.
    ''' </summary>
    Public Function OELayerStateLoad() As Boolean
        Dim ed As Editor = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim LeDossier As String = "C:\Wellevio\_tmp\_las\LSRecLSLoad"
        Dim MonDossier As New System.IO.DirectoryInfo(LeDossier)
        Dim MesFichiersDllist2 As System.IO.FileSystemInfo() = (MonDossier.GetFileSystemInfos("OE_*.las", IO.SearchOption.TopDirectoryOnly))
        Dim KeySaved As String = OE_Base_de_registres_F.Bdr_LireOption("LayerStates")
        Try
            Dim liste As New List(Of String)
            For Each fich As System.IO.FileSystemInfo In MesFichiersDllist2
                Dim CheminFichier As String = fich.FullName.Replace(fich.Name, "")
                Dim monimage As String = fich.Name.Replace(".las", "")
                monimage = monimage.Replace("OE_", "")
                liste.Add(monimage)


            Next
            Dim maboite As New PromptKeywordOptions("")
            maboite.Message = vbLf & vbLf & "Quel Layer State ?"
            maboite.Keywords.Add("Nouveau", "N", "Nouveau")
            If liste.Count > 0 Then
                Dim cpt As Integer = 0
                For Each monelement In liste
                    maboite.Keywords.Add(monelement, monelement, monelement)
                Next
            End If
            If KeySaved <> "" Then maboite.Keywords.Default = KeySaved Else maboite.Keywords.Default = "Nouveau"
            maboite.AllowNone = False
            Dim maReponse As PromptResult = acDoc.Editor.GetKeywords(maboite)
            If maReponse.Status <> PromptStatus.OK Then Return False
            ' This stores the raw keyword, which can be "Nouveau". The write at the end replaces
            ' it with the final name, so only a cancelled name prompt leaves "Nouveau" stored.
            OE_Base_de_registres_F.Bdr_EcrireOption("LayerStates", maReponse.StringResult)
            Dim Nom As String
            If maReponse.StringResult = "Nouveau" Then
                Dim maDemande As New PromptStringOptions("Entrez nom sauvegarde, max 4 caratères :")
                maDemande.AllowSpaces = False
                Dim maReponseStr As PromptResult = acDoc.Editor.GetString(maDemande)
                If maReponseStr.Status <> PromptStatus.OK Then Return False
                Nom = maReponseStr.StringResult
            Else
                Nom = maReponse.StringResult
            End If
            OE_Base_de_registres_F.Bdr_EcrireOption("LayerStates", Nom)
            Dim Name As String = "OE_" + Nom + ".las"
            Dim Chemin As String = LeDossier + "\" + Name
            ' If the user typed a new name with no matching file, the import only deletes any
            ' state with that name and returns False. LayerStateRestore then finds no state and
            ' changes nothing.
            Dim OK As Boolean = layerstateImport(Chemin, Nom)
            Dim RES = LayerStateRestore(Nom)

            ' Regen redraws the drawing so the restored on, freeze and colour settings appear on
            ' screen.
            ed.Regen()

            Return True

        Catch ex As Exception
            Debug.Print("")
        End Try

    End Function

End Module
