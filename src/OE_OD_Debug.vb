' Diagnostic dumps that log, through OE_Logger.Logger_ecrire_raw, what a drawing holds for certain
' custom records. They work either by scanning DXF text or by walking live database objects. The
' DXF side reads the file as group-code/value line pairs and gathers hex chunks from binary group
' codes. It turns those chunks into bytes with HexPartsToBytes or HexChunksToBytes and prints the
' UTF-16 and ASCII strings found in them. The database side recurses through extension
' dictionaries, nested dictionaries, Xrecords, reactors and proxy objects, printing ResultBuffer
' contents and reflecting over runtime types. Methods taking a Transaction open objects ForRead
' through it, so it must stay active for the whole call.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

Module OE_OD_Debug

    ''' <summary>
    ''' Reads a UTF-16LE string ended by a two-byte zero, starting at pos and stepping two bytes at
    ''' a time, and moves pos past the terminator so repeated calls walk consecutive strings.
    ''' Example: bytes 41 00 42 00 00 00 with pos 0 find the terminator at 4, decode four bytes as
    ''' "AB" and leave pos at 6. Zero pairs are only tested at even distances from the start. When
    ''' no terminator is found, the loop runs to the end and returns an empty string, with pos left
    ''' at the last position it reached.
    ''' </summary>
    Public Function ReadUtf16NullString(data As Byte(), ByRef pos As Integer) As String

        Dim start As Integer = pos

        While pos + 1 < data.Length

            If data(pos) = 0 AndAlso data(pos + 1) = 0 Then

                ' A terminator right at start gives len 0, so an empty string is returned while
                ' pos still advances by two.
                Dim len As Integer = pos - start

                Dim s As String = ""

                If len > 0 Then
                    s = Encoding.Unicode.GetString(data, start, len)
                End If

                pos = pos + 2 ' skip UTF16 NULL
                Return s
            End If

            pos += 2
        End While

        Return ""
    End Function

    ''' <summary>
    ''' Scans a DXF file for objects whose 0 code names one of the two record types. For each, it
    ''' collects the handle (code 5) and every 310 hex chunk up to the next 0 code, then logs a
    ''' header and the strings found in the joined bytes. Reading with ReadAllLines relies on the
    ''' layout of one group code line followed by one value line.
    ''' </summary>
    Public Sub AnalyseDxfIrdObjects(dxfPath As String)

        Dim lines = IO.File.ReadAllLines(dxfPath)

        Dim i As Integer = 0

        ' The outer scan advances one line at a time, so every line is tested as a possible code
        ' line, not just even-indexed ones.
        While i <= lines.Length - 2

            Dim code = lines(i).Trim()
            Dim value = lines(i + 1).Trim()

            If code = "0" AndAlso
           (value = "IRD_DSC_RECORD" OrElse
            value = "IRD_OBJ_RECORD") Then

                Dim objType As String = value
                Dim handle As String = ""

                Dim bytesParts As New List(Of String)

                ' Skips the 0/type pair; from here the inner loop walks pair by pair.
                i += 2

                While i < lines.Length - 1

                    Dim c = lines(i).Trim()
                    Dim v = lines(i + 1).Trim()

                    If c = "0" Then
                        ' Stepping back two lines, followed by the outer one-line step, leaves i
                        ' one line before this 0 code. The next outer pass therefore reaches it
                        ' and the following record is not skipped.
                        i -= 2
                        Exit While
                    End If

                    If c = "5" Then
                        handle = v
                    End If

                    If c = "310" Then
                        bytesParts.Add(v)
                    End If

                    i += 2
                End While

                OE_Logger.Logger_ecrire_raw("")
                OE_Logger.Logger_ecrire_raw("====================================")
                OE_Logger.Logger_ecrire_raw("OBJET DXF : " & objType)
                OE_Logger.Logger_ecrire_raw("HANDLE   : " & handle)
                OE_Logger.Logger_ecrire_raw("NB 310   : " & bytesParts.Count)

                ' All 310 chunks are concatenated before conversion, so the byte stream spans
                ' chunk boundaries. A record without 310 codes yields an empty array, and
                ' DumpAllUtf16Strings then logs nothing beyond the header.
                Dim data = HexPartsToBytes(bytesParts)

                OE_Logger.Logger_ecrire_raw("BYTES    : " & data.Length)

                DumpAllUtf16Strings(data)

            End If

            i += 1
        End While

    End Sub

    ''' <summary>
    ''' Joins hex chunks, strips spaces and converts each pair of characters to a byte. Example:
    ''' parts "0A 1" and "F" become "0A1F", giving bytes 0A and 1F. A trailing odd character is
    ''' ignored because the array length uses integer division, and an empty input gives an empty
    ''' array. A non-hex pair makes Convert.ToByte throw FormatException.
    ''' </summary>
    Public Function HexPartsToBytes(parts As List(Of String)) As Byte()

        Dim hex = String.Join("", parts).Replace(" ", "")

        Dim data(hex.Length \ 2 - 1) As Byte

        For i = 0 To data.Length - 1
            data(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next

        Return data

    End Function

    ''' <summary>
    ''' Logs each entry's key, runtime type and handle, adds the original names and owner for proxy
    ''' objects, and descends into nested dictionaries with four more spaces of indent per level. An
    ''' entry that cannot be opened is logged and skipped, so one bad entry doesn't stop the walk.
    ''' Nothing tracks visited dictionaries here, so the depth follows the dictionary nesting.
    ''' </summary>
    Public Sub DumpDictionaryRecursive(dict As DBDictionary,
                                   tr As Transaction,
                                   level As Integer)

        Dim indent As String = New String(" "c, level * 4)

        For Each entry As DBDictionaryEntry In dict

            OE_Logger.Logger_ecrire_raw($"{indent}KEY : {entry.Key}")

            Dim obj As DBObject = Nothing

            Try
                obj = tr.GetObject(entry.Value, OpenMode.ForRead)
            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw($"{indent}Erreur : {ex.Message}")
                Continue For
            End Try

            OE_Logger.Logger_ecrire_raw($"{indent}Type : {obj.GetType().FullName}")
            OE_Logger.Logger_ecrire_raw($"{indent}Handle : {obj.Handle.ToString()}")

            If TypeOf obj Is ProxyObject Then

                Dim p As ProxyObject = CType(obj, ProxyObject)

                OE_Logger.Logger_ecrire_raw($"{indent}Proxy DXF : {p.OriginalDxfName}")
                OE_Logger.Logger_ecrire_raw($"{indent}Proxy Class : {p.OriginalClassName}")
                OE_Logger.Logger_ecrire_raw($"{indent}Owner : {p.OwnerId.ToString()}")

            End If

            If TypeOf obj Is DBDictionary Then
                DumpDictionaryRecursive(CType(obj, DBDictionary), tr, level + 1)
            End If

            OE_Logger.Logger_ecrire_raw("")

        Next

    End Sub


    ''' <summary>
    ''' Logs every null-terminated UTF-16 string in data with its starting offset in four hex digits
    ''' and a running index, e.g. "0002 [0] = AB". A leading 01 00 pair is logged as a marker and
    ''' skipped, so the first string begins at offset 2.
    ''' </summary>
    Public Sub DumpAllUtf16Strings(data As Byte())

        Dim start As Integer = 0

        If data.Length >= 2 AndAlso data(0) = &H1 AndAlso data(1) = &H0 Then
            OE_Logger.Logger_ecrire_raw("Marker début : 01 00")
            start = 2
        End If

        Dim idx As Integer = 0
        Dim pos As Integer = start

        While pos < data.Length

            Dim stringStart As Integer = pos
            Dim s As String = ReadUtf16NullString(data, pos)

            OE_Logger.Logger_ecrire_raw(stringStart.ToString("X4") & " [" & idx & "] = " & s)

            idx += 1

            If pos >= data.Length Then Exit While
            ' Stops when ReadUtf16NullString made no progress, which happens when a single byte
            ' remains at an odd length; without this check that position would be read again
            ' endlessly.
            If pos = stringStart Then Exit While
        End While

    End Sub


    ''' <summary>
    ''' Logs each XData TypedValue of the entity with its type code. Byte arrays are logged with
    ''' their length and then passed to OE_Map_OD_HexTools.DumpHex, and other values go through
    ''' Convert.ToString. A Nothing XData buffer logs a single notice and returns.
    ''' </summary>
    Public Sub DumpXData(ent As Entity, ed As Editor)

        OE_Logger.Logger_ecrire_raw(vbLf & vbLf & "--- XDATA ---")

        Dim rb As ResultBuffer = ent.XData

        If rb Is Nothing Then
            OE_Logger.Logger_ecrire_raw(vbLf & "Aucune XData.")
            Exit Sub
        End If

        For Each tv As TypedValue In rb

            OE_Logger.Logger_ecrire_raw(vbLf & "Code " & tv.TypeCode & " = ")

            If TypeOf tv.Value Is Byte() Then

                Dim bin As Byte() = CType(tv.Value, Byte())

                OE_Logger.Logger_ecrire_raw("BYTE[" & bin.Length & "]")

                OE_Logger.Logger_ecrire_raw(vbLf & OE_Map_OD_HexTools.DumpHex(bin))

            Else
                OE_Logger.Logger_ecrire_raw(Convert.ToString(tv.Value))
            End If

        Next

    End Sub

    ''' <summary>
    ''' Opens the entity's extension dictionary for read in the given transaction and hands it to
    ''' the four-parameter DumpDictionary at level 0. A null id and an object that is not a
    ''' DBDictionary each log a notice and stop.
    ''' </summary>
    Public Sub DumpExtensionDictionary(ent As Entity,
                                   tr As Transaction,
                                   ed As Editor)

        OE_Logger.Logger_ecrire_raw(vbLf & vbLf & "--- EXTENSION DICTIONARY ---")

        If ent.ExtensionDictionary.IsNull Then
            OE_Logger.Logger_ecrire_raw(vbLf & "Aucun ExtensionDictionary.")
            Exit Sub
        End If

        Dim dict As DBDictionary =
        TryCast(tr.GetObject(
            ent.ExtensionDictionary,
            OpenMode.ForRead),
        DBDictionary)

        If dict Is Nothing Then
            OE_Logger.Logger_ecrire_raw(vbLf & "ExtensionDictionary illisible.")
            Exit Sub
        End If

        ' With four arguments, VB overload resolution prefers the overload that needs no optional
        ' parameter, so this call reaches the DumpDictionary without a visited set.
        DumpDictionary(dict, tr, ed, 0)

    End Sub

    ''' <summary>
    ''' Walks a dictionary recursively, logging key and type per entry and routing each opened
    ''' object by type. Nested dictionaries recurse at level plus one, Xrecords go to DumpXRecord,
    ''' and everything else goes to DumpDBObjectRaw with the current indent. Open failures are
    ''' logged and the entry is skipped. Unlike the five-parameter overload below, this one keeps no
    ''' visited set or depth limit.
    ''' </summary>
    Public Sub DumpDictionary(dict As DBDictionary,
                          tr As Transaction,
                          ed As Editor,
                          level As Integer)

        Dim indent As String = New String(" "c, level * 4)

        For Each entry As DBDictionaryEntry In dict

            OE_Logger.Logger_ecrire_raw(vbLf & indent & "- KEY : " & entry.Key)

            Dim obj As DBObject = Nothing

            Try
                obj = tr.GetObject(entry.Value, OpenMode.ForRead)
            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw(vbLf & indent & "  ERREUR ouverture : " & ex.Message)
                Continue For
            End Try

            OE_Logger.Logger_ecrire_raw(vbLf & indent & "  Type : " & obj.GetType().FullName)

            ' ===== SOUS DICT =====
            If TypeOf obj Is DBDictionary Then

                ' Four arguments again select this same overload, so the recursion stays in the
                ' variant without cycle tracking.
                DumpDictionary(CType(obj, DBDictionary),
                                       tr,
                                       ed,
                                       level + 1)

                ' ===== XRECORD =====
            ElseIf TypeOf obj Is Xrecord Then

                DumpXRecord(CType(obj, Xrecord), ed, indent)

            Else

                DumpDBObjectRaw(obj, indent)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Logs every TypedValue of the Xrecord under the caller's indent. Byte arrays are shown as
    ''' their length plus OE_Map_OD_HexTools.DumpHex output, and other values go through
    ''' Convert.ToString. An Xrecord whose Data is Nothing logs only its heading.
    ''' </summary>
    Public Sub DumpXRecord(xr As Xrecord,
                       ed As Editor,
                       indent As String)

        OE_Logger.Logger_ecrire_raw(vbLf & indent & "  XRecord :")

        If xr.Data Is Nothing Then Exit Sub

        For Each tv As TypedValue In xr.Data

            OE_Logger.Logger_ecrire_raw(vbLf & indent & "    Code " & tv.TypeCode & " = ")

            If TypeOf tv.Value Is Byte() Then

                Dim bin As Byte() = CType(tv.Value, Byte())

                OE_Logger.Logger_ecrire_raw("BYTE[" & bin.Length & "]")

                OE_Logger.Logger_ecrire_raw(vbLf & OE_Map_OD_HexTools.DumpHex(bin))

            Else
                OE_Logger.Logger_ecrire_raw(Convert.ToString(tv.Value))
            End If

        Next

    End Sub

    ''' <summary>
    ''' Logs type, ObjectId, handle and whether the object is a ProxyObject. For proxies it also
    ''' logs the original class and DXF names and a reflection listing from DumpProxyReflection.
    ''' </summary>
    Public Sub DumpDBObjectRaw(obj As DBObject,
                           indent As String)

        OE_Logger.Logger_ecrire_raw(vbLf & indent & "  Objet brut : " &
              obj.GetType().FullName)

        OE_Logger.Logger_ecrire_raw(vbLf & indent & "  ObjectId : " &
              obj.ObjectId.ToString())

        OE_Logger.Logger_ecrire_raw(vbLf & indent & "  Handle   : " &
              obj.Handle.ToString())

        OE_Logger.Logger_ecrire_raw(vbLf & indent & "  IsAProxy : " &
              (TypeOf obj Is ProxyObject))

        If TypeOf obj Is ProxyObject Then

            Dim pobj As ProxyObject = CType(obj, ProxyObject)

            OE_Logger.Logger_ecrire_raw(vbLf & indent & "  ===== PROXY OBJECT INFO =====")
            OE_Logger.Logger_ecrire_raw(vbLf & indent & "  Proxy type : " & pobj.GetType().FullName)

            ' Each original-name read sits in its own Try, so a failure on the class name still
            ' lets the DXF name and the reflection dump run.
            Try
                OE_Logger.Logger_ecrire_raw(vbLf & indent & "  OriginalClassName : " & pobj.OriginalClassName)
            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw(vbLf & indent & "  OriginalClassName inaccessible : " & ex.Message)
            End Try

            Try
                OE_Logger.Logger_ecrire_raw(vbLf & indent & "  OriginalDxfName : " & pobj.OriginalDxfName)
            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw(vbLf & indent & "  OriginalDxfName inaccessible : " & ex.Message)
            End Try

            DumpProxyReflection(pobj, indent)
        End If

    End Sub

    Public Sub ScanDxfObjects(lines As String())

        Dim i As Integer = 0

        While i < lines.Length - 1

            Dim code As String = lines(i).Trim()
            Dim value As String = lines(i + 1).Trim()

            If code = "0" Then

                Dim objectType As String = value
                Dim objectStart As Integer = i
                Dim nextObjectIndex As Integer =
                FindNextObject(lines, i + 2)

                AnalyseDxfObject(lines, objectStart, nextObjectIndex, objectType)

                ' FindNextObject starts at i + 2 and returns at least that or lines.Length, so
                ' each jump makes progress and lines.Length ends the loop.
                i = nextObjectIndex
            Else
                i += 2
            End If

        End While

    End Sub

    ''' <summary>
    ''' Returns the index of the next code line equal to 0, checking only every second line from
    ''' startIndex. When none is found it returns lines.Length, so callers can use the result as an
    ''' exclusive end.
    ''' </summary>
    Public Function FindNextObject(lines As String(),
                               startIndex As Integer) As Integer

        For i As Integer = startIndex To lines.Length - 2 Step 2

            If lines(i).Trim() = "0" Then
                Return i
            End If
        Next

        Return lines.Length

    End Function

    ''' <summary>
    ''' Collects, from the pairs after the object's 0 code and before endIndex, the handle (5),
    ''' subclass markers (100), 1000 strings, 1004 chunks and 310/311 chunks. The object is logged
    ''' only when the type, a subclass marker or a 1000 string contains one of the tested markers,
    ''' compared in upper case; otherwise it returns without output. The 1004 and 310/311 chunks are
    ''' decoded separately, each through HexChunksToBytes and DumpDecodedBytes.
    ''' </summary>
    Public Sub AnalyseDxfObject(lines As String(),
                            startIndex As Integer,
                            endIndex As Integer,
                            objectType As String)

        Dim handle As String = ""
        Dim classes As New List(Of String)
        Dim x1000 As New List(Of String)
        Dim x1004 As New List(Of String)
        Dim x310 As New List(Of String)

        Dim i As Integer = startIndex + 2

        ' The bound i < endIndex - 1 keeps the value line i + 1 inside the range, so a pair never
        ' reads into the next object.
        While i < endIndex - 1

            Dim code As String = lines(i).Trim()
            Dim value As String = lines(i + 1).Trim()

            Select Case code

                Case "5"
                    ' A repeated code 5 keeps the last value seen.
                    handle = value

                Case "100"
                    classes.Add(value)

                Case "1000"
                    x1000.Add(value)

                Case "1004"
                    x1004.Add(value)

                Case "310", "311"
                    ' 310 and 311 chunks share one list and are joined into a single byte stream
                    ' in file order.
                    x310.Add(value)

            End Select

            i += 2

        End While

        If Not objectType.ToUpper.Contains("IRD_DSC_RECORD") AndAlso
        Not classes.Any(Function(c) c.ToUpper.Contains("IRDDSCRECORD")) AndAlso
        Not x1000.Any(Function(s) s.ToUpper.Contains("-_-ADE")) Then
            Exit Sub
        End If

        OE_Logger.Logger_ecrire_raw(vbCrLf & "--------------------------------")
        OE_Logger.Logger_ecrire_raw(vbCrLf & "ObjectType : " & objectType)
        OE_Logger.Logger_ecrire_raw(vbCrLf & "Handle     : " & handle)

        If classes.Count > 0 Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & "Classes    : " & String.Join(" / ", classes))
        End If

        For Each s In x1000
            OE_Logger.Logger_ecrire_raw(vbCrLf & "1000       : " & s)
        Next

        If x1004.Count > 0 Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & "1004 blocks : " & x1004.Count)
            Dim d1004 As Byte() = HexChunksToBytes(x1004)
            DumpDecodedBytes(d1004, "1004")
        End If

        If x310.Count > 0 Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & "310/311 blocks : " & x310.Count)
            Dim d310 As Byte() = HexChunksToBytes(x310)
            DumpDecodedBytes(d310, "310/311")
        End If

    End Sub

    ''' <summary>
    ''' Joins chunks, removes all whitespace and converts each two-character pair to a byte.
    ''' Example: chunks "A1 " and "B" give "A1B", whose odd final character is dropped, leaving the
    ''' single byte A1. Non-hex characters make Convert.ToByte throw FormatException to the caller.
    ''' </summary>
    Public Function HexChunksToBytes(chunks As List(Of String)) As Byte()

        Dim raw = String.Join("", chunks)
        raw = System.Text.RegularExpressions.Regex.Replace(raw, "\s+", "")

        'CAD peut couper un octet sur deux lignes
        If raw.Length Mod 2 = 1 Then
            raw = raw.Substring(0, raw.Length - 1)
        End If

        Dim data(raw.Length \ 2 - 1) As Byte

        For i As Integer = 0 To data.Length - 1
            data(i) = Convert.ToByte(raw.Substring(i * 2, 2), 16)
        Next

        Return data

    End Function

    ''' <summary>
    ''' Logs the ExtractUtf16Strings results under a heading, numbered from 0.
    ''' </summary>
    Public Sub DumpOdDefinitionStrings(data As Byte())

        OE_Logger.Logger_ecrire_raw(vbCrLf & "----- OD DEFINITION STRINGS -----")

        Dim strings = ExtractUtf16Strings(data)

        For i As Integer = 0 To strings.Count - 1
            OE_Logger.Logger_ecrire_raw(vbCrLf & "[" & i & "] " & strings(i))
        Next

    End Sub

    ''' <summary>
    ''' Logs one decoded block several ways under its label: byte count, numbered UTF-16 strings,
    ''' full hex, the whole block decoded as UTF-16, the UTF-16 strings again, and printable ASCII
    ''' runs. ExtractUtf16Strings runs twice on the same data, so both UTF-16 lists match.
    ''' </summary>
    Public Sub DumpDecodedBytes(data As Byte(), label As String)

        OE_Logger.Logger_ecrire_raw(vbCrLf & label & " Bytes : " & data.Length)

        DumpOdDefinitionStrings(data)

        OE_Logger.Logger_ecrire_raw(vbCrLf & label & " HEX FULL : " & BytesToHex(data))

        OE_Logger.Logger_ecrire_raw(vbCrLf & label & " UTF16 FULL :")
        ' Encoding.Unicode decodes little-endian pairs, and an odd final byte becomes a
        ' replacement character rather than an error.
        OE_Logger.Logger_ecrire_raw(vbCrLf & System.Text.Encoding.Unicode.GetString(data))

        OE_Logger.Logger_ecrire_raw(vbCrLf & label & " UTF16 strings :")
        For Each s In ExtractUtf16Strings(data)
            OE_Logger.Logger_ecrire_raw(vbCrLf & "  UTF16 = " & s)
        Next

        OE_Logger.Logger_ecrire_raw(vbCrLf & label & " ASCII strings :")
        For Each s In ExtractAsciiStrings(data)
            OE_Logger.Logger_ecrire_raw(vbCrLf & "  ASCII = " & s)
        Next

    End Sub

    ''' <summary>
    ''' Decodes the whole block as UTF-16LE, splits on U+0000 and keeps trimmed pieces of at least
    ''' two characters that pass IsMostlyPrintable, then removes duplicates. Example: text "AB",
    ''' NUL, NUL, "C" yields pieces "AB", "" and "C", of which only "AB" is kept. Any exception is
    ''' swallowed, and the list built so far is returned.
    ''' </summary>
    Public Function ExtractUtf16Strings(data As Byte()) As List(Of String)

        Dim result As New List(Of String)

        Try
            Dim txt As String = System.Text.Encoding.Unicode.GetString(data)

            'CAD/OD écrit ses définitions comme une longue chaîne de mots UTF16.
            Dim parts = txt.Split(ControlChars.NullChar)

            For Each part In parts
                Dim s = part.Trim()

                If s.Length >= 2 AndAlso IsMostlyPrintable(s) Then
                    result.Add(s)
                End If
            Next

        Catch
        End Try

        Return result.Distinct().ToList()

    End Function

    ''' <summary>
    ''' Collects runs of at least three bytes in the printable ASCII range 32 to 126, ending a run
    ''' at any other byte, then removes duplicates. Example: 41 42 43 00 44 45 gives only "ABC",
    ''' since "DE" is too short.
    ''' </summary>
    Public Function ExtractAsciiStrings(data As Byte()) As List(Of String)

        Dim result As New List(Of String)
        Dim current As New StringBuilder()

        For Each b In data

            If b >= 32 AndAlso b <= 126 Then
                current.Append(ChrW(b))
            Else
                If current.Length >= 3 Then
                    result.Add(current.ToString())
                End If
                current.Clear()
            End If

        Next

        ' Flushes a run that reaches the end of data, since no terminating byte closes it.
        If current.Length >= 3 Then
            result.Add(current.ToString())
        End If

        Return result.Distinct().ToList()

    End Function

    ''' <summary>
    ''' True when the count of non-control characters reaches 80 percent of the length, rounded by
    ''' CInt, and never fewer than two. Example: length 10 needs 8, and length 3 gives CInt(2.4) =
    ''' 2. Length 1 needs 2 and so always fails.
    ''' </summary>
    Public Function IsMostlyPrintable(s As String) As Boolean

        Dim okChars As Integer = 0

        For Each c In s
            If Not Char.IsControl(c) Then okChars += 1
        Next

        Return okChars >= Math.Max(2, CInt(s.Length * 0.8))

    End Function

    ''' <summary>
    ''' Lists every public property of the proxy's runtime type with its type name and, for
    ''' non-indexed ones, its current value. It then names the public methods of that type. A getter
    ''' that throws is logged as an error for that property and the listing continues.
    ''' </summary>
    Public Sub DumpProxyReflection(proxy As ProxyObject,
                               indent As String)

        OE_Logger.Logger_ecrire_raw(vbLf & indent & "  ===== REFLECTION PROXY =====")

        Dim t As Type = proxy.GetType()

        For Each p As System.Reflection.PropertyInfo In t.GetProperties()
            OE_Logger.Logger_ecrire_raw(vbLf & indent & "  Property : " & p.Name & " / " & p.PropertyType.FullName)

            Try
                If p.GetIndexParameters().Length = 0 Then
                    Dim v = p.GetValue(proxy, Nothing)

                    If v Is Nothing Then
                        OE_Logger.Logger_ecrire_raw(" = <Nothing>")
                    Else
                        OE_Logger.Logger_ecrire_raw(" = " & v.ToString())
                    End If
                End If
            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw(" = ERREUR : " & ex.Message)
            End Try

        Next

        For Each m As System.Reflection.MethodInfo In t.GetMethods()
            ' Filtering on DeclaringType leaves out methods inherited from base types and keeps
            ' those the runtime type declares or overrides.
            If m.DeclaringType Is t Then
                OE_Logger.Logger_ecrire_raw(vbLf & indent & "  Method : " & m.Name)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Recursively logs an object reachable from id: its handle, type, RX class names and XData. It
    ''' then follows the extension dictionary, each persistent reactor and, for dictionaries, every
    ''' entry, each at level plus one. The shared visited set makes each ObjectId print at most once
    ''' per walk, so a second path to the same object logs a stop line instead. No object deeper
    ''' than level 10 is opened, and Xrecords have their Data dumped through DumpResultBuffer.
    ''' </summary>
    Public Sub DumpDBObjectDeep(
    id As ObjectId,
    tr As Transaction,
    ed As Editor,
    level As Integer,
    visited As HashSet(Of ObjectId))

        Dim indent As String = New String(" "c, level * 4)

        If id.IsNull OrElse Not id.IsValid Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "ObjectId invalide/null : " & id.ToString())
            Exit Sub
        End If

        If visited.Contains(id) Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "STOP déjà visité : " & id.ToString())
            Exit Sub
        End If

        ' The id is marked before the depth check, so an object first reached past level 10 is
        ' recorded as visited, and later paths to it stop at the visited check.
        visited.Add(id)

        If level > 10 Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "STOP profondeur max")
            Exit Sub
        End If

        Dim obj As DBObject = Nothing

        Try
            obj = tr.GetObject(id, OpenMode.ForRead)
        Catch ex As Exception
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "ERREUR ouverture : " & ex.Message)
            Exit Sub
        End Try

        OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "===== DBObject =====")
        OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "ObjectId : " & id.ToString())
        OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "Handle   : " & obj.Handle.ToString())
        OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "Type     : " & obj.GetType().FullName)

        If obj.GetRXClass() IsNot Nothing Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "RXClass  : " & obj.GetRXClass().Name)
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "DXFName  : " & obj.GetRXClass().DxfName)
        End If

        If obj.XData IsNot Nothing Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "----- XDATA -----")
            DumpResultBuffer(obj.XData, ed, level + 1)
        End If

        If Not obj.ExtensionDictionary.IsNull Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "----- EXTENSION DICTIONARY -----")
            DumpDBObjectDeep(
            obj.ExtensionDictionary,
            tr,
            ed,
            level + 1,
            visited)
        End If


        ' Each reactor id is dumped as its own subtree with the same visited set, so reactor links
        ' that lead back to this object end at the visited check.
        Dim reactors As ObjectIdCollection = obj.GetPersistentReactorIds()

        If reactors IsNot Nothing AndAlso reactors.Count > 0 Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "----- PERSISTENT REACTORS -----")

            For Each rid As ObjectId In reactors
                DumpDBObjectDeep(
                rid,
                tr,
                ed,
                level + 1,
                visited)
            Next
        End If

        If TypeOf obj Is DBDictionary Then

            Dim dict As DBDictionary = CType(obj, DBDictionary)

            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "----- DICTIONARY ENTRIES -----")

            For Each entry As DBDictionaryEntry In dict
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "KEY : " & entry.Key)
                DumpDBObjectDeep(
                entry.Value,
                tr,
                ed,
                level + 1,
                visited)
            Next

        ElseIf TypeOf obj Is Xrecord Then

            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "----- XRECORD DATA -----")
            DumpResultBuffer(
            CType(obj, Xrecord).Data,
            ed,
            level + 1)

        End If

    End Sub

    ''' <summary>
    ''' Five-argument form of the dictionary walk. It carries a visited set of dictionary ids, stops
    ''' past level 20, and logs id, handle, type and RX class names per entry. Nested dictionaries
    ''' recurse with the same set, and Xrecord data goes to DumpResultBuffer. Proxy objects also get
    ''' their original class, application description, flags, a reflection dump and the
    ''' GetBinaryDataForKey probes. Only dictionaries enter the visited set, so a non-dictionary
    ''' object referenced twice is logged twice.
    ''' </summary>
    Public Sub DumpDictionary(
    dict As DBDictionary,
    tr As Transaction,
    ed As Editor,
    level As Integer,
    Optional visited As HashSet(Of ObjectId) = Nothing)

        ' Creating the set here lets the top call omit it; recursive calls pass it on, so every
        ' level shares one set.
        If visited Is Nothing Then
            visited = New HashSet(Of ObjectId)()
        End If

        If level > 20 Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & New String(" "c, level * 4) & "STOP : profondeur max atteinte")
            Exit Sub
        End If

        Dim indent As String = New String(" "c, level * 4)

        ' A dictionary already in the set is reported and skipped, which ends cycles between
        ' dictionaries.
        If visited.Contains(dict.ObjectId) Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "STOP : dictionnaire déjà parcouru " & dict.ObjectId.ToString())
            Exit Sub
        End If

        visited.Add(dict.ObjectId)

        For Each entry As DBDictionaryEntry In dict

            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "- KEY : " & entry.Key)

            Dim obj As DBObject = Nothing

            Try
                obj = tr.GetObject(entry.Value, OpenMode.ForRead)
            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  ERREUR ouverture : " & ex.Message)
                Continue For
            End Try

            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  ObjectId : " & entry.Value.ToString())
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  Handle   : " & obj.Handle.ToString())
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  Type     : " & obj.GetType().FullName)

            If obj.GetRXClass() IsNot Nothing Then
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  RXClass  : " & obj.GetRXClass().Name)
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  DXFName  : " & obj.GetRXClass().DxfName)
            End If

            If TypeOf obj Is DBDictionary Then

                DumpDictionary(CType(obj, DBDictionary), tr, ed, level + 1, visited)

            ElseIf TypeOf obj Is Xrecord Then

                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  XRECORD :")
                DumpResultBuffer(CType(obj, Xrecord).Data, ed, level + 1)
            ElseIf TypeOf obj Is ProxyObject Then

                Dim Proxy As ProxyObject = CType(obj, ProxyObject)

                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  ===== PROXY OBJECT =====")

                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  Proxy original class : " & Proxy.OriginalClassName)
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  Application          : " & Proxy.ApplicationDescription)
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  Proxy flags          : " & Proxy.ProxyFlags.ToString())

                DumpObjectProperties(Proxy, indent & "  ")
                TryProxyBinaryKeys(Proxy, indent & "  ")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Logs the runtime type name, then each non-indexed public property value, with a getter
    ''' failure logged in place of the value. It then lists every public method, inherited ones
    ''' included, as name and parameter list, using short parameter type names and no return type,
    ''' e.g. Equals(Object obj).
    ''' </summary>
    Public Sub DumpObjectProperties(o As Object, indent As String)

        Dim t As Type = o.GetType()

        OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "Reflection Type : " & t.FullName)

        For Each p In t.GetProperties()

            Try
                If p.GetIndexParameters().Length = 0 Then
                    Dim v = p.GetValue(o, Nothing)
                    OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "Property " & p.Name & " = " &
                          (If(v Is Nothing, "<Nothing>", v.ToString())))
                End If
            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "Property " & p.Name & " = <Erreur : " & ex.Message & ">")
            End Try

        Next

        OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "===== METHODS =====")

        For Each m In t.GetMethods()

            Dim sig As String = m.Name & "("

            Dim firstParam As Boolean = True

            For Each p In m.GetParameters()

                ' firstParam puts the separator only between parameters, so a method with none
                ' logs Name().
                If Not firstParam Then sig &= ", "

                firstParam = False

                sig &= p.ParameterType.Name & " " & p.Name

            Next

            sig &= ")"

            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & sig)

        Next

    End Sub

    ''' <summary>
    ''' Logs each TypedValue with a running index and its type code. Byte arrays add their length,
    ''' space-separated hex from BytesToHex and a UTF-16 reading from DecodeUtf16; other values use
    ''' ToString or the word Nothing. Example: bytes 41 00 at index 0 with code 310 log "[0]
    ''' TypeCode=310 | BinaryLength=2 | HEX=41 00 | UTF16=A".
    ''' </summary>
    Public Sub DumpResultBuffer(rb As ResultBuffer,
                            ed As Editor,
                            level As Integer)

        Dim indent As String = New String(" "c, level * 4)

        If rb Is Nothing Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "Nothing")
            Exit Sub
        End If

        Dim index As Integer = 0

        For Each tv As TypedValue In rb

            If TypeOf tv.Value Is Byte() Then

                Dim bytes As Byte() = CType(tv.Value, Byte())
                Dim txt As String = DecodeUtf16(bytes)

                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "[" & index & "] " &
                      "TypeCode=" & tv.TypeCode &
                      " | BinaryLength=" & bytes.Length &
                      " | HEX=" & BytesToHex(bytes) &
                      " | UTF16=" & txt)

            Else

                Dim valTxt As String
                If tv.Value Is Nothing Then
                    valTxt = "Nothing"
                Else
                    valTxt = tv.Value.ToString()
                End If

                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "[" & index & "] " &
                      "TypeCode=" & tv.TypeCode &
                      " | Value=" & valTxt)

            End If

            index += 1

        Next

    End Sub

    ''' <summary>
    ''' Formats each byte as two upper-case hex digits separated by single spaces, e.g. {10, 255}
    ''' gives "0A FF". Nothing and an empty array both give an empty string.
    ''' </summary>
    Public Function BytesToHex(data As Byte()) As String

        If data Is Nothing Then Return ""

        Dim sb As New StringBuilder()

        For i As Integer = 0 To data.Length - 1

            sb.Append(data(i).ToString("X2"))

            If i < data.Length - 1 Then
                sb.Append(" ")
            End If

        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Decodes as UTF-16LE and returns an empty string for Nothing or when decoding throws, so
    ''' callers can log the result without checks.
    ''' </summary>
    Public Function DecodeUtf16(data As Byte()) As String

        If data Is Nothing Then Return ""

        Try
            Return System.Text.Encoding.Unicode.GetString(data)

        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Looks up a public method named GetBinaryDataForKey on the proxy's runtime type and calls it
    ''' once per candidate key. For each call it logs the returned type and ToString, or the
    ''' failure. A missing method is logged and ends the probe. Lookup by name alone expects one
    ''' public method of that name; with overloads, GetMethod raises AmbiguousMatchException to the
    ''' caller. Each call passes one string argument.
    ''' </summary>
    Public Sub TryProxyBinaryKeys(pobj As ProxyObject, indent As String)

        Dim keys As String() = {
        "", "IRD", """IRD""", "IRD_DSC_DICT",
        "CIrdDscDict", "IrdDscDictionary",
        "ACAD_PROXY_OBJECT"
    }

        Dim t = pobj.GetType()

        Dim mi = t.GetMethod("GetBinaryDataForKey")

        If mi Is Nothing Then
            OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "GetBinaryDataForKey introuvable par réflexion.")
            Exit Sub
        End If

        For Each k In keys

            Try
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "TEST GetBinaryDataForKey : [" & k & "]")

                ' Exceptions thrown inside the invoked method arrive wrapped in
                ' TargetInvocationException, whose InnerException is logged below. Argument-count
                ' or type mismatches are raised by Invoke itself and fall to the general handler.
                Dim o = mi.Invoke(pobj, New Object() {k})

                If o Is Nothing Then
                    OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  -> Nothing")
                Else
                    OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  -> Type retour : " & o.GetType().FullName)
                    OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  -> Valeur : " & o.ToString())
                End If

            Catch ex As System.Reflection.TargetInvocationException
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  TargetInvocationException")
                If ex.InnerException IsNot Nothing Then
                    OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  InnerException : " & ex.InnerException.GetType().FullName)
                    OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  Message        : " & ex.InnerException.Message)
                    OE_Logger.Logger_ecrire_raw(vbCrLf & indent & "  Stack          : " & ex.InnerException.StackTrace)
                Else
                    OE_Logger.Logger_ecrire_raw(vbCrLf & indent & ex.ToString())
                End If

            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw(vbCrLf & indent & ex.ToString())

            End Try

        Next

    End Sub

    ''' <summary>
    ''' Builds the declaring type's short name followed by parameters as full type name plus
    ''' parameter name, e.g. Foo(System.String path, System.Int32 count).
    ''' </summary>
    Public Function GetConstructorSignature(ctor As System.Reflection.ConstructorInfo) As String

        Dim params = String.Join(", ",
        ctor.GetParameters().
             Select(Function(p) p.ParameterType.FullName & " " & p.Name))

        Return ctor.DeclaringType.Name &
               "(" & params & ")"

    End Function

    ''' <summary>
    ''' Builds the full return type name, method name and parameter list, e.g. System.Void
    ''' Open(System.String path).
    ''' </summary>
    Public Function GetMethodSignature(m As System.Reflection.MethodInfo) As String

        Dim params = String.Join(", ",
        m.GetParameters().
          Select(Function(p) p.ParameterType.FullName & " " & p.Name))

        Return m.ReturnType.FullName & " " &
               m.Name &
               "(" & params & ")"

    End Function

    ''' <summary>
    ''' Reads the object's ZcadObject property and, when it is not Nothing, logs its runtime type
    ''' and ToString. It then logs every non-indexed public property value and every public method
    ''' as return type, name and short parameter type names. A failing property getter is logged and
    ''' the listing continues. Any other failure, including reading ZcadObject itself, ends the dump
    ''' with the full exception text.
    ''' </summary>
    Public Sub DumpZcadObject(obj As DBObject)

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("----- ZcadObject -----")

        Try
            Dim zcadObj = obj.ZcadObject

            If zcadObj Is Nothing Then
                OE_Logger.Logger_ecrire_raw("ZcadObject = Nothing")
                Exit Sub
            End If

            Dim t = zcadObj.GetType()

            OE_Logger.Logger_ecrire_raw("ZcadObject Type : " & t.FullName)
            OE_Logger.Logger_ecrire_raw("ToString        : " & zcadObj.ToString())

            OE_Logger.Logger_ecrire_raw("")
            OE_Logger.Logger_ecrire_raw("-- COM / .NET Properties --")

            For Each p In t.GetProperties()

                Try
                    If p.GetIndexParameters().Length = 0 Then
                        Dim value = p.GetValue(zcadObj, Nothing)
                        OE_Logger.Logger_ecrire_raw("Property " & p.Name &
                              " As " & p.PropertyType.FullName &
                              " = " & If(value Is Nothing,
                                     "<Nothing>",
                                     value.ToString()))
                    End If
                Catch ex As Exception
                    OE_Logger.Logger_ecrire_raw("Property " & p.Name & " = ERREUR : " & ex.Message)
                End Try

            Next

            OE_Logger.Logger_ecrire_raw("")
            OE_Logger.Logger_ecrire_raw("-- COM / .NET Methods --")

            For Each m In t.GetMethods()

                Dim sig As String =
                m.ReturnType.Name & " " &
                m.Name & "(" &
                String.Join(", ",
                      m.GetParameters().
                       Select(Function(p) p.ParameterType.Name & " " & p.Name)) & ")"

                OE_Logger.Logger_ecrire_raw("Method " & sig)

            Next

        Catch ex As Exception
            OE_Logger.Logger_ecrire_raw("ZcadObject ERREUR : " & ex.ToString())
        End Try

    End Sub


    ''' <summary>
    ''' Logs the base address and 32 pointer-sized values read from consecutive slots starting at
    ''' basePtr, each labelled by its byte offset in four hex digits. Offsets follow IntPtr.Size, so
    ''' a 64-bit process logs +0000 to +00F8 and a 32-bit one +0000 to +007C. A read that raises a
    ''' managed exception logs &lt;Erreur&gt; for that slot, and the loop moves on.
    ''' </summary>
    Public Sub DumpMemoryPointers(basePtr As IntPtr, title As String)

        OE_Logger.Logger_ecrire_raw("")
        OE_Logger.Logger_ecrire_raw("====================================")
        OE_Logger.Logger_ecrire_raw(title)
        OE_Logger.Logger_ecrire_raw("Base = 0x" & basePtr.ToInt64().ToString("X"))
        OE_Logger.Logger_ecrire_raw("====================================")

        For i As Integer = 0 To 31

            Dim address = IntPtr.Add(basePtr, i * IntPtr.Size)

            Try
                Dim ptr = Marshal.ReadIntPtr(address)

                OE_Logger.Logger_ecrire_raw("+" &
                      (i * IntPtr.Size).ToString("X4") &
                      " -> 0x" &
                      ptr.ToInt64().ToString("X"))
            Catch ex As Exception
                OE_Logger.Logger_ecrire_raw("+" &
                      (i * IntPtr.Size).ToString("X4") &
                      " -> <Erreur>")
            End Try
        Next

    End Sub

End Module
