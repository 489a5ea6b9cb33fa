' Collects test commands, most of which forward to OE_Crs_F or OE_GDAL_Native to read, set or list
' the drawing's coordinate reference system. Where a command shows a result, it writes it to
' Debug.Print and not to the command line.
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput

Namespace Global.CallaLix
Public Class OE_Test
    <CommandMethod("OE_TEST_GEO")>
    Public Sub OE_TEST_GEO()
        Dim doc = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Dim geo As New GeoLocationData()

        Dim hasGeo As Boolean = True
    End Sub

    <CommandMethod("OE_TEST_GEO_API")>
    Public Sub OE_TEST_GEO_API()
        CallaLix.OE_Crs_F.OE_List_All_DBObjects()
    End Sub

    <CommandMethod("OE_TEST_SET_CRS")>
    Public Sub OE_TEST_SET_CRS()
        CallaLix.OE_Crs_F.OE_List_All_DBObjects()
    End Sub

    <CommandMethod("OE_TEST_SET_LAMBERT")>
    Public Sub OE_TEST_SET_LAMBERT()
        ' Reads a Lambert 93 text file from a fixed path into a local string.
        Dim test As String = CallaLix.OE_Fichiers_Textes_F.Oe_Fichier_String("C:\Wellevio_zw\_res\crs\lambert93.txt")
    End Sub

    <CommandMethod("OE_ATEST1")>
    Public Sub OE_ATEST1()
        Dim cs = CallaLix.OE_Crs_F.OE_Get_coordinateSystem()
        ' The Nothing check guards the read of WKT. The WKT test call below runs whether or not a
        ' system was found.
        If Not IsNothing(cs) Then Debug.Print(cs.WKT)
        CallaLix.OE_Crs_F.Oe_Get_CRS_WKT_Test()
    End Sub

    <CommandMethod("OE_ATEST2")>
    Public Sub OE_ATEST2()

        CallaLix.OE_Crs_F.Set_CRS("2154")
    End Sub

    <CommandMethod("OE_ATEST3")>
    Public Sub OE_ATEST3()
        CallaLix.OE_Crs_F.OE_Get_Crs_ACAD_ESRI_PRJ()
        ' Calls the three readers in turn and keeps none of their results.
        CallaLix.OE_Crs_F.OE_Get_Crs_ACAD_GEOGRAPHICDATA()
        CallaLix.OE_Crs_F.OE_Get_Crs_ZCAD_GEOLOCATION()

    End Sub

    <CommandMethod("OE_ATEST4")>
    Public Sub OE_ATEST4()
        CallaLix.OE_Crs_F.OE_Load_CRS_To_Form()

    End Sub

    <CommandMethod("OE_ATEST5")>
    Public Sub OE_ATEST5()

        CallaLix.OE_GDAL_Native.OE_Test_All_CRS()

    End Sub

    <CommandMethod("OE_ATEST6")>
    Public Sub OE_ATEST6()
        ' Chains two lookups: first the ESRI WKT read from the drawing, then an EPSG code derived
        ' from it. The second step is skipped when the first returns Nothing, and "non trouvé" is
        ' printed if either step yields nothing.
        Dim esri = CallaLix.OE_Crs_F.OE_Get_Crs_ACAD_ESRI_PRJ()

        Dim epsg As String = Nothing
        If Not IsNothing(esri) Then epsg = CallaLix.OE_Crs_F.OE_Get_epsg_From_WktEsri(esri)
        If Not IsNothing(epsg) Then
            Debug.Print(epsg)
        Else
            Debug.Print("non trouvé")
        End If
    End Sub

    <CommandMethod("OE_DXF")>
    Public Sub OE_DXF()

    End Sub
End Class
End Namespace
