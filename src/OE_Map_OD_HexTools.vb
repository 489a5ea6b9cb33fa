' Diagnostic helpers for finding object data in a drawing. Byte arrays are turned into hex text.
' The drawing database is probed for the IrdDscDictionary entry and for entity XData. A saved
' drawing can be written to a uniquely named temporary DXF. The search routines take DXF text as
' an array of lines, read as alternating group code and value pairs that start at an even index,
' and write everything they find through OE_Logger. DxfOut is located by reflection, so either of
' two parameter lists is accepted at run time.
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry


Public Module OE_Map_OD_HexTools

    ''' <summary>
    ''' Gives uppercase two-digit hex separated by single spaces, with no trailing space; for
    ''' example, bytes 10 and 255 give "0A FF", and Nothing gives an empty string.
    ''' </summary>
    Public Function BytesToHex(data() As Byte) As String
        If data Is Nothing Then Return ""

        Dim sb As New StringBuilder()

        For i = 0 To data.Length - 1
            sb.Append(data(i).ToString("X2"))
            If i < data.Length - 1 Then sb.Append(" ")
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds one text row per 16 bytes: a hex offset, the bytes in hex, then the same bytes as
    ''' characters, where only codes 32 to 126 print and the others show as dots.
    ''' </summary>
    Public Function DumpHex(data() As Byte) As String
        Dim sb As New StringBuilder()

        For offset = 0 To data.Length - 1 Step 16
            ' X4 only sets a minimum width, so offsets past FFFF print with five or more digits
            ' and push the columns right.
            sb.Append(offset.ToString("X4"))
            sb.Append(" : ")

            For i = 0 To 15
                If offset + i < data.Length Then
                    sb.Append(data(offset + i).ToString("X2"))
                    sb.Append(" ")
                Else
                    ' Three spaces stand in for each missing byte of a short last row, so the
                    ' character column still lines up; 20 bytes give a second row with 4 bytes and
                    ' 12 blanks.
                    sb.Append("   ")
                End If
            Next

            sb.Append(" | ")

            For i = 0 To 15
                If offset + i < data.Length Then
                    Dim b = data(offset + i)

                    If b >= 32 AndAlso b <= 126 Then
                        sb.Append(ChrW(b))
                    Else
                        sb.Append(".")
                    End If
                End If
            Next

            sb.AppendLine()
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Decodes as little-endian UTF-16; an odd trailing byte does not throw but turns into a
    ''' replacement character, while a Nothing array throws and returns an empty string.
    ''' </summary>
    Public Function TryDecodeUtf16Le(data() As Byte) As String
        Try
            Return Encoding.Unicode.GetString(data)
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Looks only at the named objects dictionary; the read-only transaction ends when it is
    ''' disposed, without a Commit.
    ''' </summary>
    Public Function HasIrdObjectData(db As Database) As Boolean
        Using tr = db.TransactionManager.StartTransaction()
            Dim nod = CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
            Return nod.Contains("IrdDscDictionary")
        End Using
    End Function


    ''' <summary>
    ''' Combines the dictionary check with a scan over every block table record for the first entity
    ''' that carries XData, then maps the two flags to a storage mode.
    ''' </summary>
    Public Function DetectObjectData(db As Database) As OdDetectionResult
        Dim result As New OdDetectionResult()

        Using tr = db.TransactionManager.StartTransaction()

            ' --- A. Dictionnaire NOD ---
            Dim nod = CType(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
            result.HasIrdDictionary = nod.Contains("IrdDscDictionary")

            ' --- B. XData : parcours des entités ---
            ' Si XData trouvé → on s'arrête.
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each btrId As ObjectId In bt
                Dim btr = CType(tr.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                For Each objId As ObjectId In btr
                    ' TryCast yields Nothing for any object that is not an Entity, and such
                    ' objects are skipped.
                    Dim ent = TryCast(tr.GetObject(objId, OpenMode.ForRead), Entity)
                    If ent Is Nothing Then Continue For
                    If ent.XData IsNot Nothing Then
                        result.HasXData = True
                        Exit For   ' Exit For (et non Exit Function → tr.Commit est appelé ci-dessous)
                    End If
                Next
                ' The inner Exit For only leaves the entity loop, so the flag is checked again
                ' here to stop scanning the remaining block records.
                If result.HasXData Then Exit For
            Next

            tr.Commit()
        End Using

        ' Déterminer le mode de stockage
        If result.HasIrdDictionary AndAlso result.HasXData Then
            result.Storage = OdStorageMode.Mixed
        ElseIf result.HasIrdDictionary Then
            result.Storage = OdStorageMode.Ird
        ElseIf result.HasXData Then
            result.Storage = OdStorageMode.XData
        Else
            result.Storage = OdStorageMode.None
        End If

        Return result
    End Function

    ''' <summary>
    ''' Finds the first group 5 pair whose value equals the handle, ignoring case, then logs pairs
    ''' from there until maxPairs are written or a later group 0 pair is reached.
    ''' </summary>
    Public Sub LogDxfBlockByHandle(lines() As String, handle As String, Optional maxPairs As Integer = 300)

        If String.IsNullOrWhiteSpace(handle) Then
            OE_Logger.Logger_ecrire_raw("Handle vide.")
            Return
        End If

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("======================================")
        OE_Logger.Logger_ecrire_raw("HANDLE : " & handle)
        OE_Logger.Logger_ecrire_raw("======================================")

        ' Stepping by 2 assumes code lines sit at even indexes; the Length - 2 bound keeps i + 1
        ' in range, and with an odd line count the last line is never read.
        For i = 0 To lines.Length - 2 Step 2
            Dim code As String = lines(i).Trim()
            Dim value As String = lines(i + 1).Trim()

            If code = "5" AndAlso value.Equals(handle, StringComparison.OrdinalIgnoreCase) Then

                OE_Logger.Logger_ecrire_raw("Bloc trouvé ligne " & CStr(i))

                Dim count = 0

                ' Logging starts at the handle pair itself, not at the object's type line that
                ' comes before it.
                For j = i To lines.Length - 2 Step 2

                    OE_Logger.Logger_ecrire_raw(lines(j).PadLeft(4) & " : " & lines(j + 1))

                    count += 1
                    If count >= maxPairs Then Exit For

                    ' The group 0 pair that ends the object is logged before the exit and counts
                    ' toward maxPairs; with the default of 300, a long object stops after 300
                    ' pairs.
                    If j > i AndAlso lines(j).Trim() = "0" Then Exit For
                Next

                Return
            End If
        Next

        OE_Logger.Logger_ecrire_raw("Handle introuvable.")

    End Sub


    ' Cherche la référence handle du dictionnaire IrdDscDictionary
    ' On cherche le code 3 / IrdDscDictionary, puis le code 350 qui suit
    Public Function FindIrdDscDictionaryHandle(lines() As String) As String
        ' The Length - 8 bound leaves at least three pairs after a match; a match closer to the
        ' end is not examined.
        For i = 0 To lines.Length - 8 Step 2
            Dim code = lines(i).Trim()
            Dim value = lines(i + 1).Trim()
            If code = "3" AndAlso value.Equals("IrdDscDictionary", StringComparison.OrdinalIgnoreCase) Then
                ' Le handle 350 suit normalement juste après
                For j = i + 2 To Math.Min(i + 40, lines.Length - 2) Step 2
                    If lines(j).Trim() = "350" Then
                        Return lines(j + 1).Trim()
                    End If
                    If lines(j).Trim() = "0" Then Exit For
                Next
            End If
        Next
        ' When a match has no 350 within range, the outer loop goes on to later matches, so
        ' Nothing means none of them had one.
        Return Nothing
    End Function


    ''' <summary>
    ''' Logs every object whose group 0 type name matches, ignoring case, together with a window of
    ''' pairs around it, and logs the count at the end.
    ''' </summary>
    Public Sub LogDxfObjectsByName2(lines() As String, dxfObjectName As String, Optional contextPairs As Integer = 80)

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("======================================")
        OE_Logger.Logger_ecrire_raw(" SEARCH DXF OBJECT : " & dxfObjectName)
        OE_Logger.Logger_ecrire_raw("======================================")

        Dim foundCount As Integer = 0

        For i = 0 To lines.Length - 2 Step 2

            Dim code As String = lines(i).Trim()
            Dim value As String = lines(i + 1).Trim()

            If code = "0" AndAlso value.Equals(dxfObjectName, StringComparison.OrdinalIgnoreCase) Then

                foundCount += 1

                OE_Logger.Logger_ecrire_raw("")
                OE_Logger.Logger_ecrire_raw("--------------------------------------")
                OE_Logger.Logger_ecrire_raw("FOUND " & dxfObjectName & " #" & foundCount.ToString())
                OE_Logger.Logger_ecrire_raw("DXF line index : " & i.ToString())
                OE_Logger.Logger_ecrire_raw("--------------------------------------")

                ' i is even, so i - 10 stays on a code line five pairs back; for example, a match
                ' at i = 4 clamps the start to 0.
                Dim startIndex As Integer = Math.Max(0, i - 10)
                ' With the default of 80 and a match at i = 100, the window ends at index 260, or
                ' at the last line if that comes first.
                Dim endIndex As Integer = Math.Min(lines.Length - 1, i + contextPairs * 2)

                For j = startIndex To endIndex Step 2

                    ' endIndex can be the final index, and this guard keeps j + 1 inside the
                    ' array.
                    If j + 1 >= lines.Length Then Exit For

                    Dim currentCode As String = lines(j).Trim()
                    ' Values are logged as stored; only the matching test trims them.
                    Dim currentValue As String = lines(j + 1)

                    OE_Logger.Logger_ecrire_raw(currentCode.PadLeft(4) & " : " & currentValue)

                    ' The j > i test means group 0 lines of the preceding object, inside the five
                    ' pairs before the match, are printed without stopping; the first 0 after the
                    ' match is logged and then ends the window.
                    If j > i AndAlso currentCode = "0" Then Exit For

                Next

            End If

        Next

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("TOTAL " & dxfObjectName & " : " & foundCount.ToString())

    End Sub


    ''' <summary>
    ''' Matches single lines, codes and values alike, that contain the pattern ignoring case, and
    ''' logs each raw line with its index in a window of contextPairs * 2 lines on each side.
    ''' </summary>
    Public Sub LogDxfLinesContaining(lines() As String, pattern As String, Optional contextPairs As Integer = 20)

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("======================================")
        OE_Logger.Logger_ecrire_raw(" SEARCH CONTAINS : " & pattern)
        OE_Logger.Logger_ecrire_raw("======================================")

        Dim foundCount As Integer = 0

        ' Steps one line at a time, so nearby matches each log their own overlapping window; an
        ' empty pattern matches every line, because IndexOf returns 0 for it.
        For i = 0 To lines.Length - 1

            Dim line As String = lines(i)

            If line.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0 Then

                foundCount += 1

                OE_Logger.Logger_ecrire_raw("")
                OE_Logger.Logger_ecrire_raw("--------------------------------------")
                OE_Logger.Logger_ecrire_raw("MATCH #" & foundCount.ToString() & " line " & i.ToString())
                OE_Logger.Logger_ecrire_raw("--------------------------------------")

                Dim startIndex As Integer = Math.Max(0, i - (contextPairs * 2))
                Dim endIndex As Integer = Math.Min(lines.Length - 1, i + (contextPairs * 2))

                For j = startIndex To endIndex
                    OE_Logger.Logger_ecrire_raw(j.ToString().PadLeft(8) & " : " & lines(j))
                Next

            End If

        Next

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("TOTAL MATCHES : " & foundCount.ToString())

    End Sub

    ''' <summary>
    ''' Performs the same search, window and stop rules as LogDxfObjectsByName2: five pairs before
    ''' each match, up to contextPairs pairs after, and an end at the next group 0.
    ''' </summary>
    Public Sub LogDxfObjectsByName(lines() As String, dxfObjectName As String, Optional contextPairs As Integer = 80)

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("======================================")
        OE_Logger.Logger_ecrire_raw(" SEARCH DXF OBJECT : " & dxfObjectName)
        OE_Logger.Logger_ecrire_raw("======================================")

        Dim foundCount As Integer = 0

        For i = 0 To lines.Length - 2 Step 2

            Dim code As String = lines(i).Trim()
            Dim value As String = lines(i + 1).Trim()

            If code = "0" AndAlso value.Equals(dxfObjectName, StringComparison.OrdinalIgnoreCase) Then

                foundCount += 1

                OE_Logger.Logger_ecrire_raw("")
                OE_Logger.Logger_ecrire_raw("--------------------------------------")
                OE_Logger.Logger_ecrire_raw("FOUND " & dxfObjectName & " #" & foundCount.ToString())
                OE_Logger.Logger_ecrire_raw("DXF line index : " & i.ToString())
                OE_Logger.Logger_ecrire_raw("--------------------------------------")

                ' Starting ten lines back keeps the window on even code lines, since the index of
                ' a match is always even.
                Dim startIndex As Integer = Math.Max(0, i - 10)
                Dim endIndex As Integer = Math.Min(lines.Length - 1, i + contextPairs * 2)

                For j = startIndex To endIndex Step 2

                    If j + 1 >= lines.Length Then Exit For

                    Dim currentCode As String = lines(j).Trim()
                    Dim currentValue As String = lines(j + 1)

                    OE_Logger.Logger_ecrire_raw(currentCode.PadLeft(4) & " : " & currentValue)

                    If j > i AndAlso currentCode = "0" Then Exit For

                Next

            End If

        Next

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("TOTAL " & dxfObjectName & " : " & foundCount.ToString())

    End Sub

    ' ============================================================
    '  DXF OUT
    ' ============================================================
    ' Appelle Database.DxfOut par réflexion pour supporter plusieurs signatures.
    Private Sub DxfOutByReflection(db As Database, dxfFile As String)

        ' Only public instance methods named DxfOut are examined, and the first one matching
        ' either parameter list is invoked; GetMethods does not promise any particular order.
        Dim t = db.GetType()

        Dim methods = t.GetMethods(BindingFlags.Instance Or BindingFlags.Public)

        For Each m In methods

            If m.Name <> "DxfOut" Then Continue For

            ' Parameter types must match exactly, so an overload with other types, or with any
            ' other count, is passed over.
            Dim pars = m.GetParameters()

            Try

                ' Signature commune classique :
                ' DxfOut(filename, decimalPlaces, dwgVersion, maintainDynamicBlocks)
                If pars.Length = 4 AndAlso
                   pars(0).ParameterType Is GetType(String) AndAlso
                   pars(1).ParameterType Is GetType(Integer) AndAlso
                   pars(2).ParameterType Is GetType(DwgVersion) AndAlso
                   pars(3).ParameterType Is GetType(Boolean) Then

                    m.Invoke(db, New Object() {
                        dxfFile,
                        16,
                        DwgVersion.AC1027,   ' AutoCAD 2013/2014 - souvent bon pour ZwCAD
                        False                ' Maintain dynamic blocks : on garde off pour parser simplement
                    })

                    ' Leaving right after a successful call keeps a later matching overload from
                    ' writing the file a second time.
                    Exit Sub
                End If

                ' Signature 3 paramètres :
                ' DxfOut(filename, decimalPlaces, dwgVersion)
                If pars.Length = 3 AndAlso
                   pars(0).ParameterType Is GetType(String) AndAlso
                   pars(1).ParameterType Is GetType(Integer) AndAlso
                   pars(2).ParameterType Is GetType(DwgVersion) Then

                    m.Invoke(db, New Object() {
                        dxfFile,
                        16,
                        DwgVersion.AC1027
                    })

                    Exit Sub
                End If

            Catch ex As Reflection.TargetInvocationException
                ' Si la méthode lève une exception interne, on la remonte proprement.
                If ex.InnerException IsNot Nothing Then
                    ' Invoke wraps errors raised inside DxfOut in TargetInvocationException;
                    ' rethrowing the inner exception hands callers the underlying error, with its
                    ' stack trace restarting here.
                    Throw ex.InnerException
                Else
                    Throw
                End If
            End Try

        Next

        ' Reached only when no DxfOut overload matched either parameter list.
        Throw New Exception("Aucune surcharge Database.DxfOut compatible trouvée par réflexion.")

    End Sub

    ''' <summary>
    ''' Writes the active drawing's database to a new DXF in an OE_MapOD folder under the user temp
    ''' path and returns the full path; an empty Filename is rejected before anything is written.
    ''' </summary>
    Public Function ExportCurrentDrawingToTempDxf() As String

        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        If String.IsNullOrWhiteSpace(db.Filename) Then
            Throw New Exception("Le dessin doit être enregistré avant la conversion DXF.")
        End If

        ' The folder is created on first use, and later exports share it.
        Dim tempFolder = Path.Combine(Path.GetTempPath(), "OE_MapOD")

        If Not Directory.Exists(tempFolder) Then
            Directory.CreateDirectory(tempFolder)
        End If

        ' The GUID in N format adds 32 hex digits without dashes, so Plan.dwg becomes Plan_
        ' followed by those digits and .dxf, and repeated exports get distinct names.
        Dim dxfFile =
            Path.Combine(
                tempFolder,
                Path.GetFileNameWithoutExtension(db.Filename) &
                "_" &
                Guid.NewGuid().ToString("N") &
                ".dxf"
            )

        DxfOutByReflection(db, dxfFile)

        Return dxfFile

    End Function

    ''' <summary>
    ''' Applies the same saved-drawing check and temporary naming as ExportCurrentDrawingToTempDxf,
    ''' then queues a command string on the document.
    ''' </summary>
    Public Function ExportCurrentDrawingToTempDxf_ByCommand() As String

        Dim doc = Application.DocumentManager.MdiActiveDocument
        Dim db = doc.Database

        If String.IsNullOrWhiteSpace(db.Filename) Then
            Throw New Exception("Le dessin doit être enregistré avant la conversion DXF.")
        End If

        Dim tempFolder = Path.Combine(Path.GetTempPath(), "OE_MapOD")

        If Not Directory.Exists(tempFolder) Then
            Directory.CreateDirectory(tempFolder)
        End If

        Dim dxfFile =
            Path.Combine(
            tempFolder,
            Path.GetFileNameWithoutExtension(db.Filename) &
            "_" &
            Guid.NewGuid().ToString("N") &
            ".dxf"
        )

        ' Désactiver la boîte de dialogue GUI
        doc.SendStringToExecute("_FILEDIA 0 ", True, False, False)

        ' SendStringToExecute only queues its string, so the queued command runs after this
        ' function has already returned the path.
        Return dxfFile
    End Function

End Module
