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

End Class
