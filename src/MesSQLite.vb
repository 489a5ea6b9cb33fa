Imports System.Data.SQLite



''' <summary>
''' Groups SQLite helpers that each open their own connection from a database file path, read tables
''' into arrays or lists of string lists, build SQL text and write rows through parameterized
''' commands. A column named "geom" gets special handling throughout: it is read back as text
''' through AsText and written through GeomFromText with the code 2154, so those SQL functions must
''' be available on the connection.
''' </summary>
Module MesSqlite



    ''' <summary>
    ''' Describes one column for value conversion: SQlite_TrouverCar fills it from a name/type pair,
    ''' and SQlite_Serialize_Value reads Type and Size to decide how a string is converted before
    ''' binding.
    ''' </summary>
    Public Structure FieldCar
        Public Name As String
        Public Type As String
        ''' <summary>
        ''' Holds the number found inside the declared type's parentheses, converted with CDbl and
        ''' stored back as text; stays Nothing when the type has no parentheses.
        ''' </summary>
        Public Size As String


    End Structure
    ''' <summary>
    ''' Adds a spatialite library folder to the PATH of the running process, so native libraries
    ''' loaded later by this process can be found there; the change is not written to the user or
    ''' machine environment.
    ''' </summary>
    Sub AjoutPath()
        Dim oldPath = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
        ' The test is a plain substring match, so any existing PATH entry containing "spatialite"
        ' skips the append, and repeated calls add the folder at most once.
        If Not oldPath.Contains("spatialite") Then
            Dim ElisatorPath = "D:\DEV\PoLeZ\ELISATOR\ELISATOR\x64\spatialite"
            ' ajout du nouveau chemin
            Dim newPath = oldPath & ";" & ElisatorPath
            Environment.SetEnvironmentVariable("PATH", newPath, EnvironmentVariableTarget.Process)
        End If
    End Sub

    ''' <summary>
    ''' Reads a whole table into a two-dimensional Object array indexed (column, row), where row 0
    ''' holds the column names and rows 1 to N hold the values. Example: a table with 3 columns and
    ''' 2 rows yields bounds (0 To 2, 0 To 2). If the open or the read throws, the exception goes to
    ''' the debug output and the array is returned as far as it was filled, or as Nothing when the
    ''' failure came before the ReDim.
    ''' </summary>
    Public Function SqliteTableToTableau(Base, Table)

        Dim Cnt As New SQLiteConnection()
        Dim Tab1(,) As Object

        Try
            Cnt.ConnectionString = "DataSource=" & Base & ";"
            Cnt.Open()


            Dim Cpt As Integer
            Dim dt As New DataTable
            ' The table name is concatenated as is, so it must be a valid SQLite identifier,
            ' quoted by the caller if needed.
            Dim req As String = "SELECT * FROM " & Table

            Dim adapt As New SQLiteDataAdapter(req, Cnt)
            adapt.Fill(dt)
            ' On an array not yet allocated, ReDim Preserve just allocates it; the second bound is
            ' Rows.Count rather than Rows.Count - 1 because slot 0 is reserved for the header row.
            ReDim Preserve Tab1(dt.Columns.Count - 1, dt.Rows.Count)
            For i As Integer = 0 To dt.Columns.Count - 1
                Tab1(i, 0) = dt.Columns(i).ColumnName.ToString
            Next

            ' Data rows start at index 1, right after the header row.
            Cpt = 1
            For Each r As DataRow In dt.Rows
                For i As Integer = 0 To UBound(Tab1, 1)
                    ' Values keep the .NET types produced by the adapter; nothing is converted to
                    ' string here.
                    Tab1(i, Cpt) = r.ItemArray(i)
                Next
                Cpt += 1
            Next
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        SqliteTableToTableau = Tab1
        ' The result is stored in the function name before closing, so the connection is closed on
        ' both the success and the error path.
        Cnt.Close()
        Return SqliteTableToTableau
    End Function

    ''' <summary>
    ''' Runs a SELECT built by Slite_QueryString_Buyilder from the requested fields and the
    ''' field/operator/value conditions, and returns each row as a list of strings. With OptionCOl =
    ''' 1 the first list holds the requested field names. Any exception is swallowed and the rows
    ''' gathered so far are returned, so an empty result can mean either no match or a failure.
    ''' </summary>
    Public Function Slite_GetRecord_LLString(Base As String, table As String, OptionCOl As Integer,
                                               ListFieldSelect As List(Of String),
                                               ListCondFIeld As List(Of String),
                                               ListCondValues As List(Of String),
                                              listOperateur As List(Of String)) As List(Of List(Of String))

        Dim CNT As New SQLiteConnection()
        Dim cmd As New SQLiteCommand()
        Dim GeoFlag As Boolean = False
        Dim ListofList As New List(Of List(Of String))


        Try

            'Ouverture de la base 

            CNT.ConnectionString = "DataSource=" & Base & ";"
            CNT.Open()

            Dim dt As New DataTable

            Dim dtGeo As New DataTable

            Dim req As String = Slite_QueryString_Buyilder(table, ListFieldSelect, ListCondFIeld, ListCondValues, listOperateur)

            Dim dtAdapt As New SQLiteDataAdapter(req, CNT)
            'remplissage de la datatable par l'adapteur
            dtAdapt.Fill(dt)
            ' 10000 acts as "no geometry column": it lies beyond any realistic column index, so no
            ' position matches unless "geom" is found below.
            Dim GeoIndex As Integer = 10000
            ' The geometry position is detected only while building the header. With OptionCOl
            ' other than 1, the geom column is taken straight from the main query, where the
            ' builder already wraps it in AsText.
            If OptionCOl = 1 Then
                Dim UneListeCol As New List(Of String)
                Dim c = 0
                For Each col In ListFieldSelect
                    UneListeCol.Add(col)
                    If col = "geom" Then
                        GeoIndex = c
                        GeoFlag = True
                    End If
                    c += 1
                Next

                ListofList.Add(UneListeCol)
            End If
            Dim ListeGEoText As New List(Of String)
            If GeoFlag Then
                ' Runs the same conditions again, selecting only AsText(geom). Its rows are paired
                ' with the main rows by position, which relies on both queries returning the same
                ' rows in the same order.
                Dim strGEO As String = Slite_QueryString_Buyilder(table, New List(Of String) From {"geom"}, ListCondFIeld, ListCondValues, listOperateur)

                Dim AdaptGEO As New SQLiteDataAdapter(strGEO, CNT)
                'remplissage de la datatable par l'adapteur
                AdaptGEO.Fill(dtGeo)
                Debug.Print("")
                For Each r As DataRow In dtGeo.Rows
                    ListeGEoText.Add(r.ItemArray(0).ToString)
                Next
                Debug.Print("")
            End If


            ' Advances once per main row, so the n-th data row receives the n-th geometry text.
            Dim CptGeom As Integer = 0
            For Each r As DataRow In dt.Rows
                Dim ListLine = New List(Of String)
                For i As Integer = 0 To dt.Columns.Count - 1
                    If i = GeoIndex Then
                        ListLine.Add(ListeGEoText(CptGeom))
                    Else

                        ListLine.Add(r.ItemArray(i).ToString)
                    End If

                Next
                ListofList.Add(ListLine)
                CptGeom += 1
            Next
            Debug.Print("")
        Catch ex As Exception
        Finally
            CNT.Close()
        End Try
        Return ListofList
    End Function


    Public Function TableToListOfList(Base As String, Table As String, OptionCOl As Integer) As List(Of List(Of String))

        Dim CNT As New SQLiteConnection()
        Dim cmd As New SQLiteCommand()
        Dim GeoFlag As Boolean = False
        Dim strSQL As String
        Dim ListCol As New List(Of String)
        ' Runs before the Try. If it returns Nothing, the query builder below throws, the
        ' exception is caught, and an empty list is returned.
        ListCol = Slite_GetColName(Base, Table)
        Dim ListofList As New List(Of List(Of String))

        Try

            'Ouverture de la base 

            CNT.ConnectionString = "DataSource=" & Base & ";"
            CNT.Open()
            Dim dt As New DataTable

            Dim dtGeo As New DataTable

            strSQL = Slite_Query_Selectall_builder2(Table, ListCol)

            Dim dtAdapt As New SQLiteDataAdapter(strSQL, CNT)
            'remplissage de la datatable par l'adapteur
            dtAdapt.Fill(dt)
            ' IndexOf gives -1 when there is no geom column, and -1 never equals a loop index, so
            ' no substitution happens.
            Dim GeoIndex As Integer = ListCol.IndexOf("geom")
            GeoFlag = GeoIndex >= 0
            If OptionCOl = 1 Then
                Dim UneListeCol As New List(Of String)
                Dim c = 0
                For Each col In ListCol
                    UneListeCol.Add(col)
                    If col.ToString = "geom" Then
                        GeoIndex = c
                        GeoFlag = True
                    End If
                    c += 1
                Next

                ListofList.Add(UneListeCol)
            End If
            Dim ListeGEoText As New List(Of String)
            If GeoFlag Then
                ' Like the main query, this one has no WHERE, and the pairing with the main rows
                ' by position relies on both returning the table's rows in the same order.
                Dim strGEO As String = "SELECT  AsText(geom)  FROM " & Table
                Dim AdaptGEO As New SQLiteDataAdapter(strGEO, CNT)
                'remplissage de la datatable par l'adapteur
                AdaptGEO.Fill(dtGeo)
                Debug.Print("")
                For Each r As DataRow In dtGeo.Rows
                    ListeGEoText.Add(r.ItemArray(0).ToString)
                Next
                Debug.Print("")
            End If


            Dim CptGeom As Integer = 0
            For Each r As DataRow In dt.Rows
                Dim ListLine = New List(Of String)
                For i As Integer = 0 To ListCol.Count - 1
                    If i = GeoIndex Then
                        ListLine.Add(ListeGEoText(CptGeom))
                    Else

                        ' Values are fetched by column name, not by position, because the main
                        ' query left out geom, so every later column sits one position earlier in
                        ' the DataTable than in ListCol.
                        ListLine.Add(r.Item(ListCol(i)).ToString)
                    End If

                Next
                ListofList.Add(ListLine)
                CptGeom += 1
            Next
            Debug.Print("")
        Catch ex As Exception
            Debug.Print("erreur ici")
            CNT.Close()
        End Try
        CNT.Close()
        Return ListofList
    End Function


    Public Function TestToListOfList(Base As String, TblStr As String)

        Dim CNT As New SQLiteConnection()
        Dim cmd As New SQLiteCommand()
        Dim GeoFlag As Boolean = False
        Dim ListofList As New List(Of List(Of String))
        Try

            'Ouverture de la base 

            CNT.ConnectionString = "DataSource=" & Base & ";"
            CNT.Open()

            Dim dt As New DataTable

            Dim dtGeo As New DataTable

            Dim req As String = "SELECT pt_creadat,pt_majdate,pt_majsrc,pt_datemes,pt_dateins  FROM " & TblStr

            Dim dtAdapt As New SQLiteDataAdapter(req, CNT)
            'remplissage de la datatable par l'adapteur
            dtAdapt.Fill(dt)


        Catch ex As Exception
        Finally
            CNT.Close()
        End Try
        Return ListofList
    End Function

    ''' <summary>
    ''' Returns the names of the tables in the database, sorted by name; the type='table' filter
    ''' excludes views and indexes. On any failure the list is returned empty or partly filled.
    ''' </summary>
    Public Function TableListToLList(Base As String) As List(Of String)
        Dim CNT As New SQLiteConnection()

        Dim LList As New List(Of String)

        Try

            'Ouverture de la base 

            CNT.ConnectionString = "DataSource=" & Base & ";"
            CNT.Open()

            Dim dt As New DataTable

            Dim req As String = "Select name From sqlite_master where type='table' order by name;"

            Dim dtAdapt As New SQLiteDataAdapter(req, CNT)
            'remplissage de la datatable par l'adapteur
            dtAdapt.Fill(dt)
            For Each r As DataRow In dt.Rows
                LList.Add(r.ItemArray(0).ToString)
            Next

        Catch ex As Exception
        Finally
            CNT.Close()
            CNT.Dispose()
        End Try
        Return LList
    End Function

    ''' <summary>
    ''' Inserts all rows at once with a single multi-row INSERT built as literal text by
    ''' Slite_LListToQuery. Returns True when the statement executes and False when opening or
    ''' executing throws. Since ListOfValues passes through Slite_LListToQuery, its first row is
    ''' removed from the caller's list.
    ''' </summary>
    Public Function Slite_AddRecordFromlistsTypes(BaseStr As String, TblStr As String, ListOfTags As List(Of String), ListOfValues As List(Of List(Of String))) As Boolean
        Dim CNT As New SQLiteConnection()
        Dim CMD As New SQLiteCommand()
        Dim GeoFlag As Boolean = False

        ' Built before the Try, so an exception while building the text reaches the caller instead
        ' of producing False.
        Dim Query As String = Slite_LListToQuery(TblStr, ListOfTags, ListOfValues)

        Debug.Print(Query)
        Try

            'Ouverture de la base 

            CNT.ConnectionString = "DataSource=" & BaseStr & ";"
            CNT.Open()
            Using CMD2 As New SQLiteCommand(Query, CNT)
                CMD2.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            CNT.Close()
            CNT.Dispose()
            Return False
        End Try

        CNT.Close()
        CNT.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Builds "INSERT INTO t(a,b) VALUES (...),(...);" with every value written as a quoted
    ''' literal. Example: tags {id, geom} and rows {header, {"1","POINT(0 0)"}} give INSERT INTO
    ''' t(id,geom) VALUES ('1',GeomFromText('POINT(0 0)',2154));.
    ''' </summary>
    Public Function Slite_LListToQuery(TblStr As String, ListOfTags As List(Of String),
                                       ListOfValues As List(Of List(Of String))) As String
        Dim ListOfField As String = "("
        Dim Stvalue As String = vbCrLf & " VALUES " & vbCrLf
        Dim Insertquery As String = "INSERT INTO " & TblStr
        'Déclaration des champs
        Dim ListValquery As String
        Dim GeoFlag As Boolean = False
        Dim GeoIndex As Integer = 100000
        Dim CCptCol As Integer = 0
        For Each Cname In ListOfTags
            ListOfField = ListOfField & Cname & ","
            ' The geom position is passed to Slite_ListToLineQuery so that value is wrapped in
            ' GeomFromText; 100000 stands for no geometry column.
            If Cname = "geom" Then GeoIndex = CCptCol : GeoFlag = True
            CCptCol += 1
        Next
        ListOfField += ")"
        ' Each name was followed by a comma, so the last ",)" is turned into ")" to drop the
        ' trailing separator.
        ListOfField = Replace(ListOfField, ",)", ")")

        ' il faut écarter la 1er ligne de colonnes
        ListOfValues.RemoveRange(0, 1)
        ' Row 0 has just been taken as the column-name row and removed in place, which alters the
        ' list the caller passed in.
        For Each Line In ListOfValues


            ListValquery += Slite_ListToLineQuery(Line, GeoIndex)
        Next
        ' Each row text ends with "," and a line break. Appending ";" and replacing that final
        ' ",<CRLF>;" leaves the statement ending in ");".
        ListValquery = Replace(ListValquery & ";", "," & vbCrLf & ";", ";")

        Debug.Print(Insertquery & ListOfField & Stvalue & ListValquery)

        Debug.Print(Insertquery & ListOfField & Stvalue & ListValquery)
        Return Insertquery & ListOfField & Stvalue & ListValquery

    End Function


    ''' <summary>
    ''' Writes many rows through parameterized commands: Operation "INSERT" builds an INSERT, and
    ''' any other value builds an UPDATE filtered by the condition fields and values. Rows before
    ''' index LineStart are skipped, so a header row at index 0 is skipped with LineStart = 1. Each
    ''' command runs in its own transaction: rows before a failing one stay committed, the failing
    ''' one is rolled back, later ones are not attempted, and the result is False.
    ''' </summary>
    Public Function Slite_Insert_FromLList_P(BaseStr As String, TblStr As String, ListOfTags As List(Of String), ListOfValues As List(Of List(Of String)),
                                               FlushOption As Boolean,
                                               Operation As String,
                                               LineStart As Integer,
                                               ListCondFIels As List(Of String),
                                              ListCondVal As List(Of String)) As Boolean

        ' The flush runs on its own connection and completes before this method opens its own.
        If FlushOption = True Then Slite_DeleteAllRecords(BaseStr, TblStr)
        Dim ListOfTypes As New List(Of List(Of String))
        ' The declared column types drive the conversion of each string value in
        ' SQlite_Serialize_Value.
        ListOfTypes = Slite_GetColType(BaseStr, TblStr)
        Dim cs As String = "DataSource=" & BaseStr & ";"
        Dim conn As New SQLiteConnection(cs)
        conn.Open()

        ' Create a command to turn foreign key constraints off

        Dim sql As String = "PRAGMA foreign_keys = OFF"
        Dim command As New SQLiteCommand(sql, conn)
        command.ExecuteNonQuery()

        Dim ListOfCommand As New List(Of SQLiteCommand)
        Select Case Operation
            Case "INSERT"
                sql = Slite_ListTag_To_QueryString(TblStr, ListOfTags)
                ListOfCommand = SLite_Create_Param_Command(sql, ListOfTags, ListOfValues, ListOfTypes, LineStart)
            Case Else
                sql = Slite_ListTag_To_QueryWhere(TblStr, ListOfTags, ListCondFIels, ListCondVal)
                ListOfCommand = SLite_Create_Param_CommandU(sql, ListOfTags, ListOfValues, ListOfTypes, LineStart, ListCondFIels, ListCondVal)

        End Select
        ' Nothing means command building threw, for instance on a row with more values than tags;
        ' nothing is written in that case.
        If IsNothing(ListOfCommand) Then conn.Close() : Return False
        Slite_Insert_FromLList_P = True
        For Each Uncommand In ListOfCommand
            Dim transaction = conn.BeginTransaction()

            Try
                ' Commands are created without a connection, so each one is attached here before
                ' execution.
                Uncommand.Connection = conn
                Uncommand.ExecuteNonQuery()
            Catch ex As Exception
                ' En cas d'erreur SQL, annuler la transaction
                Console.WriteLine(ex.Message)
                transaction.Rollback()
                Slite_Insert_FromLList_P = False
                Exit For
            End Try
            ' Valider la transaction si aucune erreur n'est survenue
            transaction.Commit()
        Next
        conn.Close()
    End Function
    Public Function Slite_Insert_Row_FromLList_P(BaseStr As String, TblStr As String, ListOfTags As List(Of String), ListOfValues As List(Of String),
                                               FlushOption As Boolean,
                                               Operation As String,
                                               LineStart As Integer,
                                               ListCondFIels As List(Of String),
                                               ListCondVal As List(Of String)) As Boolean

        If FlushOption = True Then Slite_DeleteAllRecords(BaseStr, TblStr)
        Dim ListOfTypes As New List(Of List(Of String))
        ListOfTypes = Slite_GetColType(BaseStr, TblStr)
        Dim cs As String = "DataSource=" & BaseStr & ";"
        Dim conn As New SQLiteConnection(cs)
        conn.Open()

        Dim ListOfCommand As New List(Of SQLiteCommand)
        Dim ListOfListValues As New List(Of List(Of String))
        ListOfListValues.Add(ListOfValues)
        Select Case Operation
            Case "INSERT"
                Dim sql = Slite_ListTag_To_QueryString(TblStr, ListOfTags)
                ListOfCommand = SLite_Create_Param_Command(sql, ListOfTags, ListOfListValues, ListOfTypes, LineStart)
            Case Else
                Dim sql = Slite_ListTag_To_QueryWhere(TblStr, ListOfTags, ListCondFIels, ListCondVal)
                ListOfCommand = SLite_Create_Param_CommandU(sql, ListOfTags, ListOfListValues, ListOfTypes, LineStart, ListCondFIels, ListCondVal)

        End Select
        If IsNothing(ListOfCommand) Then conn.Close() : Return False
        Slite_Insert_Row_FromLList_P = True
        For Each Uncommand In ListOfCommand
            Dim transaction = conn.BeginTransaction()

            Try
                Uncommand.Connection = conn
                Uncommand.ExecuteNonQuery()
            Catch ex As Exception
                ' En cas d'erreur SQL, annuler la transaction
                Console.WriteLine(ex.Message)
                transaction.Rollback()
                Slite_Insert_Row_FromLList_P = False
                Exit For
            End Try
            ' Valider la transaction si aucune erreur n'est survenue
            transaction.Commit()
        Next
        conn.Close()
    End Function

    Public Function Slite_UpdateRecordFromLists(BaseStr As String, TblStr As String, ListOfTags As List(Of String), ListOfValues As List(Of List(Of String))) As Boolean

    End Function

    ''' <summary>
    ''' Empties the table with DELETE FROM after disabling foreign key checks on its own connection.
    ''' It has no error handling, so a bad path or table name raises to the caller, and it returns
    ''' True whenever it finishes.
    ''' </summary>
    Public Function Slite_DeleteAllRecords(Basestr As String, TableStr As String) As Boolean

        ' Définir la chaîne de connexion avec les options de l'instance de SQLiteConnection
        Dim cs As String = "DataSource=" & Basestr & ";"

        ' Créer une nouvelle instance de SQLiteConnection avec la chaîne de connexion
        Dim conn As New SQLiteConnection(cs)

        ' Ouvrir la connexion à la base de données
        conn.Open()

        ' Créer une commande pour désactiver la vérification des clés étrangères
        Dim sql As String = "PRAGMA foreign_keys = OFF"
        Dim command As New SQLiteCommand(sql, conn)

        ' Exécuter la commande pour désactiver la vérification des clés étrangères
        command.ExecuteNonQuery()

        ' Créer une nouvelle commande pour supprimer tous les enregistrements de la table
        sql = "DELETE FROM " & TableStr
        command = New SQLiteCommand(sql, conn)

        ' Exécuter la commande pour supprimer tous les enregistrements de la table
        command.ExecuteNonQuery()

        ' Fermer la connexion à la base de données
        conn.Close()
        Return True


    End Function
    ''' <summary>
    ''' Builds one INSERT command per row from index LineStart on, binding each value to the
    ''' parameter "@" plus the tag at the same position, which matches the placeholders from
    ''' Slite_ListTag_To_QueryString. Values are converted using the column's declared type, found
    ''' by SQlite_TrouverCar. Any exception, such as a row longer than the tag list, returns Nothing
    ''' instead of a partial list.
    ''' </summary>
    Public Function SLite_Create_Param_Command(sql As String, ListOfTag As List(Of String),
                                               ListOfValues As List(Of List(Of String)),
                                               ListOfCar As List(Of List(Of String)),
                                               LineStart As Integer) As List(Of SQLiteCommand)

        Dim Ucar As New FieldCar
        Dim ListofCommand As New List(Of SQLiteCommand)
        Try
            Dim cptline = 0
            For Each Line In ListOfValues
                If cptline >= LineStart Then
                    Dim cmd = New SQLiteCommand(sql)
                    Dim cptfield = 0
                    ' Values and tags are paired by index, so each row must list its values in the
                    ' same order as ListOfTag.
                    For Each vals In Line

                        Ucar = SQlite_TrouverCar(ListOfTag(cptfield), ListOfCar)
                        cmd.Parameters.AddWithValue("@" & ListOfTag(cptfield), SQlite_Serialize_Value(vals, Ucar))
                        cptfield += 1
                    Next
                    ListofCommand.Add(cmd)
                End If
                cptline += 1

            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return ListofCommand
    End Function
    Public Function SLite_Create_Param_CommandU(sql As String,
                                                ListOfTag As List(Of String),
                                               ListOfValues As List(Of List(Of String)),
                                               ListOfCar As List(Of List(Of String)),
                                               LineStart As Integer, ListCondFields As List(Of String), ListConValues As List(Of String)) As List(Of SQLiteCommand)

        Dim Ucar As New FieldCar
        Dim ListofCommand As New List(Of SQLiteCommand)
        Try
            Dim cptline = 0
            For Each Line In ListOfValues
                If cptline >= LineStart Then
                    Dim cmd = New SQLiteCommand(sql)
                    Dim cptfield = 0
                    For Each vals In Line

                        Ucar = SQlite_TrouverCar(ListOfTag(cptfield), ListOfCar)
                        cmd.Parameters.AddWithValue("@" & ListOfTag(cptfield), SQlite_Serialize_Value(vals, Ucar))
                        cptfield += 1
                    Next
                    Dim Ic As Integer = 0
                    For Each Uc In ListCondFields
                        Ucar = SQlite_TrouverCar(Uc, ListOfCar)
                        ' The "@cd" prefix keeps condition parameters apart from SET parameters,
                        ' so one column can be both updated and used in the WHERE clause.
                        cmd.Parameters.AddWithValue("@cd" & Uc, SQlite_Serialize_Value(ListConValues(Ic), Ucar))
                        Ic += 1
                    Next
                    ListofCommand.Add(cmd)
                End If
                cptline += 1


            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return ListofCommand
    End Function

    Private Sub UpdateRecordsWithParameters(tableName As String, updateFields As Dictionary(Of String, String), conditions As Dictionary(Of String, String))
        ' Connexion à la base de données SQLite
        Dim connectionString As String = "Data Source=your_database.db;Version=3;"
        Dim connection As New SQLiteConnection(connectionString)
        connection.Open()

        ' Création de la commande de mise à jour avec des paramètres
        Dim updateQuery As String = String.Format("UPDATE {0} SET ", tableName)
        Dim i As Integer = 0
        Dim command As New SQLiteCommand(connection)
        For Each field In updateFields
            If i > 0 Then
                updateQuery += ", "
            End If
            updateQuery += String.Format("{0} = @UpdateValue{1} ", field.Key, i)
            command.Parameters.AddWithValue(String.Format("@UpdateValue{0}", i), field.Value)
            i += 1
        Next
        updateQuery += "WHERE "
        ' The counter restarts for the conditions; the different prefixes keep these names
        ' distinct from the update parameters.
        i = 0
        For Each Condition In conditions
            If i > 0 Then
                updateQuery += "AND "
            End If
            updateQuery += String.Format("{0} = @ConditionValue{1} ", Condition.Key, i)
            command.Parameters.AddWithValue(String.Format("@ConditionValue{0}", i), Condition.Value)
            i += 1
        Next
        command.CommandText = updateQuery

        ' Exécution de la commande de mise à jour
        command.ExecuteNonQuery()

        ' Fermeture de la connexion
        connection.Close()
    End Sub

    ''' <summary>
    ''' Looks up a column in the [name, type] pairs from Slite_GetColType and splits its declared
    ''' type at "(": "NUMERIC(10.2)" gives Type "NUMERIC" and the Size taken from "10.2". If several
    ''' entries match, the last one wins. If none matches, the returned FieldCar has Type Nothing,
    ''' and SQlite_Serialize_Value then passes the value through unchanged.
    ''' </summary>
    Public Function SQlite_TrouverCar(FieldName As String, ListOfCar As List(Of List(Of String))) As FieldCar
        Dim UCar As New FieldCar
        For Each UneCar In ListOfCar
            If UneCar(0) = FieldName Then

                UCar.Name = UneCar(0)
                Dim ListS() = Split(UneCar(1), "(")

                UCar.Type = ListS(0)

                Try

                    ' A type without parentheses has no ListS(1), so the exception is caught and
                    ' Size stays Nothing.
                    UCar.Size = CDbl(Replace(ListS(1), ")", ""))

                Catch ex As Exception
                    Debug.Print("")
                End Try

            End If
        Next
        Return UCar

    End Function
    ''' <summary>
    ''' Converts a string to the value to bind, according to the column's base type, and returns an
    ''' untyped object. Empty text gives Nothing for every type. DATE and TIMESTAMP go through
    ''' CDate, DOUBLE and BOOL through CDbl, and BIGINT and INTEGER through CLng; a failed
    ''' conversion yields Nothing. Any other or unknown type keeps the string.
    ''' </summary>
    Public Function SQlite_Serialize_Value(Val As String, MaCar As FieldCar)
        If Val = "" Then Return Nothing
        Dim YY
        If MaCar.Type = "DATE" Then
            Try
                YY = CDate(Val)
            Catch ex As Exception
                Return Nothing
            End Try


        ElseIf MaCar.Type = "TIMESTAMP" Then
            Try
                YY = CDate(Val)
            Catch ex As Exception
                Return Nothing
            End Try


        ElseIf MaCar.Type = "NUMERIC" Then
            ' Type numérique, on vérifie le nombre de décimales
            Try
                ' The decimal count is the part of Size after the point: when Size reads "10.2" it
                ' is 2, so "3.14159" becomes 3.14. No Size means 2 decimals, and a Size without a
                ' point makes ListS(1) throw, which also falls back to 2.
                If IsNothing(MaCar.Size) Then
                    YY = Math.Round(CDbl(Val), 2)
                Else
                    Dim ss As Integer
                    Dim ListS() = Split(MaCar.Size, ".")
                    ss = ListS(1)
                    YY = Math.Round(CDbl(Val), ss)
                End If


            Catch ex As Exception
                ' If the text itself is not numeric, this CDbl throws too and the exception leaves
                ' the method; SLite_Create_Param_Command then returns Nothing.
                YY = Math.Round(CDbl(Val), 2)
            End Try


        ElseIf MaCar.Type = "DOUBLE" Then
            Try
                YY = CDbl(Val)
            Catch ex As Exception
                Return Nothing
            End Try

        ElseIf MaCar.Type = "BOOL" Then
            Try
                YY = CDbl(Val)
            Catch ex As Exception
                Return Nothing
            End Try

        ElseIf MaCar.Type = "BIGINT" Then
            Try
                YY = CLng(Val)
            Catch ex As Exception
                Return Nothing
            End Try


        ElseIf MaCar.Type = "INTEGER" Then
            Try
                YY = CLng(Val)
            Catch ex As Exception
                Return Nothing
            End Try


        ElseIf MaCar.Type = "VARCHAR" Then
            Try
                If Val = "" Then
                    YY = Nothing
                Else
                    ' Truncates to Size characters when a size was declared: "abcdef" for a
                    ' VARCHAR(3) column becomes "abc".
                    YY = Left(Val, If(IsNothing(MaCar.Size), Len(Val), CInt(MaCar.Size)))
                End If
            Catch ex As Exception
                Return Nothing
            End Try


        Else
            YY = Val

        End If
        Return YY
    End Function
    Public Function Slite_GetColType(BaseStr As String, TablStr As String) As List(Of List(Of String))
        Dim cs As String = "DataSource=" & BaseStr & ";"
        Dim T As String = TablStr
        Dim listFields As New List(Of List(Of String))
        Dim sql As String = "PRAGMA table_info(" & T & ")"
        Dim conn As New SQLiteConnection(cs)

        Dim command As New SQLiteCommand(sql, conn)
        Try

            'Ouverture de la base 


            conn.Open()


            Dim reader As SQLiteDataReader = command.ExecuteReader()
            Dim ListT As List(Of String)
            While reader.Read
                ListT = New List(Of String)
                ListT.Add(reader.Item("name").ToString)
                Dim cleanType As String = reader.Item("type").ToString
                ' Remplacer les virgules par des points dans la chaîne de caractères numériques
                cleanType = Replace(cleanType, ",", ".")
                ListT.Add(cleanType)
                listFields.Add(ListT)
            End While
            reader.Close()
            conn.Close()
        Catch ex As Exception
            conn.Close()
            Debug.Print(ex.ToString)
            Return Nothing
        End Try
        Return listFields
    End Function
    Public Function Slite_GetColName(BaseStr As String, TablStr As String) As List(Of String)
        Dim cs As String = "DataSource=" & BaseStr & ";"

        Dim T As String = TablStr
        Dim sql As String = "PRAGMA table_info(" & T & ")"
        Dim conn As New SQLiteConnection(cs)

        Dim command As New SQLiteCommand(sql, conn)
        Try

            'Ouverture de la base 


            conn.Open()

            Dim listFields As New List(Of String)
            Dim reader As SQLiteDataReader = command.ExecuteReader()
            While reader.Read
                listFields.Add(reader.Item("name").ToString)
            End While
            reader.Close()
            conn.Close()
            Return listFields
        Catch ex As Exception
            conn.Close()
            Debug.Print(ex.ToString)
            Return Nothing
        End Try

    End Function

    Public Function Slite_ListTag_To_QueryString(TablStr As String, ListOfTag As List(Of String)) As String
        Dim SQL As String = "INSERT INTO " & TablStr & "("
        Dim StValues As String = " VALUES ("
        For Each Utag In ListOfTag
            If Utag = "geom" Then
                SQL = SQL & Utag & ","

                StValues = StValues & "GeomFromText(@" & Utag & ",2154),"
            Else
                SQL = SQL & Utag & ","
                StValues = StValues & "@" & Utag & ","
            End If

        Next
        SQL = SQL & ")"
        SQL = Replace(SQL, ",)", ")")
        StValues = StValues & ")"
        StValues = Replace(StValues, ",)", ")")
        Return SQL & StValues
    End Function
    Public Function Slite_ListTag_To_QueryWhere(TablStr As String, ListOfTag As List(Of String), ListOfCondFields As List(Of String), ListOfCondValues As List(Of String)) As String
        Dim SQL As String = "UPDATE " & TablStr & " SET "
        Dim StValues As String = " WHERE "
        Dim Cpr As Integer = 0
        Dim CptWhere As Integer
        For Each Utag In ListOfTag
            If Cpr > 0 Then SQL = SQL & ", "
            If Utag = "geom" Then
                SQL = SQL & Utag & "=GeomFromText(@" & Utag & ",2154)"

            Else
                SQL = SQL & Utag & "=@" & Utag
            End If
            Cpr += 1
        Next
        CptWhere = 0
        For Each UcondFields In ListOfCondFields

            If CptWhere > 0 Then StValues = StValues & " AND "
            StValues = StValues & UcondFields & "=@cd" & UcondFields
            CptWhere += 1
        Next
        Return SQL & StValues
    End Function
    ''' <summary>
    ''' Builds a SELECT whose condition values are written into the text as quoted literals, with
    ''' single quotes doubled. Example: fields {nom, geom} and condition nom with operator LIKE and
    ''' value "L'A" give "SELECT nom, AsText(geom) FROM t WHERE nom LIKE 'L''A%'". When
    ''' ListCondFIeld is Nothing, no WHERE clause is added.
    ''' </summary>
    Public Function Slite_QueryString_Buyilder(table As String, ListFieldSelect As List(Of String),
                               ListCondFIeld As List(Of String),
                               ListCondValues As List(Of String),
                                listOperateur As List(Of String)) As String
        Dim SQL As String = "SELECT "
        Dim c = 0
        For Each Utag In ListFieldSelect
            If c > 0 Then SQL = SQL & ", "
            If Utag <> "geom" Then
                SQL = SQL & Utag
            Else
                SQL = SQL & "AsText(" & Utag & ")"
            End If


            c += 1
        Next
        SQL += " FROM " & table
        Dim ic As Integer

        If IsNothing(ListCondFIeld) Then
        Else
            SQL += " WHERE "
            ic = 0
            For Each uLcondFields In ListCondFIeld

                If ic > 0 Then SQL = SQL & "AND "
                If uLcondFields <> "geom" Then
                    ' LIKE gets a trailing "%", so it matches values that start with the given
                    ' text; any other operator string is inserted as is between field and value.
                    If listOperateur(ic) = "LIKE" Then
                        SQL = SQL & uLcondFields & " " & listOperateur(ic) & " '" & Replace(ListCondValues(ic), "'", "''") & "%'"
                    Else
                        SQL = SQL & uLcondFields & " " & listOperateur(ic) & " '" & Replace(ListCondValues(ic), "'", "''") & "'"
                    End If

                End If

                ic += 1
            Next

        End If
        Return SQL
    End Function
    ''' <summary>
    ''' Formats one row as a VALUES tuple ending in ")," plus a line break, for Slite_LListToQuery
    ''' to join. Example: {"1", "", "O'B"} with no geometry position gives ('1',NULL,'O''B'), where
    ''' empty text becomes NULL and quotes are doubled.
    ''' </summary>
    Public Function Slite_ListToLineQuery(Lists As List(Of String), indgeo As Integer) As String
        Dim Stresult As String = "("
        Dim cpt = 0
        Debug.Print(Stresult)
        For Each Val As String In Lists

            If cpt = indgeo Then
                ' The geometry value is wrapped even when empty, so an empty geometry is passed to
                ' GeomFromText rather than written as NULL.
                Stresult = Stresult & "GeomFromText('" & Replace(Val, "'", "''") & "',2154)" & ","
            Else
                If Val <> "" Then
                    Stresult = Stresult & "'" & Replace(Val, "'", "''") & "'" & ","
                Else
                    Stresult = Stresult & "NULL,"
                End If
            End If
            cpt += 1
        Next
        Stresult = Stresult & ")"
        Stresult = Replace(Stresult, ",)", ")," & vbCrLf)
        Debug.Print(Stresult)
        Return Stresult
    End Function

    ''' <summary>
    ''' Builds a SELECT over every listed column except geom, placing commas only between kept
    ''' columns: {id, geom, nom} gives "SELECT id,nom FROM t".
    ''' </summary>
    Public Function Slite_Query_Selectall_builder(TblStr As String, Listcol As List(Of String))
        Dim i As Integer = 0
        Dim SQL = "SELECT "
        For Each S In Listcol
            If i > 0 Then
                If S <> "geom" Then SQL = SQL & ","
            End If
            If S <> "geom" Then SQL = SQL & S
            If S <> "geom" Then i += 1
        Next
        SQL = SQL & " FROM " & TblStr
        Return SQL
    End Function
    ''' <summary>
    ''' Uses the same column selection as Slite_Query_Selectall_builder, but any column whose
    ''' lower-cased name contains "dat" is read as CAST(col AS TEXT), aliased back to its own name
    ''' so the DataTable column keeps the name TableToListOfList looks up. The "dat" test already
    ''' covers "date", and a name such as "update_flag" also matches.
    ''' </summary>
    Public Function Slite_Query_Selectall_builder2(TblStr As String, Listcol As List(Of String)) As String
        Dim i As Integer = 0
        Dim SQL = "SELECT "
        For Each S In Listcol
            If S <> "geom" Then
                If i > 0 Then SQL = SQL & ","
                Dim ts = S.ToLower
                If ts.Contains("date") Or ts.Contains("dat") Then
                    SQL = SQL & "CAST(" & S & " AS TEXT) AS [" & S & "]"
                Else
                    SQL = SQL & S
                End If
                i += 1
            End If


        Next
        SQL = SQL & " FROM " & TblStr
        Return SQL
    End Function
End Module
