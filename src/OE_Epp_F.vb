' Reads and writes .xlsx workbooks through EPPlus's ExcelPackage. It can copy a template, count
' and name sheets, and turn a sheet's cell text, fill colour or bold flag into arrays or nested
' string lists. It can also write arrays or nested lists back into a sheet, and write nested lists
' to a delimited text file. Most readers open the file read-only with FileShare.ReadWrite, so a
' workbook already open elsewhere can still be read, and signal failure by returning Nothing or -1
' after printing the exception to the debug output. ClasseurToMArrays chains NombreFeuille and
' ClasseurToArray to read every sheet by position, reopening the file once per sheet.
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Table
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports LEB = CallaLix.OE_LesEnumBible
Module OE_Epp_F

    ''' <summary>
    ''' The template file is only read. The copy is written to CheminEnregirtsrement. When the
    ''' template does not exist, cannot be read or cannot be copied, the result is Nothing.
    ''' </summary>
    Function OuvrirTemplateEnregistrerSous(ByVal CheminFichierTemplate As String, ByVal CheminEnregirtsrement As String)

        ' A missing template skips everything and the function ends without a Return, so the
        ' result is Nothing.
        If IO.File.Exists(CheminFichierTemplate) Then

            ' The template is opened read-only with read/write sharing, so it can be read even
            ' while another program has it open.
            Dim stream1 As New FileStream(CheminFichierTemplate, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim nouveauClasseur As New IO.FileInfo(CheminEnregirtsrement)
            Dim PackExcel As ExcelPackage
            Try
                PackExcel = New ExcelPackage(stream1)
                With PackExcel
                    .Workbook.Properties.Author = "Jean Dupont Bureau Exemple contact@bureau-exemple.example"
                    .Workbook.Properties.Company = "Bureau Exemple"
                    .SaveAs(nouveauClasseur)
                End With
                ' Returning inside Try still runs Finally, so the template stream is closed before
                ' the caller receives the package.
                Return PackExcel
            Catch ex As Exception
                ' Finally also runs after this, closing the stream a second time, which FileStream
                ' permits. Execution then falls out of the function with no Return, giving
                ' Nothing.
                stream1.Close()
            Finally
                stream1.Close()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Only rows 2 onward of column A on the "Photos" sheet are read. For each non-empty name, the
    ''' text before the first underscore gets "_3.jpg" in column C and "_4.jpg" in column D. The
    ''' workbook is then saved in place, so a file locked by another program makes the save fail.
    ''' </summary>
    Sub TraiterNomPhotos(Chemin)
        If IO.File.Exists(Chemin) Then
            ' Paths that do not match the ".xlsx" pattern are ignored without any message.
            If Chemin Like "*.xlsx" Then
                Dim fichier As New FileInfo(Chemin)
                Using pack = New ExcelPackage(fichier)
                    Try
                        Dim FeuillePhoto = pack.Workbook.Worksheets("Photos")
                        ' A missing "Photos" sheet or an empty sheet with no Dimension raises an
                        ' exception here, which the Catch only prints.
                        Dim CountLin = FeuillePhoto.Dimension.End.Row
                        For i = 2 To CountLin
                            If FeuillePhoto.Cells(i, 1).Text <> "" Then
                                Debug.Print(FeuillePhoto.Cells(i, 1).Text)
                                Dim NomPhoto$ = FeuillePhoto.Cells(i, 1).Text
                                ' Example: "IMG12_1.jpg" splits to "IMG12", giving "IMG12_3.jpg"
                                ' and "IMG12_4.jpg". A name with no underscore stays whole, so
                                ' "abc.jpg" gives "abc.jpg_3.jpg".
                                NomPhoto = NomPhoto.Split("_")(0)
                                FeuillePhoto.Cells(i, 3).Value = (NomPhoto & "_3.jpg")
                                FeuillePhoto.Cells(i, 4).Value = (NomPhoto & "_4.jpg")
                            End If
                        Next
                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        ' Saving in Catch and again in Finally means rows filled before the error
                        ' are still written to disk.
                        pack.Save()
                    Finally
                        pack.Save()
                    End Try
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 for a missing file, a path not matching ".xlsx", or a workbook that cannot be
    ''' loaded. ClasseurToMArrays treats -1 as its only failure signal.
    ''' </summary>
    Function NombreFeuille(Chemin) As Integer

        If IO.File.Exists(Chemin) Then
            If Chemin Like "*.xlsx" Then
                Dim stream1 As New FileStream(Chemin, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim ClasseurTemp As ExcelPackage
                Try
                    ClasseurTemp = New ExcelPackage(stream1)
                    ' The count is read before Finally closes the stream.
                    Return ClasseurTemp.Workbook.Worksheets.Count()
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Return -1
                Finally
                    stream1.Close()
                    stream1.Dispose()
                End Try
            Else
                Return -1
            End If
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Names come back in workbook order. A missing file or a non-.xlsx path falls through with no
    ''' Return, giving Nothing, the same as a load failure.
    ''' </summary>
    Function ListeNomFeuille(Chemin) As List(Of String)

        If IO.File.Exists(Chemin) Then
            If Chemin Like "*.xlsx" Then
                Dim stream1 As New FileStream(Chemin, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim ClasseurTemp As ExcelPackage
                Try
                    ClasseurTemp = New ExcelPackage(stream1)
                    Dim liste As New List(Of String)
                    For Each Var In ClasseurTemp.Workbook.Worksheets
                        liste.Add(Var.Name.ToString)
                    Next
                    Return liste
                Catch ex As Exception
                    Return Nothing
                Finally
                    stream1.Dispose()
                    stream1.Close()
                End Try
            End If
        End If

    End Function

    ''' <summary>
    ''' Each list entry is whatever ClasseurToArray returns for positions 1 through the sheet count:
    ''' a 2-D array, a 1-D array, or Nothing. A workbook with zero sheets yields an empty list.
    ''' </summary>
    Function ClasseurToMArrays(Chemin) As List(Of Object)

        Dim MaListe = New List(Of Object)

        Dim Nbfeuilles As Integer = NombreFeuille(Chemin)

        ' Only -1 means failure here; a count of 0 skips the loop and returns the empty list.
        If Nbfeuilles > -1 Then
            For i = 1 To Nbfeuilles
                Dim array = ClasseurToArray(Chemin, i)
                MaListe.Add(array)
            Next
            Return MaListe
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Feuille is untyped and passed straight to the Worksheets indexer, so it may be a sheet name
    ''' or a position. Every cell from A1 to the last used cell is read as its displayed Text, so
    ''' the array also includes empty rows and columns before the used range starts.
    ''' </summary>
    Function ClasseurToArray(Chemin, Feuille)

        If IO.File.Exists(Chemin) Then
            If Chemin Like "*.xlsx" Then
                Using stream1 As New FileStream(Chemin, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim ClasseurTemp As ExcelPackage
                    Try
                        ClasseurTemp = New ExcelPackage(stream1)
                        Dim FeuilleTemp = ClasseurTemp.Workbook.Worksheets
                        Dim FeuilleTest As ExcelWorksheet = FeuilleTemp(Feuille)
                        ' Dimension.End gives the last used row and column. On an empty sheet
                        ' Dimension is Nothing, which throws and is caught below.
                        Dim Nblign = FeuilleTest.Dimension.End.Row
                        Dim NbCol = FeuilleTest.Dimension.End.Column


                        ' The array is indexed (column, row), both zero-based. For a sheet whose
                        ' last used cell is B3, this is Tableau(1, 2), and Tableau(1, 0) holds
                        ' cell B1.
                        Dim Tableau(NbCol - 1, Nblign - 1)
                        For ColIndex = 0 To NbCol - 1
                            For LigIndex = 0 To Nblign - 1

                                Tableau(ColIndex, LigIndex) =
                            FeuilleTest.Cells(LigIndex + 1, ColIndex + 1).Text

                            Next
                        Next

                        ' A single-column sheet is flattened to a 1-D array of its rows. For
                        ' example, column A with four used rows becomes NewTab(3), where NewTab(0)
                        ' is A1.
                        If UBound(Tableau, 1) = 0 Then
                            Dim NewTab(UBound(Tableau, 2)) As Object
                            For i = 0 To UBound(Tableau, 2)
                                NewTab(i) = Tableau(0, i)
                            Next
                            Return NewTab
                        Else
                            Return Tableau
                        End If

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Return Nothing
                    Finally
                        ' The Using block disposes the stream anyway; these calls only release it
                        ' earlier, before the result is handed back.
                        stream1.Close()
                        stream1.Dispose()
                    End Try

                End Using

            End If
        End If

    End Function

    ''' <summary>
    ''' Any existing file with the same name is replaced. Each inner list becomes one line with its
    ''' items joined by separateur: {"a","b"} with ";" gives "a;b"; a Nothing item gives an empty
    ''' field. The result is False when writing failed.
    ''' </summary>
    Function LList_to_csv(llist As List(Of List(Of String)), ByVal chemin$, ByVal nomfichier$, ByVal separateur$) As Boolean

        ' sWriter stays Nothing if the failure happens before AppendText, which is why both close
        ' calls check it first.
        Dim sWriter As System.IO.StreamWriter
        Dim nomfic As FileStream = Nothing
        Dim dtemp As Date = Now

        Try
            If Not Directory.Exists(chemin) Then
                Directory.CreateDirectory(chemin)
            End If

            ' The path is joined with a backslash, so chemin should not already end with one.
            Dim nomfict$ = chemin & "\" & nomfichier
            If File.Exists(nomfict) = True Then
                File.Delete(nomfict)
            End If

            ' Creating and immediately disposing the file leaves it empty and unlocked, so
            ' AppendText then writes from the start.
            nomfic = File.Create(nomfict)

            nomfic.Dispose()

            Dim section$ = ""

            ' File.AppendText writes UTF-8 text.
            sWriter = File.AppendText(nomfict)

            For Each ligne In llist

                Dim compteur% = 0

                For Each item In ligne
                    ' The separator goes before every item except the first. Items are written as
                    ' they are, with no quoting, so an item that contains the separator adds an
                    ' extra field when the line is read back.
                    If compteur > 0 Then
                        section += separateur
                    End If
                    section += item
                    compteur += 1
                Next

                sWriter.WriteLine(section)
                ' The buffer is cleared so the next line does not carry over this line's text.
                section = ""
            Next

        Catch ex As Exception
            Debug.Print("")
            If sWriter IsNot Nothing Then sWriter.Close()
            Return False
        End Try

        If sWriter IsNot Nothing Then
            sWriter.Close()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Produces row-major lists: each inner list holds one row's displayed cell texts from column A
    ''' to the last used column, starting at row 1. A missing file or a non-.xlsx path falls through
    ''' with no Return and gives Nothing, not the empty MaListe.
    ''' </summary>
    Function ClasseurToLists(Chemin, Feuille) As List(Of List(Of String))
        Dim MaListe As New List(Of List(Of String))
        If IO.File.Exists(Chemin) Then
            If Chemin Like "*.xlsx" Then
                Using stream1 As New FileStream(Chemin, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Try

                        Dim ClasseurTemp As New ExcelPackage(stream1)
                        Dim FeuilleTemp = ClasseurTemp.Workbook.Worksheets

                        Dim FeuilleTest As ExcelWorksheet = FeuilleTemp(Feuille)

                        Dim Nblign As Integer = FeuilleTest.Dimension.End.Row
                        Dim NbCol As Integer = FeuilleTest.Dimension.End.Column

                        For LigIndex = 0 To Nblign - 1

                            Dim ligneL As New List(Of String)

                            For ColIndex = 0 To NbCol - 1
                                ligneL.Add(FeuilleTest.Cells(LigIndex + 1, ColIndex + 1).Text)

                            Next
                            MaListe.Add(ligneL)
                        Next

                        Return MaListe

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Return Nothing
                    Finally
                        stream1.Close()
                        stream1.Dispose()
                    End Try

                End Using

            End If
        End If

    End Function

    ''' <summary>
    ''' Unlike the other readers, every failure here returns a list rather than Nothing. That
    ''' includes a missing file, the wrong extension, an unknown sheet name or an empty sheet. After
    ''' an exception, the list keeps any rows added before it. Cells hold stored values, not
    ''' displayed text.
    ''' </summary>
    Function Fast_ClasseurToLists(
    ByVal Chemin As String,
    ByVal Feuille As String
) As List(Of List(Of String))

        Dim out As New List(Of List(Of String))()

        If Not IO.File.Exists(Chemin) Then Return out
        ' The extension check ignores case, so "DATA.XLSX" is accepted.
        If Not Chemin.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then Return out

        Try
            Using fs As New IO.FileStream(Chemin, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using pck As New ExcelPackage(fs)

                    Dim ws As ExcelWorksheet = pck.Workbook.Worksheets(Feuille)
                    ' The name indexer returns Nothing for an unknown sheet rather than throwing.
                    If ws Is Nothing Then Return out
                    If ws.Dimension Is Nothing Then Return out  ' feuille vide

                    Dim rows As Integer = ws.Dimension.End.Row
                    Dim cols As Integer = ws.Dimension.End.Column

                    ' 1) éviter .Cells à répétition : on prend toute la zone
                    Dim valeurBrute As Object = ws.Cells(1, 1, rows, cols).Value
                    ' A multi-cell range's Value is an Object(,), but a 1×1 range gives the bare
                    ' value. Wrapping it in a 1×1 array lets the same loop handle both shapes.
                    Dim valuesObj As Object(,)
                    If TypeOf valeurBrute Is Object(,) Then
                        valuesObj = valeurBrute
                    Else
                        valuesObj = New Object(0, 0) {}
                        valuesObj(0, 0) = valeurBrute
                    End If
                    ' valuesObj(i, j) avec i = 0..rows-1, j = 0..cols-1

                    out.Capacity = rows
                    For i As Integer = 0 To rows - 1
                        ' 2) liste déjà préallouée, capacité égale au nombre de colonnes
                        Dim ligneL As New List(Of String)(cols)

                        For j As Integer = 0 To cols - 1
                            ' ToString on the stored value ignores number formats. For example, a
                            ' cell displaying 50% gives 0.5, written with the current culture's
                            ' decimal separator, and an empty cell gives "".
                            Dim v = valuesObj(i, j)
                            ligneL.Add(If(v Is Nothing, "", v.ToString()))
                        Next

                        out.Add(ligneL)
                    Next

                End Using
            End Using
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try

        Return out

    End Function

    ''' <summary>
    ''' Returns only column A, from row 1 to the sheet's last used row. Because that row may come
    ''' from another column, trailing entries can be empty strings. Failure, a missing file or a
    ''' non-.xlsx path gives Nothing.
    ''' </summary>
    Function ClasseurToList(Chemin, Feuille) As List(Of String)

        If IO.File.Exists(Chemin) Then
            If Chemin Like "*.xlsx" Then
                Using stream1 As New FileStream(Chemin, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim ClasseurTemp As ExcelPackage
                    Try
                        ClasseurTemp = New ExcelPackage(stream1)
                        Dim FeuilleTemp = ClasseurTemp.Workbook.Worksheets
                        Dim FeuilleTest As ExcelWorksheet = FeuilleTemp(Feuille)
                        Dim Nblign = FeuilleTest.Dimension.End.Row
                        Dim NbCol = FeuilleTest.Dimension.End.Column

                        Dim ListeTemp As New List(Of String)

                        For LigIndex = 0 To Nblign - 1

                            ListeTemp.Add(FeuilleTest.Cells(LigIndex + 1, 1).Text)

                        Next
                        Return ListeTemp
                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Return Nothing
                    Finally
                        stream1.Close()
                        stream1.Dispose()
                    End Try
                End Using
            End If
        End If

    End Function

    ''' <summary>
    ''' Uses the same (column, row) layout and single-column flattening as ClasseurToArray, but each
    ''' element is the cell's fill background Rgb string instead of its text.
    ''' </summary>
    Function ClasseurToArrayColor(Chemin, Feuille)

        If IO.File.Exists(Chemin) Then
            If Chemin Like "*.xlsx" Then
                Dim stream1 As New FileStream(Chemin, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim ClasseurTemp As ExcelPackage
                Try
                    ClasseurTemp = New ExcelPackage(stream1)


                    Dim FeuilleTemp = ClasseurTemp.Workbook.Worksheets
                    Dim FeuilleTest As ExcelWorksheet = FeuilleTemp(Feuille)
                    Dim Nblign = FeuilleTest.Dimension.End.Row
                    Dim NbCol = FeuilleTest.Dimension.End.Column

                    Dim Tableau(NbCol - 1, Nblign - 1)
                    For ColIndex = 0 To NbCol - 1
                        For LigIndex = 0 To Nblign - 1


                            Tableau(ColIndex, LigIndex) =
                            FeuilleTest.Cells(LigIndex + 1, ColIndex + 1).Style.Fill.BackgroundColor.Rgb
                        Next
                    Next

                    If UBound(Tableau, 1) = 0 Then
                        Dim NewTab(UBound(Tableau, 2)) As Object
                        For i = 0 To UBound(Tableau, 2)
                            NewTab(i) = Tableau(0, i)
                        Next
                        Return NewTab
                    Else
                        Return Tableau
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Return Nothing
                Finally
                    ' The stream is not in a Using block here, so this Finally is the only thing
                    ' that releases the file.
                    stream1.Close()
                    stream1.Dispose()
                End Try


            End If
        End If

    End Function

    ''' <summary>
    ''' Mirrors ClasseurToArrayColor, but each element is the cell's Font.Bold Boolean.
    ''' </summary>
    Function ClasseurToArrayBold(Chemin, Feuille)

        If IO.File.Exists(Chemin) Then
            If Chemin Like "*.xlsx" Then
                Dim stream1 As New FileStream(Chemin, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim ClasseurTemp As ExcelPackage
                Try
                    ClasseurTemp = New ExcelPackage(stream1)


                    Dim FeuilleTemp = ClasseurTemp.Workbook.Worksheets
                    Dim FeuilleTest As ExcelWorksheet = FeuilleTemp(Feuille)
                    Dim Nblign = FeuilleTest.Dimension.End.Row
                    Dim NbCol = FeuilleTest.Dimension.End.Column

                    Dim Tableau(NbCol - 1, Nblign - 1)
                    For ColIndex = 0 To NbCol - 1
                        For LigIndex = 0 To Nblign - 1


                            Tableau(ColIndex, LigIndex) =
                            FeuilleTest.Cells(LigIndex + 1, ColIndex + 1).Style.Font.Bold
                        Next
                    Next

                    If UBound(Tableau, 1) = 0 Then
                        Dim NewTab(UBound(Tableau, 2)) As Object
                        For i = 0 To UBound(Tableau, 2)
                            NewTab(i) = Tableau(0, i)
                        Next
                        Return NewTab
                    Else
                        Return Tableau
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Return Nothing
                Finally
                    stream1.Close()
                    stream1.Dispose()
                End Try
            End If
        End If

    End Function

    ''' <summary>
    ''' OptionColLin 0 reads TableauVal as (row, column); 1 reads it as (column, row), the layout
    ''' ClasseurToArray produces. For example, TableauVal(2, 0) lands in A3 with option 0 and in C1
    ''' with option 1. Any other value saves an empty sheet. The function never sets a return value,
    ''' so it always returns Nothing.
    ''' </summary>
    Function ArrayToTableau(OptionColLin As Integer, NomFichier$, NomFeuille$, TableauVal As Object(,))

        Try
            ' An existing file is deleted first, so the workbook always starts fresh. If the
            ' delete fails, for example because the file is locked, a message box appears and
            ' nothing is written.
            If File.Exists(NomFichier) Then
                File.Delete(NomFichier)
            End If
        Catch
            MsgBox("Fichier en cours d'utilisation : sortie")
            Exit Function
        End Try

        Dim nouveauClasseur As New IO.FileInfo(NomFichier)
        Using Pack As New ExcelPackage(nouveauClasseur)

            ' Cell indices are one-based, hence the +1 on each UBound and the -1 when reading the
            ' array.
            Dim FeuilleNewC As ExcelWorksheet = Pack.Workbook.Worksheets.Add(NomFeuille)

            If OptionColLin = 0 Then
                For Lig = 1 To UBound(TableauVal, 1) + 1
                    For Col = 1 To UBound(TableauVal, 2) + 1
                        FeuilleNewC.Cells(Lig, Col).Value = TableauVal(Lig - 1, Col - 1)
                    Next
                Next
            ElseIf OptionColLin = 1 Then
                For Col = 1 To UBound(TableauVal, 1) + 1
                    For Lig = 1 To UBound(TableauVal, 2) + 1
                        FeuilleNewC.Cells(Lig, Col).Value = TableauVal(Col - 1, Lig - 1)
                    Next
                Next
            End If

            ' Author and company properties are set just before saving, so they are written with
            ' the content.
            Pack.Workbook.Properties.Author = "Jean Dupont Bureau Exemple contact@bureau-exemple.example"
            Pack.Workbook.Properties.Company = "Bureau Exemple"

            Pack.Save()
        End Using

    End Function

    ''' <summary>
    ''' Writes into a named sheet of a workbook that must already exist. Nothing items are skipped,
    ''' so those cells keep their previous content, and cells outside the lists are untouched.
    ''' </summary>
    Function ListeToTableauExistant(OptionColLin As Integer, NomFichier$, NomFeuille$, TableauValListe As List(Of List(Of String))) As Boolean
        Dim Pack As ExcelPackage = Nothing
        Try
            If File.Exists(NomFichier) Then
                Dim nouveauClasseur2 As New IO.FileInfo(NomFichier)
                Pack = New ExcelPackage(nouveauClasseur2)
            Else
                ' A missing file returns False without creating anything.
                ListeToTableauExistant = False
                Exit Function
            End If
            Dim FeuilleNewC As ExcelWorksheet

            ' The sheet name must match exactly, including case; if several sheets matched, the
            ' last one found would be used. With no match, FeuilleNewC stays Nothing, the first
            ' write throws, and the Catch leaves the result False.
            For Each feuille As ExcelWorksheet In Pack.Workbook.Worksheets
                If feuille.Name.ToString = NomFeuille Then
                    FeuilleNewC = feuille
                End If
            Next

            ' Option 0 writes each inner list as a row; option 1 writes each inner list as a
            ' column, its first item in row 1.
            If OptionColLin = 0 Then
                Dim conti1 = 0
                For Each Lig As List(Of String) In TableauValListe
                    Dim conti2 = 0
                    For Each cell In Lig
                        If Not IsNothing(cell) Then
                            FeuilleNewC.Cells(conti1 + 1, conti2 + 1).Value =
                            cell.ToString
                        End If
                        conti2 += 1
                    Next
                    conti1 += 1
                Next
            ElseIf OptionColLin = 1 Then
                Dim conti1 = 0
                For Each Col As List(Of String) In TableauValListe
                    Dim conti2 = 0
                    For Each cell In Col
                        If Not IsNothing(cell) Then
                            FeuilleNewC.Cells(conti2 + 1, conti1 + 1).Value =
                                cell.ToString
                        End If
                        conti2 += 1
                    Next
                    conti1 += 1
                Next
            End If

            Pack.Workbook.Properties.Author = "Jean Dupont Bureau Exemple contact@bureau-exemple.example"
            Pack.Workbook.Properties.Company = "Bureau Exemple"
            Pack.Save()
            ' True is set only after Save succeeds, so any earlier exception leaves the default
            ' False.
            ListeToTableauExistant = True
            Pack.Dispose()
            Pack.Dispose()
        Catch
            Debug.Print("")
            If Pack IsNot Nothing Then Pack.Dispose()
        Finally
            If Pack IsNot Nothing Then Pack.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same writing rules as ListeToTableauExistant, but into a newly created file with a newly
    ''' added sheet. If the existing file cannot be deleted, a message box appears and the default
    ''' False is returned.
    ''' </summary>
    Function ListeToTableau(OptionColLin As Integer, NomFichier$, NomFeuille$, TableauValListe As List(Of List(Of String))) As Boolean
        Try
            If File.Exists(NomFichier) Then
                File.Delete(NomFichier)
            End If
        Catch
            MsgBox("Fichier en cours d'utilisation : sortie")
            Exit Function
        End Try

        Dim nouveauClasseur As New IO.FileInfo(NomFichier)
        Using Pack As New ExcelPackage(nouveauClasseur)

            Try
                Dim FeuilleNewC As ExcelWorksheet = Pack.Workbook.Worksheets.Add(NomFeuille)

                If OptionColLin = 0 Then
                    Dim conti1 = 0
                    For Each Lig As List(Of String) In TableauValListe
                        Dim conti2 = 0
                        For Each cell In Lig
                            If Not IsNothing(cell) Then
                                FeuilleNewC.Cells(conti1 + 1, conti2 + 1).Value =
                                cell.ToString
                            End If
                            conti2 += 1
                        Next
                        conti1 += 1
                    Next
                ElseIf OptionColLin = 1 Then
                    Dim conti1 = 0
                    For Each Col As List(Of String) In TableauValListe
                        Dim conti2 = 0
                        For Each cell In Col
                            If Not IsNothing(cell) Then
                                FeuilleNewC.Cells(conti2 + 1, conti1 + 1).Value =
                                cell.ToString
                            End If
                            conti2 += 1
                        Next
                        conti1 += 1
                    Next
                End If

                Pack.Workbook.Properties.Author = "Jean Dupont Bureau Exemple contact@bureau-exemple.example"
                Pack.Workbook.Properties.Company = "Bureau Exemple"
                Pack.Save()
                ' True is assigned only once Save has completed; an exception in the Try leaves
                ' the result False.
                ListeToTableau = True
                Pack.Dispose()
                Pack.Dispose()
            Catch
                Debug.Print("")
                Pack.Dispose()
            Finally
                Pack.Dispose()
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Opens the file with FileStream's defaults for this constructor: read/write access and
    ''' read-only sharing, so a file locked by another program makes this return Nothing. On success
    ''' the stream is not closed here; it stays with the returned package, and the caller handles
    ''' disposal.
    ''' </summary>
    Function ClasseurOuvrir(Chemin As String) As ExcelPackage
        Dim stream1 As FileStream = Nothing
        Try
            stream1 = New FileStream(Chemin, FileMode.Open)
            Dim ClasseurTemp As New ExcelPackage(stream1)
            Return ClasseurTemp
        Catch ex As Exception
            If stream1 IsNot Nothing Then stream1.Close()
            Return Nothing
        End Try
    End Function

End Module
