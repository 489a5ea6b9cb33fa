' Provides three commands that dump Object Data storage from the active drawing to the log. Each
' command reads inside one transaction and commits it after the read-only walk. OE_DUMP_DWG_DICTS
' starts at the named objects dictionary, while the other two ask the user to pick an entity
' first. The dumping itself is done by OE_OD_Debug's DumpDictionary, DumpResultBuffer and
' DumpDBObjectDeep, which receive the transaction and the editor.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Runtime

Namespace Global.CallaLix
Public Class OE_OD_Debug_ZWCAD

    <CommandMethod("OE_DUMP_DWG_DICTS")>
    Public Sub OE_DUMP_DWG_DICTS()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "===== NAMED OBJECTS DICTIONARY =====")

            Dim nod As DBDictionary =
                CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

            CallaLix.OE_OD_Debug.DumpDictionary(nod, tr, ed, 0)

            tr.Commit()
        End Using
    End Sub

    <CommandMethod("OE_DUMP_SELECTED_ENTITY")>
    Public Sub OE_DUMP_SELECTED_ENTITY()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Dim peo As New PromptEntityOptions(vbCrLf & "Sélectionne une entité avec Object Data : ")
        Dim per As PromptEntityResult = ed.GetEntity(peo)
        ' A cancelled or failed pick ends the command before any transaction starts.
        If per.Status <> PromptStatus.OK Then Exit Sub

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim ent As Entity = TryCast(tr.GetObject(per.ObjectId, OpenMode.ForRead), Entity)
            ' If the picked object is not an Entity, the command leaves without logging anything.
            ' Exiting inside Using still disposes the transaction, which discards it without a
            ' commit.
            If ent Is Nothing Then Exit Sub

            CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "===== ENTITY =====")
            CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "Handle : " & ent.Handle.ToString())
            CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "Type   : " & ent.GetType().FullName)

            CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "===== XDATA =====")
            ' The entity's XData is passed exactly as it is, including when the entity carries
            ' none.
            CallaLix.OE_OD_Debug.DumpResultBuffer(ent.XData, ed, 0)

            CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "===== EXTENSION DICTIONARY =====")
            ' An entity without an extension dictionary has a null ObjectId here. The test comes
            ' before GetObject so that no attempt is made to open an empty id.
            If ent.ExtensionDictionary.IsNull Then
                CallaLix.OE_Logger.Logger_ecrire_raw(vbCrLf & "Aucun ExtensionDictionary.")
            Else
                Dim extDict As DBDictionary =
                    CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                CallaLix.OE_OD_Debug.DumpDictionary(extDict, tr, ed, 0)
            End If

            tr.Commit()
        End Using
    End Sub

    <CommandMethod("OE_DUMP_OD_ENTITY_DEEP")>
    Public Sub OE_DUMP_OD_ENTITY_DEEP()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Dim peo As New PromptEntityOptions(vbCrLf & "Sélectionne une entité avec Object Data : ")
        Dim per As PromptEntityResult = ed.GetEntity(peo)
        If per.Status <> PromptStatus.OK Then Exit Sub

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' The set is shared by the recursive dump so it can recognise ids it has already
            ' reached. A new set is created each run, so nothing carries over between commands.
            Dim visited As New HashSet(Of ObjectId)()
            CallaLix.OE_OD_Debug.DumpDBObjectDeep(per.ObjectId, tr, ed, 0, visited)
            tr.Commit()
        End Using
    End Sub

End Class
End Namespace
