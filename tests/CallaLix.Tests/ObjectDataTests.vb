Imports CallaLix
Imports CallaLix.OE_Object_Data_Manager
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices

''' <summary>
''' Object data (jobs 15 to 18): the manager calls behind the table manager, attach and palette
''' windows, on a drawing of three lines (handles 20, 21, 22).
''' </summary>
Public Class ObjectDataTests

    Private Shared ReadOnly ThreeLines As String = Dxf(
        0, "SECTION", 2, "ENTITIES",
        0, "LINE", 5, "20", 8, "0",
        0, "LINE", 5, "21", 8, "BATI",
        0, "LINE", 5, "22", 8, "0",
        0, "ENDSEC", 0, "EOF")

    Private Shared Function Id(h As Long) As ObjectId
        Return Application.DocumentManager.MdiActiveDocument.Database.GetObjectId(False, New Handle(h), 0)
    End Function

    ''' <summary>A table PARCELLE with a field of each type, made as the table manager makes it:
    ''' the table with no field (Ajouter table), then each field and its records (Ajouter champ).</summary>
    Private Shared Sub CreateParcelle()
        OE_OD_CreateTable("PARCELLE", New List(Of OeFieldDef))
        For Each f In {New OeFieldDef("NOM", OeFieldType.Text), New OeFieldDef("NUM", OeFieldType.IntegerNumber),
                       New OeFieldDef("SURF", OeFieldType.RealNumber), New OeFieldDef("DATE", OeFieldType.DateText)}
            Assert.True(OE_OD_AddFieldToTable("PARCELLE", f.Name, f.FieldType))
            OE_OD_SyncAddFieldOnEntities("PARCELLE", f.Name, f.FieldType)
        Next
    End Sub

    Private Shared Function Fields(table As String) As String
        Return String.Join(" ", OE_OD_GetFieldsFromTable(table).Select(Function(f) f.Name & ":" & f.FieldType.ToString()))
    End Function

    Private Shared Function Record(h As Long, table As String) As String
        Return String.Join(" ", OE_OD_ReadRecordFromEntity(Id(h), table).Select(Function(p) p.Key & "=" & p.Value.GetType().Name & ":" & Convert.ToString(p.Value, Globalization.CultureInfo.InvariantCulture)))
    End Function

    <Fact>
    Public Sub TableManager_AddsAndDeletesTablesAndFields_SyncedOntoRecords()
        OpenDrawing(ThreeLines)
        CreateParcelle()
        Assert.True(OE_OD_TableExists("PARCELLE"))
        Assert.Equal({"PARCELLE"}, OE_OD_GetAllTables())
        Assert.Equal("NOM:Text NUM:IntegerNumber SURF:RealNumber DATE:DateText", Fields("PARCELLE"))
        OE_OD_AttachEmptyRecordToEntity(Id(&H20), "PARCELLE")

        ' Ajouter champ: the definition first (a name taken in any case is refused), then the records.
        Assert.True(OE_OD_AddFieldToTable("PARCELLE", "ZONE", OeFieldType.IntegerNumber))
        Assert.False(OE_OD_AddFieldToTable("PARCELLE", "zone", OeFieldType.Text))
        Assert.Equal(1, OE_OD_SyncAddFieldOnEntities("PARCELLE", "ZONE", OeFieldType.IntegerNumber))
        Assert.Equal(0, OE_OD_SyncAddFieldOnEntities("PARCELLE", "ZONE", OeFieldType.IntegerNumber))
        Assert.Equal("NOM:Text NUM:IntegerNumber SURF:RealNumber DATE:DateText ZONE:IntegerNumber", Fields("PARCELLE"))
        Assert.Equal("NOM=String: NUM=Int32:0 SURF=Double:0 DATE=String: ZONE=Int32:0", Record(&H20, "PARCELLE"))

        ' Supprimer champ.
        Assert.True(OE_OD_DeleteFieldFromTable("PARCELLE", "num"))
        Assert.False(OE_OD_DeleteFieldFromTable("PARCELLE", "NUM"))
        Assert.Equal(1, OE_OD_SyncDeleteFieldOnEntities("PARCELLE", "NUM"))
        Assert.Equal("NOM:Text SURF:RealNumber DATE:DateText ZONE:IntegerNumber", Fields("PARCELLE"))
        Assert.Equal("NOM=String: SURF=Double:0 DATE=String: ZONE=Int32:0", Record(&H20, "PARCELLE"))

        ' Supprimer table: the records, then the definition.
        Assert.Equal(1, OE_OD_SyncDeleteTableOnEntities("PARCELLE"))
        Assert.True(OE_OD_DeleteTable("PARCELLE"))
        Assert.False(OE_OD_TableExists("PARCELLE"))
        Assert.Empty(OE_OD_GetAllTables())
        Assert.Empty(OE_OD_GetTablesFromEntity(Id(&H20)))
        Assert.False(OE_OD_DeleteTable("PARCELLE"))
    End Sub

    <Fact>
    Public Sub Attach_AllSelectedObjectsGetAnEmptyRecordWithTypedDefaults()
        OpenDrawing(ThreeLines)
        CreateParcelle()
        ' What OE_OD_Attach_to_Selection_set does once its form has given the table.
        Dim selection As ZwSoft.ZwCAD.EditorInput.SelectionSet = Nothing
        Run(Sub() selection = OE_Selection_F.OE_Selection_Filter_Object_Layer("*", "*"), "ALL" & vbLf)
        Assert.Equal(3, selection.Count)
        For Each picked As ZwSoft.ZwCAD.EditorInput.SelectedObject In selection
            OE_OD_AttachEmptyRecordToEntity(picked.ObjectId, "PARCELLE")
        Next
        For Each h In {&H20, &H21, &H22}
            Assert.Equal({"PARCELLE"}, OE_OD_GetTablesFromEntity(Id(h)))
            Assert.Equal("NOM=String: NUM=Int32:0 SURF=Double:0 DATE=String:", Record(h, "PARCELLE"))
        Next

        ' A cancelled selection gives Nothing; an unknown table attaches nothing.
        Run(Sub() selection = OE_Selection_F.OE_Selection_Filter_Object_Layer("*", "*"), vbLf)
        Assert.Null(selection)
        OE_OD_AttachEmptyRecordToEntity(Id(&H20), "INCONNUE")
        Assert.Equal({"PARCELLE"}, OE_OD_GetTablesFromEntity(Id(&H20)))
    End Sub

    <Fact>
    Public Sub Palette_WritesTheBoxTextOnTheCurrentEntitiesThatHaveTheTable()
        OpenDrawing(ThreeLines)
        CreateParcelle()
        OE_OD_AttachEmptyRecordToEntity(Id(&H20), "PARCELLE")
        OE_OD_AttachEmptyRecordToEntity(Id(&H21), "PARCELLE")

        ' What the palette does when a box of field NOM is left with "A12", the three lines
        ' being current; it then reads the records back.
        For Each h In {&H20, &H21, &H22}
            OE_OD_UpdateFieldValue(Id(h), "PARCELLE", "nom", "A12")
        Next
        For Each h In {&H20, &H21}
            Assert.Equal({"PARCELLE"}, OE_OD_GetTablesFromEntity(Id(h)))
            Assert.Equal("NOM=String:A12 NUM=Int32:0 SURF=Double:0 DATE=String:", Record(h, "PARCELLE"))
        Next
        Assert.Empty(OE_OD_GetTablesFromEntity(Id(&H22)))
    End Sub

    <Fact>
    Public Sub ReadPalette_ReadsTheCadastreRecordOfThePickedEntity()
        ' Line 21 of the drawing holds a CADASTRE record, a BATI one and an empty one, line 20 none.
        OpenDrawing(Dxf(
            0, "SECTION", 2, "ENTITIES",
            0, "LINE", 5, "20", 8, "0",
            0, "LINE", 5, "21", 102, "{ACAD_XDICTIONARY", 360, "40", 102, "}", 8, "0",
            0, "ENDSEC", 0, "SECTION", 2, "OBJECTS",
            0, "DICTIONARY", 5, "C", 330, "0", 100, "AcDbDictionary",
            0, "DICTIONARY", 5, "40", 330, "21", 100, "AcDbDictionary", 3, "OE_OBJECTDATA", 350, "41",
            0, "DICTIONARY", 5, "41", 330, "40", 100, "AcDbDictionary", 3, "BATI", 350, "42", 3, "CADASTRE", 350, "43", 3, "VIDE", 350, "44",
            0, "XRECORD", 5, "42", 330, "41", 100, "AcDbXrecord", 1, "H", 40, "6.5",
            0, "XRECORD", 5, "43", 330, "41", 100, "AcDbXrecord", 1, "SECTION", 1, "AB", 1, "NUMERO", 90, "12", 1, "SURF", 40, "250.5",
            0, "XRECORD", 5, "44", 330, "41", 100, "AcDbXrecord",
            0, "ENDSEC", 0, "EOF"))
        ' What the command reads once the entity is picked, then hands to the palette (WPF).
        Assert.Equal("SECTION=String:AB NUMERO=Int32:12 SURF=Double:250.5", Record(&H21, "CADASTRE"))
        Assert.Empty(OE_OD_ReadRecordFromEntity(Id(&H20), "CADASTRE"))
        ' A record left with no data, as Supprimer champ leaves one whose only field it removed.
        Assert.Empty(OE_OD_ReadRecordFromEntity(Id(&H21), "VIDE"))
    End Sub

End Class
