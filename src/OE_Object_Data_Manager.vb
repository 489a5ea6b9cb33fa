' Stores tabular attribute data inside the drawing database. Table definitions (a table name plus
' typed fields) live as Xrecords in a dictionary under the named objects dictionary. Each entity
' keeps its own records as Xrecords in a dictionary inside its extension dictionary, keyed by
' table name. A definition is laid out as the table name followed by field name/type pairs, while
' an entity record is bare field name/value pairs starting at index 0, so readers of each kind
' start their loops at different indices. Editing a definition never touches existing records; the
' Sync functions walk model space and paper space to carry field additions, field removals and
' table deletions into them.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Runtime

''' <summary>
''' Every method finds its data through the two dictionary keys declared below, so renaming either
''' constant makes data already saved in drawings invisible to this module.
''' </summary>
Module OE_Object_Data_Manager
    ' Diccionario raíz para guardar la definición de tablas (schema)
    Private Const TABLES_DICT As String = "OE_OBJECTDATA_TABLES"

    ' Diccionario por entidad donde guardamos los registros (READ/UPDATE)
    Private Const ENTITY_DICT As String = "OE_OBJECTDATA"

    ' ----------------------------
    ' Creación de tablas/campos
    ' ----------------------------
    ' Crea (o recrea) una tabla en el schema global (diccionario de nombres) y guarda el
    ' listado de campos en un Xrecord.
    Public Sub OE_OD_CreateTable(tableName As String,
                                 fields As List(Of OeFieldDef))
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        ' If any step throws before Commit, disposing the transaction discards every change made
        ' in it, including a freshly created tables dictionary.
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' Diccionario raíz de nombres (named objects dictionary)
            Dim nod As DBDictionary = CType(tr.GetObject(db.NamedObjectsDictionaryId,
                                                         OpenMode.ForWrite),
                                            DBDictionary)

            ' Diccionario donde tenemos todas las "tablas" lógicas
            Dim tablesDict As DBDictionary
            ' The tables dictionary is created lazily on the first definition, which is why every
            ' reader first checks that it exists and returns empty or False when it does not.
            If nod.Contains(TABLES_DICT) Then
                tablesDict = CType(tr.GetObject(nod.GetAt(TABLES_DICT), OpenMode.ForWrite), DBDictionary)
            Else
                tablesDict = New DBDictionary()
                nod.SetAt(TABLES_DICT, tablesDict)
                tr.AddNewlyCreatedDBObject(tablesDict, True)
            End If

            ' Si ya existe una tabla con ese nombre, la eliminamos antes de crearla
            If tablesDict.Contains(tableName) Then
                ' Replacing a definition discards its previous field list entirely, while records
                ' already attached to entities are not touched and keep whatever fields they had.
                ' The key is removed before the old Xrecord is erased so that SetAt below can
                ' reuse the same name.
                Dim oldId As ObjectId = tablesDict.GetAt(tableName)
                tablesDict.Remove(tableName)
                tr.GetObject(oldId, OpenMode.ForWrite).Erase()
            End If

            ' Creamos Xrecord que define la tabla:
            '  - Primer valor: nombre de la tabla (code 1 -> string)
            '  - Luego pares: nombre de campo (1) + tipo de campo (70)
            Dim xrec As New Xrecord()
            Dim rb As New ResultBuffer()
            ' Layout example: table "Parcels" with fields Owner and Area becomes ["Parcels",
            ' "Owner", t1, "Area", t2], and OE_OD_GetFieldsFromTable relies on the name sitting at
            ' index 0 with pairs starting at index 1.
            rb.Add(New TypedValue(1, tableName))

            ' fields must not be Nothing because it is enumerated directly; no check for blank or
            ' duplicate names is made, so duplicates are stored as separate pairs.
            For Each f As OeFieldDef In fields
                rb.Add(New TypedValue(1, f.Name))
                ' The enum is stored as its integer value and cast back with CInt when read, so
                ' renumbering or reordering OeFieldType members changes the meaning of definitions
                ' already saved in drawings.
                rb.Add(New TypedValue(70, CInt(f.FieldType)))
            Next

            xrec.Data = rb
            tablesDict.SetAt(tableName, xrec)
            tr.AddNewlyCreatedDBObject(xrec, True)

            tr.Commit()
        End Using
    End Sub

    ' ----------------------------
    ' Asociación de registros
    ' ----------------------------
    ' Devuelve lista de nombres de tablas asociadas a la entidad.
    Public Function OE_OD_GetTablesFromEntity(entId As ObjectId) As List(Of String)
        ' The result is never Nothing: an entity lacking an extension dictionary or a record
        ' dictionary yields an empty list.
        Dim result As New List(Of String)()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' CType throws InvalidCastException when entId refers to a non-entity object, and
            ' GetObject throws for an erased or invalid id.
            Dim ent As Entity = CType(tr.GetObject(entId, OpenMode.ForRead), Entity)

            ' Returning without Commit aborts the transaction on disposal; nothing was opened for
            ' write, so no data is lost.
            If ent.ExtensionDictionary.IsNull Then Return result

            Dim extDict As DBDictionary =
                CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

            If Not extDict.Contains(ENTITY_DICT) Then Return result

            Dim recDict As DBDictionary =
                CType(tr.GetObject(extDict.GetAt(ENTITY_DICT), OpenMode.ForRead), DBDictionary)

            ' Names come from the dictionary keys, so a table listed here has a record entry on
            ' the entity, though that record may hold no fields.
            For Each entry As DBDictionaryEntry In recDict
                result.Add(entry.Key)
            Next
        End Using

        Return result
    End Function

    ' Crea (o reemplaza) un registro para una tabla en una entidad.
    ' values: diccionario con nombreCampo -> valor
    Public Sub OE_OD_AttachRecordToEntity(entId As ObjectId,
                                      tableName As String,
                                      values As Dictionary(Of String, Object))
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' The entity is opened for write before the branch below because
            ' CreateExtensionDictionary needs a writable entity.
            Dim ent As Entity = CType(tr.GetObject(entId, OpenMode.ForWrite), Entity)

            ' Aseguramos que la entidad tenga extension dictionary
            If ent.ExtensionDictionary.IsNull Then
                ' After this call, ExtensionDictionary holds the new dictionary's id, which the
                ' following GetObject relies on.
                ent.CreateExtensionDictionary()
            End If

            Dim extDict As DBDictionary =
                CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

            ' Diccionario interno donde almacenamos registros por tabla
            Dim recDict As DBDictionary
            If extDict.Contains(ENTITY_DICT) Then
                recDict = CType(tr.GetObject(extDict.GetAt(ENTITY_DICT), OpenMode.ForWrite), DBDictionary)
            Else
                recDict = New DBDictionary()
                extDict.SetAt(ENTITY_DICT, recDict)
                tr.AddNewlyCreatedDBObject(recDict, True)
            End If

            ' Si ya había registro para esta tabla en esta entidad, lo eliminamos
            If recDict.Contains(tableName) Then
                ' Any earlier record for this table is erased as a whole, so fields missing from
                ' values are dropped rather than merged; OE_OD_UpdateFieldValue changes a single
                ' field instead.
                Dim oldId As ObjectId = recDict.GetAt(tableName)
                recDict.Remove(tableName)
                tr.GetObject(oldId, OpenMode.ForWrite).Erase()
            End If

            ' Creamos el Xrecord que almacenará el registro (pares nombreCampo/valor)
            Dim xrec As New Xrecord()
            Dim rb As New ResultBuffer()

            ' Pairs are written in the enumeration order of values, and nothing is checked against
            ' the table definition, so any field names are accepted.
            For Each kvp As KeyValuePair(Of String, Object) In values
                rb.Add(New TypedValue(1, kvp.Key))

                ' Only exact Integer and Double runtime types keep numeric codes (90 for a 32-bit
                ' integer, 40 for a real). Anything else, such as a Long 7 or a Single 3.5, is
                ' stored as the text "7" or "3.5" under code 1 and is read back as a String.
                If TypeOf kvp.Value Is Integer Then
                    rb.Add(New TypedValue(90, CInt(kvp.Value)))
                ElseIf TypeOf kvp.Value Is Double Then
                    rb.Add(New TypedValue(40, CDbl(kvp.Value)))
                Else
                    ' A Nothing value would throw NullReferenceException here, so every entry in
                    ' values must be non-null.
                    rb.Add(New TypedValue(1, kvp.Value.ToString()))
                End If
            Next

            xrec.Data = rb
            recDict.SetAt(tableName, xrec)
            ' Registering the Xrecord with the transaction after SetAt ensures it is saved on
            ' Commit, or discarded if Commit is never reached.
            tr.AddNewlyCreatedDBObject(xrec, True)

            tr.Commit()
        End Using
    End Sub

    ' Crea un registro vacío para una tabla en una entidad,
    ' inicializando cada campo con su valor por defecto según el tipo:
    '  - INTEGER -> 0
    '  - REAL    -> 0.0
    '  - STRING  -> ""
    Public Sub OE_OD_AttachEmptyRecordToEntity(entId As ObjectId,
                                              tableName As String)
        ' 1) Obtener las definiciones de campos de la tabla
        Dim fields As List(Of OeFieldDef) = OE_OD_GetFieldsFromTable(tableName)
        ' A missing table and a table with no fields look the same to this method: in both cases
        ' no record is written and the caller is not told.
        If fields Is Nothing OrElse fields.Count = 0 Then Exit Sub

        ' 2) Construir el diccionario con valores por defecto
        Dim values As New Dictionary(Of String, Object)()

        For Each f As OeFieldDef In fields
            ' IntegerNumber gets Integer 0 (stored under code 90) and RealNumber gets Double 0.0
            ' (code 40). Every other type, including any members added to the enum later, gets an
            ' empty string under code 1.
            Select Case f.FieldType
                Case OeFieldType.IntegerNumber
                    ' Dictionary.Add throws ArgumentException if the definition lists the same
                    ' field name twice with identical casing.
                    values.Add(f.Name, 0)
                Case OeFieldType.RealNumber
                    values.Add(f.Name, 0.0)
                Case Else
                    values.Add(f.Name, "")
            End Select
        Next

        ' 3) Escribir el registro vacío usando la función genérica
        OE_OD_AttachRecordToEntity(entId, tableName, values)
    End Sub

    ' ----------------------------
    ' Lectura de registros
    ' ----------------------------
    ' Lee un registro asociado a una entidad para una tabla dada.
    ' Devuelve diccionario nombreCampo -> valor (valores como Object).
    Public Function OE_OD_ReadRecordFromEntity(entId As ObjectId,
                                           tableName As String) As Dictionary(Of String, Object)
        ' Callers get an empty dictionary, never Nothing, whenever a piece is missing: no
        ' extension dictionary, no record dictionary, no record for tableName, or an Xrecord
        ' without data.
        Dim result As New Dictionary(Of String, Object)()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim ent As Entity = CType(tr.GetObject(entId, OpenMode.ForRead), Entity)

            If ent.ExtensionDictionary.IsNull Then Return result

            Dim extDict As DBDictionary =
                CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

            If Not extDict.Contains(ENTITY_DICT) Then Return result

            Dim recDict As DBDictionary =
                CType(tr.GetObject(extDict.GetAt(ENTITY_DICT), OpenMode.ForRead), DBDictionary)

            If Not recDict.Contains(tableName) Then Return result

            Dim xrec As Xrecord =
                CType(tr.GetObject(recDict.GetAt(tableName), OpenMode.ForRead), Xrecord)

            If xrec.Data Is Nothing Then Return result

            ' Entity records have no header, so pairs start at index 0. Example: ["Owner",
            ' "Smith", "Area", 12.5] gives {Owner: "Smith", Area: 12.5}, with 12.5 returned as a
            ' Double.
            Dim data() As TypedValue = xrec.Data.AsArray()

            Dim i As Integer = 0
            ' Using Length - 1 as the bound skips a trailing name that has no value, and assigning
            ' through the indexer means a repeated field name keeps its last value instead of
            ' throwing.
            While i < data.Length - 1
                Dim fieldName As String = data(i).Value.ToString()
                ' Values are returned exactly as stored, so their runtime type follows the group
                ' code that was written: Integer for 90, Double for 40, String for 1.
                Dim valueObj As Object = data(i + 1).Value
                result(fieldName) = valueObj
                i += 2
            End While

            tr.Commit()
        End Using

        Return result
    End Function

    ' ----------------------------
    ' Actualización de registros
    ' ----------------------------
    ' Actualiza el valor de un campo dentro de un registro existente en una entidad.
    Public Sub OE_OD_UpdateFieldValue(entId As ObjectId,
                                      tableName As String,
                                      fieldName As String,
                                      newValue As Object)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        ' The document lock lets this write run when called from outside a command, such as from a
        ' modeless window; because of the nesting, the lock is released only after the transaction
        ' is disposed.
        Using docLock As DocumentLock = doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                ' Each Exit Sub below leaves without Commit, so the transaction is aborted and the
                ' entity, although opened for write, stays unchanged.
                Dim ent As Entity = CType(tr.GetObject(entId, OpenMode.ForWrite), Entity)

                If ent.ExtensionDictionary.IsNull Then Exit Sub

                Dim extDict As DBDictionary =
                    CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

                If Not extDict.Contains(ENTITY_DICT) Then Exit Sub

                Dim recDict As DBDictionary =
                    CType(tr.GetObject(extDict.GetAt(ENTITY_DICT), OpenMode.ForWrite), DBDictionary)

                If Not recDict.Contains(tableName) Then Exit Sub

                Dim xrec As Xrecord =
                    CType(tr.GetObject(recDict.GetAt(tableName), OpenMode.ForWrite), Xrecord)

                If xrec.Data Is Nothing Then Exit Sub

                ' Xrecord data is replaced as a whole, so a complete new buffer is built from the
                ' old values rather than edited in place.
                Dim data() As TypedValue = xrec.Data.AsArray()

                ' Recorremos el buffer y construimos uno nuevo con el campo modificado
                Dim newBuffer As New ResultBuffer()
                Dim i As Integer = 0

                While i < data.Length - 1
                    Dim fName As String = data(i).Value.ToString()

                    ' Copiamos SIEMPRE el nombre de campo
                    newBuffer.Add(data(i)) ' (code 1)

                    ' Matching ignores case, so "AREA" updates a field stored as "Area", and the
                    ' stored name keeps its original casing because data(i) was copied unchanged.
                    If String.Compare(fName, fieldName, True) = 0 Then
                        ' Este es el campo que queremos actualizar:
                        ' determinamos el code por el tipo del nuevo valor.
                        If TypeOf newValue Is Integer Then
                            newBuffer.Add(New TypedValue(90, CInt(newValue)))
                        ElseIf TypeOf newValue Is Double Then
                            newBuffer.Add(New TypedValue(40, CDbl(newValue)))
                        Else
                            newBuffer.Add(New TypedValue(1, newValue.ToString()))
                        End If
                    Else
                        ' Este campo no se modifica, copiamos su valor tal cual (code+valor)
                        newBuffer.Add(data(i + 1))
                    End If

                    i += 2
                End While

                ' If no name matched, the rebuilt buffer equals the old one and the record is
                ' rewritten unchanged; no new field is added.
                xrec.Data = newBuffer
                tr.Commit()
            End Using
        End Using
    End Sub

    ' ----------------------------
    ' Listado de tablas y campos
    ' ----------------------------
    ' Devuelve el listado de todas las tablas de objetos definidas (solo nombres)
    Public Function OE_OD_GetAllTables() As List(Of String)
        ' Names are the keys of the tables dictionary in its enumeration order, and the list is
        ' empty when no table has ever been created.
        Dim result As New List(Of String)()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim nod As DBDictionary = CType(tr.GetObject(db.NamedObjectsDictionaryId,
                                                         OpenMode.ForRead),
                                            DBDictionary)

            If Not nod.Contains(TABLES_DICT) Then Return result

            Dim tablesDict As DBDictionary =
                CType(tr.GetObject(nod.GetAt(TABLES_DICT), OpenMode.ForRead), DBDictionary)

            For Each entry As DBDictionaryEntry In tablesDict
                result.Add(entry.Key)
            Next

            tr.Commit()
        End Using

        Return result
    End Function

    ' Devuelve el listado de campos de una tabla
    Public Function OE_OD_GetFieldsFromTable(tableName As String) As List(Of OeFieldDef)
        Dim result As New List(Of OeFieldDef)()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim nod As DBDictionary =
                CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

            If Not nod.Contains(TABLES_DICT) Then Return result

            Dim tablesDict As DBDictionary =
                CType(tr.GetObject(nod.GetAt(TABLES_DICT), OpenMode.ForRead), DBDictionary)

            If Not tablesDict.Contains(tableName) Then Return result

            Dim xrec As Xrecord =
                CType(tr.GetObject(tablesDict.GetAt(tableName), OpenMode.ForRead), Xrecord)

            If xrec.Data Is Nothing Then Return result

            ' With the table name at index 0, pairs begin at 1 and the last pair starts no later
            ' than Length - 2. Example: [name, "Owner", t1, "Area", t2] has length 5, giving i = 1
            ' and 3 and two field definitions.
            Dim data() As TypedValue = xrec.Data.AsArray()

            ' Estructura: [0] = nombre tabla (1), luego pares (1 nombre campo, tipo)
            For i As Integer = 1 To data.Length - 2 Step 2
                Dim fname As String = data(i).Value.ToString()
                ' CInt accepts the stored number whichever integer code it was written under, and
                ' the cast to OeFieldType does not check that the number is a defined member.
                Dim ftype As OeFieldType = CType(CInt(data(i + 1).Value), OeFieldType)
                result.Add(New OeFieldDef(fname, ftype))
            Next

            tr.Commit()
        End Using

        Return result
    End Function

    ' ----------------------------
    ' Borrado de tablas
    ' ----------------------------
    ' Comprueba si existe una tabla definida por su nombre
    Public Function OE_OD_TableExists(tableName As String) As Boolean
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim nod As DBDictionary =
            CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

            If Not nod.Contains(TABLES_DICT) Then
                Return False
            End If

            Dim tablesDict As DBDictionary =
            CType(tr.GetObject(nod.GetAt(TABLES_DICT), OpenMode.ForRead), DBDictionary)

            ' This returns from inside Using, so the read-only transaction is disposed without
            ' Commit, which discards nothing.
            Return tablesDict.Contains(tableName)
        End Using
    End Function

    ' Elimina la definición de una tabla del schema global
    Public Function OE_OD_DeleteTable(tableName As String) As Boolean
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim nod As DBDictionary =
            CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

            If Not nod.Contains(TABLES_DICT) Then
                Return False
            End If

            ' Only the tables dictionary is opened for write, since a key is removed from it; the
            ' named objects dictionary itself is only read.
            Dim tablesDict As DBDictionary =
            CType(tr.GetObject(nod.GetAt(TABLES_DICT), OpenMode.ForWrite), DBDictionary)

            If Not tablesDict.Contains(tableName) Then
                Return False
            End If

            ' Borramos el registro de definición de la tabla
            Dim recId As ObjectId = tablesDict.GetAt(tableName)
            ' Only the definition is removed. Records attached to entities under this table name
            ' stay in their extension dictionaries until OE_OD_SyncDeleteTableOnEntities erases
            ' them.
            tablesDict.Remove(tableName)

            Dim obj As DBObject = tr.GetObject(recId, OpenMode.ForWrite)
            obj.Erase()

            tr.Commit()
        End Using

        ' True means a definition was found and erased; False covers both a missing tables
        ' dictionary and an unknown table name.
        Return True
    End Function

    ' ----------------------------
    ' Modificación de tablas
    ' ----------------------------
    Public Function OE_OD_AddFieldToTable(tableName As String,
                                         fieldName As String,
                                         fieldType As OeFieldType) As Boolean
        ' Blank names return False, the same result as a missing table or an existing field, so
        ' callers cannot tell these cases apart.
        If String.IsNullOrWhiteSpace(tableName) Then Return False
        If String.IsNullOrWhiteSpace(fieldName) Then Return False

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim nod As DBDictionary =
            CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

            If Not nod.Contains(TABLES_DICT) Then Return False

            Dim tablesDict As DBDictionary =
            CType(tr.GetObject(nod.GetAt(TABLES_DICT), OpenMode.ForRead), DBDictionary)

            If Not tablesDict.Contains(tableName) Then Return False

            ' Only the definition is changed here; existing entity records receive the new field
            ' only through OE_OD_SyncAddFieldOnEntities.
            Dim xrec As Xrecord =
            CType(tr.GetObject(tablesDict.GetAt(tableName), OpenMode.ForWrite), Xrecord)

            ' Comprobar si el campo ya existe
            Dim currentFields As New List(Of TypedValue)
            If xrec.Data IsNot Nothing Then
                currentFields.AddRange(xrec.Data.AsArray())
            End If

            ' Evitar duplicados por nombre de campo
            For i As Integer = 1 To currentFields.Count - 2 Step 2
                Dim existingName As String = currentFields(i).Value.ToString()
                If String.Equals(existingName, fieldName, StringComparison.OrdinalIgnoreCase) Then
                    Return False ' Ya existe
                End If
            Next

            ' Añadir par (nombre, tipo)
            currentFields.Add(New TypedValue(1, fieldName))
            ' The type is written here under group code 90, while OE_OD_CreateTable writes 70;
            ' OE_OD_GetFieldsFromTable reads either one through CInt.
            currentFields.Add(New TypedValue(90, CInt(fieldType)))

            ' Appending to the existing values keeps field order, so the new field is always the
            ' last one in the definition.
            xrec.Data = New ResultBuffer(currentFields.ToArray())

            tr.Commit()
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Removes every pair whose name matches fieldName, ignoring case, from a table definition
    ''' while keeping the table-name header. Returns False for blank input, a missing table, an
    ''' empty definition or no match, and True after committing the shortened list.
    ''' </summary>
    Public Function OE_OD_DeleteFieldFromTable(tableName As String,
                                              fieldName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then Return False
        If String.IsNullOrWhiteSpace(fieldName) Then Return False

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim nod As DBDictionary =
            CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

            If Not nod.Contains(TABLES_DICT) Then Return False

            Dim tablesDict As DBDictionary =
            CType(tr.GetObject(nod.GetAt(TABLES_DICT), OpenMode.ForRead), DBDictionary)

            If Not tablesDict.Contains(tableName) Then Return False

            Dim xrec As Xrecord =
            CType(tr.GetObject(tablesDict.GetAt(tableName), OpenMode.ForWrite), Xrecord)

            If xrec.Data Is Nothing Then Return False

            Dim currentFields As List(Of TypedValue) = xrec.Data.AsArray().ToList()
            Dim newFields As New List(Of TypedValue)

            ' Primer valor: nombre de la tabla -> lo dejamos igual
            If currentFields.Count > 0 Then
                ' The header is copied on its own because the pair loop below starts at index 1.
                newFields.Add(currentFields(0))
            End If

            Dim removed As Boolean = False

            ' Recorremos pares (nombre, tipo) y omitimos el campo a borrar
            For i As Integer = 1 To currentFields.Count - 2 Step 2
                Dim existingName As String = currentFields(i).Value.ToString()
                If String.Equals(existingName, fieldName, StringComparison.OrdinalIgnoreCase) Then
                    removed = True
                    ' No añadimos el nombre ni el tipo
                Else
                    newFields.Add(currentFields(i))
                    newFields.Add(currentFields(i + 1))
                End If
            Next

            ' Returning before Data is assigned and committed leaves the definition untouched when
            ' nothing matched.
            If Not removed Then
                ' No se encontró el campo
                Return False
            End If

            ' Entity records keep the field; OE_OD_SyncDeleteFieldOnEntities removes it from
            ' existing records.
            xrec.Data = New ResultBuffer(newFields.ToArray())

            tr.Commit()
        End Using

        Return True
    End Function

    ' ----------------------------
    ' Modificación de entidades por tabla
    ' ----------------------------
    Public Function OE_OD_SyncAddFieldOnEntities(tableName As String,
                                                fieldName As String,
                                                fieldType As OeFieldType) As Integer
        ' Counts only entities whose record for tableName actually gained the field; records that
        ' already had it (matched ignoring case) are not counted.
        Dim modifiedCount As Integer = 0

        If String.IsNullOrWhiteSpace(tableName) Then Return 0
        If String.IsNullOrWhiteSpace(fieldName) Then Return 0

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        ' Using without a variable still holds the lock until End Using, covering the whole scan
        ' and the commit.
        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim bt As BlockTable =
                    CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)

                ' Solo necesitamos espacios principales
                Dim spacesToProcess As ObjectId() = {
                    bt(BlockTableRecord.ModelSpace),
                    bt(BlockTableRecord.PaperSpace)
                }

                ' Only the model-space and paper-space block records are scanned. Entities inside
                ' other block definitions, or in other layouts' paper space, are not visited and
                ' keep their records as they are.
                For Each spaceId As ObjectId In spacesToProcess
                    Dim btr As BlockTableRecord =
                        CType(tr.GetObject(spaceId, OpenMode.ForRead), BlockTableRecord)

                    For Each entId As ObjectId In btr
                        ' TryCast turns non-entity ids into Nothing so they are skipped instead of
                        ' throwing.
                        Dim ent As Entity = TryCast(tr.GetObject(entId, OpenMode.ForRead), Entity)
                        If ent Is Nothing Then Continue For

                        If ent.ExtensionDictionary.IsNull Then Continue For

                        Dim extDict As DBDictionary =
                            CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

                        If Not extDict.Contains(ENTITY_DICT) Then Continue For

                        Dim recDict As DBDictionary =
                            CType(tr.GetObject(extDict.GetAt(ENTITY_DICT), OpenMode.ForRead), DBDictionary)

                        If Not recDict.Contains(tableName) Then Continue For

                        ' Only this table's record Xrecord is opened for write; the entity and its
                        ' dictionaries stay read-only.
                        Dim xrec As Xrecord =
                            CType(tr.GetObject(recDict.GetAt(tableName), OpenMode.ForWrite), Xrecord)

                        Dim currentFields As New List(Of TypedValue)
                        If xrec.Data IsNot Nothing Then
                            currentFields.AddRange(xrec.Data.AsArray())
                        End If

                        Dim fieldExists As Boolean = False

                        ' Entity records have no header, so names sit at even indices starting at
                        ' 0, unlike the definition loop in OE_OD_AddFieldToTable, which starts at
                        ' 1.
                        For i As Integer = 0 To currentFields.Count - 2 Step 2
                            Dim existingName As String = currentFields(i).Value.ToString()
                            If String.Equals(existingName, fieldName, StringComparison.OrdinalIgnoreCase) Then
                                fieldExists = True
                                Exit For
                            End If
                        Next

                        If Not fieldExists Then
                            currentFields.Add(New TypedValue(1, fieldName))

                            ' Defaults mirror OE_OD_AttachEmptyRecordToEntity. Example: adding
                            ' RealNumber field "Area" to the record ["Owner", "Smith"] gives
                            ' ["Owner", "Smith", "Area", 0.0].
                            Select Case fieldType
                                Case OeFieldType.IntegerNumber
                                    currentFields.Add(New TypedValue(90, 0))
                                Case OeFieldType.RealNumber
                                    currentFields.Add(New TypedValue(40, 0.0))
                                Case Else
                                    currentFields.Add(New TypedValue(1, ""))
                            End Select

                            xrec.Data = New ResultBuffer(currentFields.ToArray())
                            modifiedCount += 1
                        End If
                    Next
                Next

                ' A single commit covers all entities, so a failure on any entity discards the
                ' changes already made to every earlier one in this call.
                tr.Commit()
            End Using
        End Using

        Return modifiedCount
    End Function

    ''' <summary>
    ''' Removes the field matching fieldName, ignoring case, from the tableName record of each
    ''' entity in model space and paper space, and returns how many records changed. It walks the
    ''' same dictionaries as OE_OD_SyncAddFieldOnEntities.
    ''' </summary>
    Public Function OE_OD_SyncDeleteFieldOnEntities(tableName As String,
                                                   fieldName As String) As Integer
        Dim modifiedCount As Integer = 0

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim bt As BlockTable =
                    CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)

                Dim spacesToProcess As ObjectId() = {
                    bt(BlockTableRecord.ModelSpace),
                    bt(BlockTableRecord.PaperSpace)
                }

                For Each spaceId As ObjectId In spacesToProcess
                    Dim btr As BlockTableRecord =
                        CType(tr.GetObject(spaceId, OpenMode.ForRead), BlockTableRecord)

                    For Each entId As ObjectId In btr
                        Dim ent As Entity = TryCast(tr.GetObject(entId, OpenMode.ForRead), Entity)
                        If ent Is Nothing Then Continue For

                        If ent.ExtensionDictionary.IsNull Then Continue For

                        Dim extDict As DBDictionary =
                            CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

                        If Not extDict.Contains(ENTITY_DICT) Then Continue For

                        Dim recDict As DBDictionary =
                            CType(tr.GetObject(extDict.GetAt(ENTITY_DICT), OpenMode.ForRead), DBDictionary)

                        If Not recDict.Contains(tableName) Then Continue For

                        Dim xrec As Xrecord =
                            CType(tr.GetObject(recDict.GetAt(tableName), OpenMode.ForWrite), Xrecord)

                        If xrec.Data Is Nothing Then Continue For

                        Dim currentFields As List(Of TypedValue) = xrec.Data.AsArray().ToList()
                        Dim newFields As New List(Of TypedValue)

                        Dim fieldRemoved As Boolean = False
                        Dim idx As Integer = 0

                        ' The loop copies each pair whose name differs and skips both entries of
                        ' every pair that matches, so duplicates go too. Example: ["A", 1, "B", 2]
                        ' with "a" becomes ["B", 2]. A trailing unpaired entry is not copied.
                        While idx < currentFields.Count - 1
                            Dim existingName As String = currentFields(idx).Value.ToString()

                            If String.Equals(existingName, fieldName, StringComparison.OrdinalIgnoreCase) Then
                                ' Saltamos este campo completo (nombre + valor)
                                fieldRemoved = True
                                idx += 2
                                Continue While
                            End If

                            newFields.Add(currentFields(idx))
                            newFields.Add(currentFields(idx + 1))
                            idx += 2
                        End While

                        ' Records without the field are neither rewritten nor counted, so the
                        ' returned count equals the records that really changed.
                        If Not fieldRemoved Then
                            Continue For
                        End If

                        xrec.Data = New ResultBuffer(newFields.ToArray())
                        modifiedCount += 1
                    Next
                Next

                tr.Commit()
            End Using
        End Using

        Return modifiedCount
    End Function

    ''' <summary>
    ''' Erases the tableName record from each entity in model space and paper space and returns how
    ''' many entities lost it. Extension dictionaries and record dictionaries stay in place even
    ''' when this leaves them empty.
    ''' </summary>
    Public Function OE_OD_SyncDeleteTableOnEntities(tableName As String) As Integer
        Dim modifiedCount As Integer = 0

        If String.IsNullOrWhiteSpace(tableName) Then Return 0

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim bt As BlockTable =
                    CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)

                ' Usamos los espacios principales: modelo y papel
                Dim spacesToProcess As ObjectId() = {
                    bt(BlockTableRecord.ModelSpace),
                    bt(BlockTableRecord.PaperSpace)
                }

                For Each spaceId As ObjectId In spacesToProcess
                    Dim btr As BlockTableRecord =
                        CType(tr.GetObject(spaceId, OpenMode.ForRead), BlockTableRecord)

                    For Each entId As ObjectId In btr
                        Dim ent As Entity = TryCast(tr.GetObject(entId, OpenMode.ForRead), Entity)
                        If ent Is Nothing Then Continue For

                        ' ¿Tiene diccionario de extensión?
                        If ent.ExtensionDictionary.IsNull Then Continue For

                        Dim extDict As DBDictionary =
                            CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

                        If Not extDict.Contains(ENTITY_DICT) Then Continue For

                        ' Here the record dictionary is opened for write, unlike in the other sync
                        ' scans, because a key is removed from it rather than an Xrecord being
                        ' edited.
                        Dim recDict As DBDictionary =
                            CType(tr.GetObject(extDict.GetAt(ENTITY_DICT), OpenMode.ForWrite), DBDictionary)

                        ' La tabla no está asociada a esta entidad
                        If Not recDict.Contains(tableName) Then Continue For

                        ' Borramos el registro asociado a la tabla en este objeto
                        Dim recId As ObjectId = recDict.GetAt(tableName)
                        recDict.Remove(tableName)

                        Dim obj As DBObject = tr.GetObject(recId, OpenMode.ForWrite)
                        obj.Erase()
                        ' The count is per entity, since each entity holds at most one record per
                        ' table name.
                        modifiedCount += 1
                    Next
                Next

                tr.Commit()
            End Using
        End Using

        Return modifiedCount
    End Function

    ''' <summary>
    ''' Builds a combined view of the records on a selection. Returns Nothing unless every entity
    ''' has the same set of table names and every later entity's record contains each field found on
    ''' the first. Otherwise, for each table and field, it keeps the shared value or "*" where
    ''' entities differ. Fields found only on later entities are left out.
    ''' </summary>
    Public Function OE_OD_ReadMergedRecordsFromEntities(entIds() As ObjectId) As Dictionary(Of String, Dictionary(Of String, Object))
        ' Resultado: tablaName -> (fieldName -> valor mezclado)
        Dim result As Dictionary(Of String, Dictionary(Of String, Object)) = Nothing

        ' Nothing, not an empty dictionary, signals both empty input and any mismatch, so callers
        ' must check for Nothing before use.
        If entIds Is Nothing OrElse entIds.Length = 0 Then
            Return Nothing
        End If

        ' Lista de tablas de referencia (de la primera entidad)
        Dim referenceTables As List(Of String) = Nothing

        ' Each helper call opens its own transaction, so every entity is read once to list its
        ' tables and once more per record.
        For Each entId As ObjectId In entIds
            ' 1. Obtener las tablas asociadas a este objeto
            Dim tablesOfEntity As List(Of String) = OE_OD_GetTablesFromEntity(entId)

            If tablesOfEntity Is Nothing OrElse tablesOfEntity.Count = 0 Then
                ' Un objeto sin ningún registro rompe la condición "todos comparten tabla común"
                Return Nothing
            End If

            ' Ordenamos para poder comparar por contenido (mismo número y mismos nombres)
            tablesOfEntity.Sort()

            ' Sorting makes the comparison independent of order, so [B, A] matches [A, B]. Sort
            ' uses the default culture-aware ordering, while the element comparison below ignores
            ' case.
            If referenceTables Is Nothing Then
                ' Primera entidad: definimos tablas de referencia
                referenceTables = New List(Of String)(tablesOfEntity)

                ' Inicializamos resultado con todas las tablas de referencia y sus campos
                result = New Dictionary(Of String, Dictionary(Of String, Object))

                For Each tblName As String In referenceTables
                    Dim recProps As Dictionary(Of String, Object) =
                    OE_OD_ReadRecordFromEntity(entId, tblName)

                    ' An empty record also fails this check, so one entity whose record Xrecord
                    ' has no data makes the whole merge return Nothing.
                    If recProps Is Nothing OrElse recProps.Count = 0 Then
                        ' La tabla de referencia debe existir en este objeto
                        Return Nothing
                    End If

                    ' Values are copied into a fresh dictionary that this method owns, and the "*"
                    ' markers are later written into it.
                    result(tblName) = New Dictionary(Of String, Object)

                    For Each kvp As KeyValuePair(Of String, Object) In recProps
                        result(tblName)(kvp.Key) = kvp.Value
                    Next
                Next
            Else
                ' 2. Para el resto de objetos, deben tener EXACTAMENTE las mismas tablas
                If tablesOfEntity.Count <> referenceTables.Count Then
                    Return Nothing
                End If

                Dim equalTables As Boolean = True
                ' Positions line up because both lists are sorted, and the counts were already
                ' found equal, so index i is valid in both.
                For i As Integer = 0 To referenceTables.Count - 1
                    If Not String.Equals(tablesOfEntity(i), referenceTables(i), StringComparison.OrdinalIgnoreCase) Then
                        equalTables = False
                        Exit For
                    End If
                Next

                If Not equalTables Then
                    Return Nothing
                End If

                ' 3. Mezclar los datos de los campos de cada tabla
                For Each tblName As String In referenceTables
                    Dim recProps As Dictionary(Of String, Object) =
                    OE_OD_ReadRecordFromEntity(entId, tblName)

                    If recProps Is Nothing OrElse recProps.Count = 0 Then
                        ' Debería coincidir con las tablas, pero lo controlamos por seguridad
                        Return Nothing
                    End If

                    ' A ToList copy of the keys is iterated because the loop body assigns into the
                    ' same dictionary, which would invalidate a live key enumerator.
                    For Each fieldName As String In result(tblName).Keys.ToList()
                        If Not recProps.ContainsKey(fieldName) Then
                            ' Los conjuntos de campos deben ser iguales para todos
                            Return Nothing
                        End If

                        Dim currentVal As Object = result(tblName)(fieldName)
                        Dim newVal As Object = recProps(fieldName)

                        ' If both values are Nothing, the field stays Nothing; if exactly one is
                        ' Nothing, the check below turns it into "*".
                        If currentVal Is Nothing AndAlso newVal Is Nothing Then
                            Continue For
                        End If

                        ' Values are compared as text ignoring case, so Integer 5 and String "5",
                        ' or "abc" and "ABC", count as equal and the first entity's value is kept.
                        ' Once a field holds "*", it stays "*" unless a later value is the text
                        ' "*". Example: Area values 10.0, 10.0, 12.5 end as "*".
                        If currentVal Is Nothing OrElse newVal Is Nothing OrElse
                       Not String.Equals(currentVal.ToString(), newVal.ToString(),
                                         StringComparison.OrdinalIgnoreCase) Then

                            result(tblName)(fieldName) = "*"
                        End If
                    Next
                Next
            End If
        Next

        Return result
    End Function

    ' Actualiza el valor de un campo de una tabla para varios objetos a la vez.
    ' Devuelve el número de objetos modificados (los que tienen la tabla asociada).

    Public Function OE_OD_UpdateFieldValueForEntities(entIds As ObjectId(),
                                                     tableName As String,
                                                     fieldName As String,
                                                     newValue As Object) As Integer
        Dim modifiedCount As Integer = 0

        ' Empty or blank input returns 0 before the document is touched.
        If entIds Is Nothing OrElse entIds.Length = 0 Then
            Return 0
        End If

        If String.IsNullOrWhiteSpace(tableName) Then
            Return 0
        End If

        If String.IsNullOrWhiteSpace(fieldName) Then
            Return 0
        End If

        For Each entId As ObjectId In entIds
            ' Each entity is checked and updated in separate transactions, so updates already made
            ' stay committed if a later entity throws.
            Dim tables As List(Of String) = OE_OD_GetTablesFromEntity(entId)

            ' List.Contains compares strings exactly and case-sensitively, so tableName must match
            ' the stored key's casing, even though the field name is matched ignoring case inside
            ' OE_OD_UpdateFieldValue.
            If tables Is Nothing OrElse Not tables.Contains(tableName) Then
                ' Este objeto no tiene la tabla, lo saltamos
                Continue For
            End If

            OE_OD_UpdateFieldValue(entId, tableName, fieldName, newValue)
            ' The count includes entities whose record lacked fieldName, because
            ' OE_OD_UpdateFieldValue reports nothing back and simply rewrites such records
            ' unchanged.
            modifiedCount += 1
        Next

        Return modifiedCount
    End Function

End Module
