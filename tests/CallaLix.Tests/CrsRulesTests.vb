Imports System.IO
Imports ZwSoft.ZwCAD.DatabaseServices
Imports CallaLix

''' <summary>The rules Set_CRS and the CRS readers rest on: WKT1 parsing, code and unit look-ups, workbook reading.</summary>
Public Class CrsRulesTests

    <Fact>
    Public Sub ReadWkt1_ReadsRootItemsOnly()
        LayOutResources()
        Dim info = OE_Wkt1_reader.ReadWkt1(File.ReadAllText("C:\Wellevio_zw\_res\crs\_Crs_Wkt\2154.wkt"))
        Assert.Equal("PROJCS", info.WktType)
        Assert.Equal("RGF93 v1 / Lambert-93", info.Name)
        ' The nested GEOGCS carries AUTHORITY 4171 and UNIT degree: the root's are read.
        Assert.Equal("EPSG", info.AuthorityName)
        Assert.Equal("2154", info.EpsgCode)
        Assert.Equal("metre", info.Unit)
        Assert.Equal(1.0, info.UnitToSi)
        Assert.True(info.UnitIsLinear)

        ' Parentheses, an unquoted code and a doubled quote; a geographic unit is not linear.
        info = OE_Wkt1_reader.ReadWkt1("GEOGCS(""a""""b"", UNIT[""degree"", 0.0174532925199433], AUTHORITY[""EPSG"", 4326])")
        Assert.Equal("a""b", info.Name)
        Assert.Equal("4326", info.EpsgCode)
        Assert.Equal(0.0174532925199433, info.UnitToSi)
        Assert.False(info.UnitIsLinear)
        Assert.Null(OE_Wkt1_reader.ReadWkt1("LOCAL_CS[""x"", UNIT[""m""]]").UnitToSi)
    End Sub

    <Fact>
    Public Sub OeWkt1Parser_RejectsMalformedText()
        Dim parser As New OE_Wkt1_Parser.OeWkt1Parser()
        Assert.Throws(Of ArgumentException)(Function() parser.Parse("  "))
        For Each bad In {"UNIT[""m"",1)", "A[1] B[2]", "A[1,]", "A[""x", "A[1", "A 1", "A[1-2]"}
            Assert.Throws(Of FormatException)(Function() parser.Parse(bad))
        Next
        Dim node = parser.Parse("A[B[1],C[]]")
        Assert.Equal(1.0, node.GetDirectChild("b").Values(0))
        Assert.Empty(node.GetDirectChild("C").Values)
    End Sub

    <Fact>
    Public Sub OE_Get_epsg_FromWkt2_TakesTheLastIdentifier()
        Assert.Null(OE_Crs_F.OE_Get_epsg_FromWkt2(""))
        Assert.Null(OE_Crs_F.OE_Get_epsg_FromWkt2(Nothing))
        Assert.Equal("2056", OE_Crs_F.OE_Get_epsg_FromWkt2("PROJCRS[""CH1903+ / LV95"",ID[""EPSG"",2056]]"))
    End Sub

    <Fact>
    Public Sub OE_Crs_GetUnitsValue_MapsUnitNames()
        Assert.Equal(UnitsValue.Meters, OE_Crs_F.OE_Crs_GetUnitsValue(" Metre "))
        Assert.Equal(UnitsValue.Feet, OE_Crs_F.OE_Crs_GetUnitsValue("foot"))
        Assert.Equal(UnitsValue.USSurveyFeet, OE_Crs_F.OE_Crs_GetUnitsValue("US survey foot"))
        Assert.Equal(UnitsValue.Millimeters, OE_Crs_F.OE_Crs_GetUnitsValue("millimetre"))
        Assert.Equal(UnitsValue.Meters, OE_Crs_F.OE_Crs_GetUnitsValue("furlong"))
        Assert.Equal(UnitsValue.Undefined, OE_Crs_F.OE_Crs_GetUnitsValue(""))
    End Sub

    <Fact>
    Public Sub Chaine_Format_Taille_LeftPadsToSize()
        Assert.Equal("007", OE_Chaines.Chaine_Format_Taille("7", 3, "0"))
        Assert.Equal("1234", OE_Chaines.Chaine_Format_Taille("1234", 3, "0"))
        Assert.Null(OE_Chaines.Chaine_Format_Taille(Nothing, 3, "0"))
    End Sub

    <Fact>
    Public Sub ClasseurReaders_MissingSheet()
        LayOutResources()
        Const Book As String = "C:\Wellevio_zw\_res\crs\epsg.xlsx"
        Assert.Empty(OE_Epp_F.Fast_ClasseurToLists(Book, "missing"))
        Assert.Empty(OE_Epp_F.Fast_ClasseurToLists("C:\Wellevio_zw\_res\crs\missing.xlsx", "epsg_full"))
        Assert.Null(OE_Epp_F.ClasseurToLists(Book, "missing"))
        ' The favourites sheet the fav form reads: code at 0, type at 1, country at 3, name at 6.
        Dim fav = OE_Epp_F.Fast_ClasseurToLists(Book, "selected_nationals")
        Assert.Equal({"2154", "projected", "", "France", "", "", "RGF93 v1 / Lambert-93"}, fav(0))
    End Sub

    <Fact>
    Public Sub Classeur_UnreadableOffsetAndWrites()
        Dim dir = Path.Combine(Path.GetTempPath(), "callalix_epp_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' A file that is no package gives each reader's documented fallback.
        Dim bad = Path.Combine(dir, "bad.xlsx")
        File.WriteAllText(bad, "not a workbook")
        Assert.Equal(-1, OE_Epp_F.NombreFeuille(bad))
        Assert.Null(OE_Epp_F.ListeNomFeuille(bad))
        Assert.Null(OE_Epp_F.ClasseurToArrayColor(bad, 1))
        Assert.Null(OE_Epp_F.ClasseurToArrayBold(bad, 1))
        Assert.Null(OE_Epp_F.OuvrirTemplateEnregistrerSous(bad, Path.Combine(dir, "bad_copy.xlsx")))

        ' Used ranges B2:C3 and A2:A3: rows and columns stay where the sheet has them.
        Dim book = Path.Combine(dir, "book.xlsx")
        Using pack As New OfficeOpenXml.ExcelPackage(New FileInfo(book))
            pack.Workbook.Worksheets.Add("s").Cells("B2").Value = "a"
            pack.Workbook.Worksheets("s").Cells("C3").Value = "b"
            pack.Workbook.Worksheets.Add("t").Cells("A2").Value = "x"
            pack.Workbook.Worksheets("t").Cells("A3").Value = "y"
            pack.Save()
        End Using
        Assert.Equal({"", "", "b"}, OE_Epp_F.ClasseurToLists(book, "s")(2))
        Assert.Equal({"", "", "b"}, OE_Epp_F.Fast_ClasseurToLists(book, "s")(2))
        Assert.Equal({"", "x", "y"}, OE_Epp_F.ClasseurToList(book, "t"))

        Assert.True(OE_Epp_F.ListeToTableauExistant(0, book, "t", New List(Of List(Of String)) From {New List(Of String) From {"z"}}))
        ' The template and a read workbook are held open for writing elsewhere, as by a spreadsheet program.
        Using held = File.Open(book, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
            Using copy = OE_Epp_F.OuvrirTemplateEnregistrerSous(book, Path.Combine(dir, "copy.xlsx"))
                Assert.NotNull(copy)
            End Using
            Assert.Equal("z", OE_Epp_F.ClasseurToLists(book, "t")(0)(0))
        End Using
        Assert.Equal("z", OE_Epp_F.ClasseurToList(Path.Combine(dir, "copy.xlsx"), "t")(0))

        ' A Nothing item is an empty field and the lines after it are written; a failed write gives False.
        Dim rows As New List(Of List(Of String)) From {New List(Of String) From {"a", Nothing, "b"}, New List(Of String) From {"c"}}
        Assert.True(OE_Epp_F.LList_to_csv(rows, dir, "log.csv", ";"))
        Assert.Equal("a;;b" & Environment.NewLine & "c" & Environment.NewLine, File.ReadAllText(dir & "\log.csv"))
        Directory.CreateDirectory(dir & "\taken.csv")
        Assert.False(OE_Epp_F.LList_to_csv(rows, dir, "taken.csv", ";"))
    End Sub

End Class
