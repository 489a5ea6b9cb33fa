' Manages the coordinate reference system stored in the active ZwCAD drawing, which lives in two
' places: a ZCAD_GEOLOCATION object in the model space extension dictionary holding WKT2 text, and
' an ESRI_PRJ Xrecord in the named objects dictionary holding ESRI WKT. Set_CRS drives the main
' path. It copies any missing record from a template drawing, reads the chosen code's .wkt, .wkt2
' and .esriwkt files from fixed folders, parses the WKT1 for units and writes both records.
' Readers work back from those records to an EPSG code, through the last WKT2 element or a SQLite
' lookup of the ESRI text, and to ProjNet coordinate systems. The remaining routines build or
' check the on-disk WKT files and the SQLite table.
Imports System.Data.SQLite
Imports System.IO
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Runtime
Imports Application = ZwSoft.ZwCAD.ApplicationServices.Application
Imports DbObjectCollection = ZwSoft.ZwCAD.DatabaseServices.DBObjectCollection

''' <summary>
''' Every drawing operation here fetches Application.DocumentManager.MdiActiveDocument on each call,
''' so results follow whichever drawing is current when a method runs.
''' </summary>
Module OE_Crs_F
    ''' <summary>
    ''' CreateFromWkt on this shared ProjNet factory turns WKT1 or ESRI WKT text into a
    ''' CoordinateSystem in OE_Get_coordinateSystem and OE_Load_CRS_To_Form.
    ''' </summary>
    Private csFactory As New CoordinateSystemFactory
    ''' <summary>
    ''' The factories and caches are module-level, so every call shares one instance of each.
    ''' </summary>
    Private ctFactory As New CoordinateTransformationFactory
    Private gmFactory As New ProjNet.CoordinateSystemServices
    Private wktCache As New Dictionary(Of Integer, String) ' "EpsgCode - wkt" 
    Private transformCache As New Dictionary(Of String, ICoordinateTransformation)
    ''' <summary>
    ''' Each reader builds a file path as folder, backslash, code, extension, so the code string
    ''' must match the file name exactly, e.g. code 2056 reads 2056.wkt here.
    ''' </summary>
    Private ReadOnly WKT1_FOLDER As String = "C:\Wellevio_zw\_res\crs\_Crs_Wkt"
    ''' <summary>
    ''' In Set_CRS, the .wkt2 files feed ZCAD_GEOLOCATION and the .esriwkt files feed ESRI_PRJ.
    ''' </summary>
    Private ReadOnly WKT2_FOLDER As String = "C:\Wellevio_zw\_res\crs\_Crs_Wkt2"
    Private ReadOnly WKTESRI_FOLDER As String = "C:\Wellevio_zw\_res\crs\_Crs_Esri"
    ''' <summary>
    ''' SQLite database whose wktesri table of code and wkt columns is filled by
    ''' Scripter_Sqlite_load and searched by OE_Get_epsg_From_WktEsri.
    ''' </summary>
    Private ReadOnly DBPROJ As String = "C:\Wellevio_zw\_res\crs\OE_Proj.db"
    ''' <summary>
    ''' Interactive entry point. On versions above 24 the dialog picks a code and Set_CRS writes it;
    ''' otherwise the built-in ESRI coordinate system command is sent to the command line instead. A
    ''' dialog closed with state false changes nothing.
    ''' </summary>
    Public Sub OE_Crs_Manager_All()

        Dim vers As Integer
        vers = OE_Application.OE_Get_version_As_Number()
        If vers > 24 Then
            Dim x As New OE_Crs_Form
            x.ShowDialog()
            If x.state Then
                ' An empty or missing selection stops here with a message, before any drawing data
                ' is touched.
                If String.IsNullOrEmpty(x.SelectedEpsg) Then
                    MsgBox("Pas de systeme sélectionné")
                    Exit Sub
                End If
                Dim Resultat = Set_CRS(x.SelectedEpsg)
            End If
        Else
            OE_Application.Oe_Send_Command_As_String("_esri_coordinatesystem _set ")
        End If
    End Sub
    ''' <summary>
    ''' Same flow as OE_Crs_Manager_All, but with the favourites dialog.
    ''' </summary>
    Public Sub OE_Crs_Manager_Fav()

        Dim vers As Integer
        vers = OE_Application.OE_Get_version_As_Number()
        If vers > 24 Then
            Dim x As New OE_Crs_Fav_Form
            x.ShowDialog()
            If x.state Then
                ' Only Nothing is rejected here, so an empty string from the favourites dialog
                ' still reaches Set_CRS, unlike in OE_Crs_Manager_All.
                If IsNothing(x.SelectedEpsg) Then
                    MsgBox("Pas de systeme sélectionné")
                    Exit Sub
                End If
                Dim Resultat = Set_CRS(x.SelectedEpsg)
            End If
        Else
            OE_Application.Oe_Send_Command_As_String("_esri_coordinatesystem _set ")
        End If
    End Sub
    ''' <summary>
    ''' Diagnostic that reads the three CRS records a drawing can hold and writes each to the debug
    ''' output and the log. A Nothing value concatenates as empty text, so an absent record shows
    ''' only its label.
    ''' </summary>
    Public Function Oe_Get_CRS_WKT_Test() As String
        Dim oResult As String
        Dim zcad As String = OE_Get_Crs_ZCAD_GEOLOCATION()
        Dim acad As String = OE_Get_Crs_ACAD_GEOGRAPHICDATA()
        Dim esri As String = OE_Get_Crs_ACAD_ESRI_PRJ()
        Debug.Print("ZCAD_GEOLOCATION : " & zcad)
        Debug.Print("ACAD_GEOGRAPHICDATA : " & acad)
        Debug.Print("ESRI_PRJ : " & esri)
        OE_Logger.Logger_ecrire_raw("ZCAD_GEOLOCATION : " & zcad)
        OE_Logger.Logger_ecrire_raw("ACAD_GEOGRAPHICDATA : " & acad)
        OE_Logger.Logger_ecrire_raw("ESRI_PRJ : " & esri)
        Return oResult
    End Function
    ''' <summary>
    ''' Checks one code against the on-disk library. Each missing format is logged as the code, a
    ''' tab and the format name. The WKT1 text is then run through the WKT1 reader, and a parse
    ''' failure is logged as wkt1_non_processed. The log is the only output.
    ''' </summary>
    Public Sub Oe_Test_CRS(ByVal Srid As String)

        Dim wkt2 As String
        Dim esriwkt As String
        Dim WKT As String

        wkt2 = OE_Fichiers_Textes_F.Oe_Fichier_String(WKT2_FOLDER & "\" & Srid & ".wkt2")
        esriwkt = OE_Fichiers_Textes_F.Oe_Fichier_String(WKTESRI_FOLDER & "\" & Srid & ".esriwkt")
        WKT = OE_Fichiers_Textes_F.Oe_Fichier_String(WKT1_FOLDER & "\" & Srid & ".wkt")
        If IsNothing(wkt2) Then
            OE_Logger.Logger_ecrire_raw(Srid & vbTab & "wkt2")
        End If
        If IsNothing(esriwkt) Then
            OE_Logger.Logger_ecrire_raw(Srid & vbTab & "esriwkt")
        End If
        If IsNothing(WKT) Then
            OE_Logger.Logger_ecrire_raw(Srid & vbTab & "wkt")
        End If

        '-------------------------------------------------
        'Tester wkt1 processing.
        Try
            ' The parsed result is discarded; only whether ReadWkt1 throws matters here.
            Dim wkt1 = OE_Wkt1_reader.ReadWkt1(WKT)
        Catch ex As Exception
            OE_Logger.Logger_ecrire_raw(Srid & vbTab & "wkt1_non_processed")

        End Try

        '-------------------------------------------------
    End Sub

    ''' <summary>
    ''' Runs Oe_Test_CRS for every row of the epsg_full sheet, taking the code from the third column
    ''' (index 2).
    ''' </summary>
    Public Sub Oe_Test_CrsS()
        Dim mesret As New List(Of List(Of String))
        mesret = OE_Epp_F.ClasseurToLists("C:\Wellevio_zw\_res\crs\epsg.xlsx", "epsg_full")
        For Each i In mesret
            Oe_Test_CRS(i(2))
        Next
    End Sub

    ''' <summary>
    ''' Main write path, and its order matters. Neither setter creates a record:
    ''' OE_Set_Crs_ACAD_ESRI_PRJ returns False when ESRI_PRJ is absent, and
    ''' OE_Set_Crs_ZCAD_GEOLOCATION needs the model space extension dictionary and its entry. Any
    ''' missing record is therefore copied from the template drawing first, and the code's files are
    ''' read and written in afterwards.
    ''' </summary>
    Public Function Set_CRS(ByVal Srid As String) As Boolean
        Dim oResult As Boolean
        'En command line : ZCAD_GEOLOCATION OE_GEO_SET_CRS
        'lecture des differentes syntaxes.
        '-----------------------------------------------
        Dim zcad As String = OE_Get_Crs_ZCAD_GEOLOCATION()
        Dim esri As String = OE_Get_Crs_ACAD_ESRI_PRJ()
        '
        'Copie des objets wkt
        Dim SetZcad As Boolean
        Dim SetEsri As Boolean
        ' Only a record whose reader returned Nothing is copied, so the template never replaces
        ' data a drawing already holds.
        If IsNothing(zcad) Then
            SetZcad = True
        End If
        If IsNothing(esri) Then
            SetEsri = True
        End If
        ' The copied records carry the template's content until the two setters below replace it.
        OE_Copier_CRS_Depuis_Gabarit("C:\Wellevio_zw\_res\crs\Gabarit.dwg", SetEsri, SetZcad)

        '
        'Il faut sortir les objets wkt. Àssigner.
        Dim Wkt2 As String = OE_Fichiers_Textes_F.Oe_Fichier_String(WKT2_FOLDER & "\" & Srid & ".wkt2")
        Dim WktEsri As String = OE_Fichiers_Textes_F.Oe_Fichier_String(WKTESRI_FOLDER & "\" & Srid & ".esriwkt")
        Dim wkt As String = OE_Fichiers_Textes_F.Oe_Fichier_String(WKT1_FOLDER & "\" & Srid & ".wkt")
        '------------------------------------------------------------
        ' Set the wkt called DrawingCOORDINATESYSTEM
        '-------------------------------------------------
        Dim Wkt1Datas As OE_Wkt1_Info = OE_Wkt1_reader.ReadWkt1(wkt)
        ' A unit name such as "metre" maps to Meters; OE_Crs_GetUnitsValue holds the fallback
        ' rules.
        Dim Units As UnitsValue = OE_Crs_GetUnitsValue(Wkt1Datas.Unit)
        Dim ValConvertForAcad As Double? = Wkt1Datas.UnitToSi
        Dim hasUnitConversion As Boolean = False

        Dim SetCrsZcad As Boolean
        Dim SetPrj As Boolean

        ' UnitToSi.Value requires the parsed WKT1 to carry a unit factor. When it is Nothing,
        ' .Value throws InvalidOperationException and neither record is written. The same factor
        ' goes into both the horizontal and the vertical unit scales.
        SetCrsZcad = OE_Set_Crs_ZCAD_GEOLOCATION(Wkt2, Units, Wkt1Datas.UnitToSi.Value)
        ' This runs after the ZCAD write and sets INSUNITS to Meters itself, so after Set_CRS
        ' INSUNITS is Meters whatever unit the WKT1 gave. It may also save a named drawing to
        ' disk.
        SetPrj = OE_Set_Crs_ACAD_ESRI_PRJ(WktEsri)

        Return oResult
    End Function
    Public Function Get_Crs_Update() As String
        Dim oResult As String
        Return oResult
    End Function
    ''' <summary>
    ''' Builds a ProjNet CoordinateSystem for the drawing and prefers ZCAD_GEOLOCATION when present.
    ''' Its WKT2 text is used only for its code, and the matching WKT1 file is what ProjNet parses.
    ''' Without that record the ESRI_PRJ text is parsed directly. With neither record the user gets
    ''' a message and Nothing is returned.
    ''' </summary>
    Public Function OE_Get_coordinateSystem() As CoordinateSystem

        '-----------------------------------------------------------------------
        Dim zcad As String = OE_Get_Crs_ZCAD_GEOLOCATION()
        Dim esri As String = OE_Get_Crs_ACAD_ESRI_PRJ()
        Dim cs As CoordinateSystem
        Dim wkt1 As String
        '-----------------------------------------------------------------------
        If Not IsNothing(zcad) Then
            Dim Codepsg As String = OE_Get_epsg_FromWkt2(zcad)
            wkt1 = OE_Fichiers_Textes_F.Oe_Fichier_String(WKT1_FOLDER & "\" & Codepsg & ".wkt")
            cs = csFactory.CreateFromWkt(wkt1)
            Return cs
        End If
        If Not IsNothing(esri) Then
            cs = csFactory.CreateFromWkt(esri)
            Return cs
        End If
        MsgBox("Pas de Système")
        Return Nothing
    End Function
    ''' <summary>
    ''' Copies from the template only the records the active drawing lacks, which is the first step
    ''' of Set_CRS, without writing any code.
    ''' </summary>
    Public Sub OE_Copy_CRS_Objects()
        Dim zcad As String = OE_Get_Crs_ZCAD_GEOLOCATION()
        Dim esri As String = OE_Get_Crs_ACAD_ESRI_PRJ()
        Dim copyZcad As Boolean
        Dim copyEsri As Boolean
        If IsNothing(zcad) Then
            copyZcad = True
        End If
        If IsNothing(esri) Then
            copyEsri = True
        End If
        OE_Copier_CRS_Depuis_Gabarit("C:\Wellevio_zw\_res\crs\Gabarit.dwg", copyEsri, copyZcad)
    End Sub
    ''' <summary>
    ''' Both branches return the code then the name, as the CRS forms read them. Nothing is
    ''' returned when neither record yields a code.
    ''' </summary>
    Public Function OE_Load_CRS_To_Form() As List(Of String)
        Dim result As New List(Of String)
        Dim zcad As String = OE_Get_Crs_ZCAD_GEOLOCATION()
        Dim esri As String = OE_Get_Crs_ACAD_ESRI_PRJ()
        If Not IsNothing(zcad) Then
            ' In this branch the code comes from the WKT2 tail, and AuthorityCode and Name come
            ' from ProjNet parsing that code's WKT1 file.
            Dim Codepsg As String = OE_Get_epsg_FromWkt2(zcad)
            Dim wkt1 As String = OE_Fichiers_Textes_F.Oe_Fichier_String(WKT1_FOLDER & "\" & Codepsg & ".wkt")
            Dim cs = csFactory.CreateFromWkt(wkt1)
            result.Add(cs.AuthorityCode)
            result.Add(cs.Name)
            Return result
        End If
        If Not IsNothing(esri) Then
            ' In this branch the code comes from the SQLite table by matching the whole ESRI text,
            ' and the name comes from the WKT1 reader. With no match, control falls through to the
            ' final Nothing.
            Dim codepsg As String = OE_Crs_F.OE_Get_epsg_From_WktEsri(esri)
            If Not IsNothing(codepsg) Then
                result.Add(codepsg)
                Dim oinfo = OE_Wkt1_reader.ReadWkt1(OE_Fichiers_Textes_F.Oe_Fichier_String(WKT1_FOLDER & "\" & codepsg & ".wkt"))
                result.Add(oinfo.Name)
                Return result
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the drawing's EPSG code as an Integer, ZCAD_GEOLOCATION taking precedence over
    ''' ESRI_PRJ. The string code is converted implicitly, so a non-numeric tail throws inside the
    ''' Try and gives 0. A failure in the ZCAD branch returns 0 at once, without trying ESRI_PRJ.
    ''' </summary>
    Public Function OE_Get_code_from_drawing() As Integer
        Dim zcad As String = OE_Get_Crs_ZCAD_GEOLOCATION()
        Dim esri As String = OE_Get_Crs_ACAD_ESRI_PRJ()
        Try
            If Not IsNothing(zcad) Then
                ' "2056" converts to 2056, and a Nothing code from a blank WKT2 converts to 0.
                Return OE_Get_epsg_FromWkt2(zcad)
            End If
        Catch ex As Exception
            Return 0
        End Try
        Try
            If Not IsNothing(esri) Then
                Return OE_Get_epsg_From_WktEsri(esri)
            End If
        Catch ex As Exception
            Return 0
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Maps an ESRI WKT back to its code through the wktesri table of DBPROJ, so only texts loaded
    ''' there by Scripter_Sqlite_load can be found. It returns Nothing when no row comes back, and
    ''' otherwise the first column of the first row.
    ''' </summary>
    Public Function OE_Get_epsg_From_WktEsri(ByVal wkt) As String

        '        	ID	INTEGER	"EPSG spatial reference identifier: the unique numeric identifier of this entry."	"4479"
        '        	WKT	TEXT	"Well Known Text (WKT) description of the entity's coordinate system."	PROJCS["CH1903+_LV95",GEOGCS["CH1903+",DATUM["CH1903+",SPHEROID["Bessel_1841",6377397.155,299.1528128],AUTHORITY["EPSG","6150"]],PRIMEM["Greenwich",0,AUTHORITY["EPSG","8901"]],UNIT["degree",0.0174532925199433,AUTHORITY["EPSG","9122"]],AUTHORITY["EPSG","4150"]],PROJECTION["Double_Stereographic"],PARAMETER["latitude_of_origin",46.9524055555556],PARAMETER["central_meridian",7.43958333333333],PARAMETER["scale_factor",1],PARAMETER["false_easting",2600000],PARAMETER["false_northing",1200000],UNIT["metre",1,AUTHORITY["EPSG","9001"]],AXIS["Easting",EAST],AXIS["Northing",NORTH],AUTHORITY["EPSG","2056"]]
        Dim table As List(Of List(Of String)) = New List(Of List(Of String))
        Dim Ffield As List(Of String) = New List(Of String)
        Ffield.Add("code")
        Dim Ffieldtype As List(Of String) = New List(Of String)
        Ffieldtype.Add("wkt")
        Dim Ffiedlvalue As List(Of String) = New List(Of String)
        Ffiedlvalue.Add(wkt)
        Dim Foperatorr As List(Of String) = New List(Of String)
        Foperatorr.Add("=")
        table = MesSqlite.Slite_GetRecord_LLString(DBPROJ, "wktesri", 0, Ffield, Ffieldtype, Ffiedlvalue, Foperatorr)
        Debug.Print("")
        If table.Count = 0 Then
            Return Nothing
        End If
        Return table.Item(0).Item(0).ToString
    End Function
    Public Function OE_Get_CRD_Epsg() As String
        Dim oResult As String
        Return oResult
    End Function
    Public Function Copy_ESRI_PRJ() As Boolean
        Dim oResult As Boolean
        Return oResult
    End Function

    ''' <summary>
    ''' Takes the EPSG code as the last comma-separated piece of the WKT2 text. For example, a text
    ''' ending ID["EPSG",2056]] has the last piece 2056]], and removing the brackets gives 2056.
    ''' Quotes and spaces are also stripped, so ID["EPSG","2056"]] gives the same result. The
    ''' identifier must be the final element; otherwise that element's text comes back instead.
    ''' </summary>
    Public Function OE_Get_epsg_FromWkt2(ByVal wkt As String) As String
        ' Vérifie que wkt est bien une chaîne non vide
        If String.IsNullOrWhiteSpace(wkt) Then
            Return Nothing
        End If

        ' Le code est le dernier élément du WKT
        Dim tableau() As String
        tableau = wkt.Split(",")
        Dim derniere As String = tableau.Last
        derniere = derniere.Replace("]", "")
        derniere = derniere.Replace("""", "").Trim
        Return derniere
    End Function
    ''' <summary>
    ''' Opens the template drawing in a side database and copies the requested records into the
    ''' active drawing. The active document stays locked for the whole copy because its database is
    ''' written. ESRI_DOMAINS travels with ESRI_PRJ under the same flag.
    ''' </summary>
    Public Sub OE_Copier_CRS_Depuis_Gabarit(CheminGabarit As String, EsriOpt As Boolean, ZcadOpt As Boolean)

        ' Obtenir le document actif
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim dbCible As Database = doc.Database

        ' Verrouiller le document pour modification
        Using doc.LockDocument()
            ' Charger le gabarit dans une Database temporaire
            Using dbSource As New Database(False, True)
                ' Database(False, True) creates an empty database with no document. ReadDwgFile
                ' fills it with shared read access, and CloseInput(True) loads all objects and
                ' closes the file, so the template is not held open while cloning.
                dbSource.ReadDwgFile(CheminGabarit, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                dbSource.CloseInput(True)

                ' Copier ESRI_PRJ depuis dbSource vers dbCible
                If EsriOpt Then OE_Copier_ESRI_PRJ(dbSource, dbCible) '"ESRI_PRJ"
                If EsriOpt Then OE_Copier_ESRI_DOMAINS(dbSource, dbCible) '"ESRI_DOMAINS"

                ' Copier ZCAD_GEOLOCATION depuis dbSource vers dbCible
                If ZcadOpt Then OE_Copier_ZCAD_GEOLOCATION(dbSource, dbCible)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Copies the ESRI_PRJ Xrecord's data from the template into the target's named objects
    ''' dictionary. The data is taken out as a TypedValue array in a transaction on the source, then
    ''' written in a separate transaction on the target, since each transaction belongs to one
    ''' database. A missing or empty source entry returns silently and leaves the target untouched.
    ''' </summary>
    Private Sub OE_Copier_ESRI_PRJ(ByVal dbSource As Database, ByVal dbCible As Database)

        ' 1. Récupérer depuis dbSource l’entrée ESRI_PRJ dans NamedObjectsDictionary.
        Dim resultBuffer As ZwSoft.ZwCAD.DatabaseServices.TypedValue() = Nothing

        Using trSource As Transaction = dbSource.TransactionManager.StartTransaction()
            Dim namedObjSource As DBDictionary = DirectCast(trSource.GetObject(dbSource.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
            If Not namedObjSource.Contains("ESRI_PRJ") Then
                Return
            End If
            Dim xrecSource As Xrecord = TryCast(trSource.GetObject(namedObjSource.GetAt("ESRI_PRJ"), OpenMode.ForRead), Xrecord)
            If xrecSource Is Nothing OrElse xrecSource.Data Is Nothing Then
                Return
            End If
            resultBuffer = xrecSource.Data.AsArray()
        End Using
        ' 2. Créer ou écraser ce même Xrecord dans NamedObjectsDictionary (dbCible).
        Using trCible As Transaction = dbCible.TransactionManager.StartTransaction()
            Dim namedObjCible As DBDictionary = DirectCast(trCible.GetObject(
            dbCible.NamedObjectsDictionaryId, OpenMode.ForWrite), DBDictionary)

            Dim xrecCible2 As Xrecord

            ' An existing entry is overwritten in place and keeps its ObjectId. An entry of
            ' another type throws, and the target transaction is disposed uncommitted.
            If namedObjCible.Contains("ESRI_PRJ") Then
                xrecCible2 = TryCast(trCible.GetObject(
                          namedObjCible.GetAt("ESRI_PRJ"), OpenMode.ForWrite), Xrecord)
                If xrecCible2 Is Nothing Then
                    Throw New InvalidOperationException(
                    "L'entrée ESRI_PRJ existe mais n'est pas un Xrecord.")
                End If
            Else
                ' A new Xrecord must be set in the dictionary and registered with the transaction
                ' before the commit, or it does not become part of the database.
                xrecCible2 = New Xrecord()
                namedObjCible.SetAt("ESRI_PRJ", xrecCible2)
                trCible.AddNewlyCreatedDBObject(xrecCible2, True)
            End If

            ' Première ligne obligatoire : 
            xrecCible2.Data = New ResultBuffer(resultBuffer)

            trCible.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Same two-transaction copy as OE_Copier_ESRI_PRJ, applied to the ESRI_DOMAINS entry of the
    ''' named objects dictionary.
    ''' </summary>
    Private Sub OE_Copier_ESRI_DOMAINS(ByVal dbSource As Database, ByVal dbCible As Database)

        ' 1. Récupérer depuis dbSource l’entrée ESRI_DOMAINS dans NamedObjectsDictionary.
        Dim resultBuffer As ZwSoft.ZwCAD.DatabaseServices.TypedValue() = Nothing

        Using trSource As Transaction = dbSource.TransactionManager.StartTransaction()
            Dim namedObjSource As DBDictionary = DirectCast(trSource.GetObject(dbSource.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
            If Not namedObjSource.Contains("ESRI_DOMAINS") Then
                Return
            End If
            Dim xrecSource As Xrecord = TryCast(trSource.GetObject(namedObjSource.GetAt("ESRI_DOMAINS"), OpenMode.ForRead), Xrecord)
            If xrecSource Is Nothing OrElse xrecSource.Data Is Nothing Then
                Return
            End If
            resultBuffer = xrecSource.Data.AsArray()
        End Using
        ' 2. Créer ou écraser ce même Xrecord dans NamedObjectsDictionary (dbCible).
        Using trCible As Transaction = dbCible.TransactionManager.StartTransaction()
            Dim namedObjCible As DBDictionary = DirectCast(trCible.GetObject(
            dbCible.NamedObjectsDictionaryId, OpenMode.ForWrite), DBDictionary)

            Dim xrecCible2 As Xrecord

            If namedObjCible.Contains("ESRI_DOMAINS") Then
                xrecCible2 = TryCast(trCible.GetObject(
                          namedObjCible.GetAt("ESRI_DOMAINS"), OpenMode.ForWrite), Xrecord)
                If xrecCible2 Is Nothing Then
                    Throw New InvalidOperationException(
                    "L'entrée ESRI_PRJ existe mais n'est pas un Xrecord.")
                End If
            Else
                xrecCible2 = New Xrecord()
                namedObjCible.SetAt("ESRI_DOMAINS", xrecCible2)
                trCible.AddNewlyCreatedDBObject(xrecCible2, True)
            End If

            ' Première ligne obligatoire : 
            xrecCible2.Data = New ResultBuffer(resultBuffer)

            trCible.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Unlike the Xrecord copies, ZCAD_GEOLOCATION sits in the model space's extension dictionary
    ''' and the whole object is WblockCloned across databases. Three transactions run in turn: one
    ''' reads the source ids, one ensures the target's extension dictionary exists, and one clones
    ''' and inserts the object. A missing source dictionary or entry throws
    ''' InvalidOperationException before the target is changed.
    ''' </summary>
    Private Sub OE_Copier_ZCAD_GEOLOCATION(dbSource As Database, dbCible As Database)
        ' 1. Récupérer l’ObjectId du BlockTableRecord "*Model_Space" dans le gabarit.
        Dim modelSpaceIdSource As ObjectId = ObjectId.Null
        Dim extDictIdSource As ObjectId = ObjectId.Null
        Dim geoLocationIdSource As ObjectId = ObjectId.Null

        Using trSource As Transaction = dbSource.TransactionManager.StartTransaction()
            ' a) Récupérer la BlockTable du gabarit
            Dim bt As BlockTable = trSource.GetObject(dbSource.BlockTableId, OpenMode.ForRead)
            ' The source model space id is kept outside the transaction because the IdMapping
            ' built later pairs it with the target's.
            modelSpaceIdSource = bt(BlockTableRecord.ModelSpace)

            ' b) Récupérer le BlockTableRecord « *MODEL_SPACE » du gabarit pour obtenir son Extension Dictionary
            Dim mSpaceRec As BlockTableRecord =
                        trSource.GetObject(modelSpaceIdSource, OpenMode.ForRead)

            If mSpaceRec.ExtensionDictionary.IsNull Then
                ' Si pas de dictionnaire d’extension, on arrête.
                Throw New InvalidOperationException(
                           "Le Model Space du gabarit ne possède pas de dictionnaire d'extension.")
            End If

            extDictIdSource = mSpaceRec.ExtensionDictionary

            ' c) Ouvrir l’Extension Dictionary pour trouver "ZCAD_GEOLOCATION"
            Dim extDictSource As DBDictionary =
                        trSource.GetObject(extDictIdSource, OpenMode.ForRead)

            If Not extDictSource.Contains("ZCAD_GEOLOCATION") Then
                Throw New InvalidOperationException(
                           "Le gabarit ne contient pas ZCAD_GEOLOCATION.")
            End If

            geoLocationIdSource = extDictSource.GetAt("ZCAD_GEOLOCATION")
        End Using

        ' 2. Récupérer l’ObjectId du BlockTableRecord "*Model_Space" dans la Database principale
        Dim modelSpaceIdCible As ObjectId = ObjectId.Null
        Dim extDictIdCible As ObjectId = ObjectId.Null

        Using trCible As Transaction = dbCible.TransactionManager.StartTransaction()
            Dim bt As BlockTable = trCible.GetObject(dbCible.BlockTableId, OpenMode.ForRead)
            modelSpaceIdCible = bt(BlockTableRecord.ModelSpace)

            ' S’il n’y a pas déjà d’Extension Dictionary, le créer.
            Dim mSpaceRec As BlockTableRecord =
                        trCible.GetObject(modelSpaceIdCible, OpenMode.ForWrite)

            ' The dictionary is created only when absent, and the commit makes it persistent
            ' before the clone transaction opens it for write.
            If mSpaceRec.ExtensionDictionary.IsNull Then
                mSpaceRec.CreateExtensionDictionary()
            End If

            extDictIdCible = mSpaceRec.ExtensionDictionary
            trCible.Commit()
        End Using

        ' 3. Cloner l'objet depuis le gabarit (Extension Dictionary du *MODEL_SPACE source)
        Using trSource As Transaction = dbSource.TransactionManager.StartTransaction(),
                  trCible As Transaction = dbCible.TransactionManager.StartTransaction()

            ' a) Ouvrir l’objet ZCAD_GEOLOCATION dans la Database source
            Dim geoLocSource As DBObject =
                        trSource.GetObject(geoLocationIdSource, OpenMode.ForRead)

            ' b) Ouvrir l’Extension Dictionary de *MODEL_SPACE de la Database cible
            Dim extDictCible As DBDictionary =
                        trCible.GetObject(extDictIdCible, OpenMode.ForWrite)

            ' c) Construire un IdMapping minimal
            Dim idMap As New IdMapping()
            ' Faire correspondre l’ObjectId du *MODEL_SPACE source vers celui de la cible
            idMap.Add(New IdPair(modelSpaceIdSource,
                                 modelSpaceIdCible,
                                 True,   ' isPrimary
                                 False,  ' isForward
                                 True))  ' isTranslated
            ' Faire correspondre l’ObjectId de l’Extension Dictionary source vers celui de la cible
            idMap.Add(New IdPair(extDictIdSource,
                                 extDictIdCible,
                                 True,
                                 False,
                                 True))

            ' d) Cloner l’objet ZCAD_GEOLOCATION . Le clone est renvoyé 
            Dim clonedGeo As DBObject = geoLocSource.WblockClone(extDictCible, idMap, True)
            ' The hand-built IdMapping pairs the source model space and extension dictionary with
            ' the target's, so ownership references inside the clone resolve to target objects. A
            ' Nothing clone aborts with no transaction committed.
            If (clonedGeo Is Nothing) Then
                Throw New InvalidOperationException(
                           "Le clonage de ZCAD_GEOLOCATION a échoué.")
            End If

            ' e) Ajouter le clone dans la Database cible
            extDictCible.SetAt("ZCAD_GEOLOCATION", clonedGeo)
            ' SetAt attaches the clone under the same key and replaces any entry of that name;
            ' AddNewlyCreatedDBObject registers it so the commit keeps it. Only the target
            ' transaction commits, since the source is only read.
            trCible.AddNewlyCreatedDBObject(clonedGeo, True)

            trCible.Commit()
        End Using


    End Sub

    ''' <summary>
    ''' Reads the WKT text held in the model space's ZCAD_GEOLOCATION object. The object is typed as
    ''' Object, so CoordinateSystem is resolved by late binding at run time. Nothing is returned
    ''' when model space has no extension dictionary or when any step of the lookup throws, for
    ''' instance on a missing key. Callers treat Nothing as an absent record.
    ''' </summary>
    Public Function OE_Get_Crs_ZCAD_GEOLOCATION() As String

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim modelSpaceId As ObjectId = bt(BlockTableRecord.ModelSpace)
            Dim ms As BlockTableRecord = tr.GetObject(modelSpaceId, OpenMode.ForRead)
            Dim schemaId As ObjectId = ms.ExtensionDictionary
            If schemaId.IsNull Then Return Nothing
            Dim schemaDict As DBDictionary = tr.GetObject(schemaId, OpenMode.ForRead)
            Try
                Dim entryId As ObjectId = schemaDict.GetAt("ZCAD_GEOLOCATION")
                If Not IsNothing(entryId) Then
                    Dim zcadGeo As Object = tr.GetObject(entryId, OpenMode.ForRead)
                    Return zcadGeo.CoordinateSystem
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                tr.Dispose()
                Return Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Writes the given WKT and unit settings into an existing ZCAD_GEOLOCATION object and never
    ''' creates one. It returns False when the extension dictionary or the entry is missing, or when
    ''' any write throws. INSUNITS is set before the transaction, so it changes even if the write
    ''' then fails. The properties are set by late binding, so their names must match the run-time
    ''' type exactly.
    ''' </summary>
    Public Function OE_Set_Crs_ZCAD_GEOLOCATION(wkt As String, Units As ZwSoft.ZwCAD.DatabaseServices.UnitsValue, InsUnitsValue As Double) As Boolean
        ''' <summary>
        ''' Pose le système de coordonnées passé en paramètre dans le ZCAD_GEOLOCATION actif. En théorie !!
        ''' Creer un georef 48"14'15.214"N,4"32'36.955"W
        ''' </summary>
        ''' <param name="wkt">PROJCS["CH1903+_LV95",GEOGCS["CH1903+",DATUM["CH1903+",SPHEROID["Bessel_1841",6377397.155,299.1528128],AUTHORITY["EPSG","6150"]],PRIMEM["Greenwich",0,AUTHORITY["EPSG","8901"]],UNIT["degree",0.0174532925199433,AUTHORITY["EPSG","9122"]],AUTHORITY["EPSG","4150"]],PROJECTION["Double_Stereographic"],PARAMETER["latitude_of_origin",46.9524055555556],PARAMETER["central_meridian",7.43958333333333],PARAMETER["scale_factor",1],PARAMETER["false_easting",2600000],PARAMETER["false_northing",1200000],UNIT["metre",1,AUTHORITY["EPSG","9001"]],AXIS["Easting",EAST],AXIS["Northing",NORTH],AUTHORITY["EPSG","2056"]]</param>
        ''' <param name="Units"></param>
        ''' <returns>True or false</returns>
        ''' <remarks>MODIFY IUNITS TO OK</remarks>

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        db.Insunits = Units
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim modelSpaceId As ObjectId = bt(BlockTableRecord.ModelSpace)
            Dim ms As BlockTableRecord = tr.GetObject(modelSpaceId, OpenMode.ForRead)
            Dim schemaId As ObjectId = ms.ExtensionDictionary
            If schemaId.IsNull Then Return vbFalse
            Dim schemaDict As DBDictionary = tr.GetObject(schemaId, OpenMode.ForRead)
            Try
                Dim entryId As ObjectId = schemaDict.GetAt("ZCAD_GEOLOCATION")
                If Not IsNothing(entryId) Then
                    Dim zcadGeo As Object = tr.GetObject(entryId, OpenMode.ForWrite)
                    zcadGeo.CoordinateSystem = wkt
                    zcadGeo.HorizentalUnitsScale = InsUnitsValue
                    zcadGeo.HorizontalUnits = Units
                    zcadGeo.VerticalUnitsScale = InsUnitsValue
                    zcadGeo.VerticalUnits = Units
                    ' The GeoRSS point is a fixed literal and is the same for every code written.
                    zcadGeo.GeoRSSTag = "<georss:point>48.237923 -4.543598</georss:point>"
                    ' The commit happens only after every property is set; an exception leaves all
                    ' of them uncommitted.
                    tr.Commit()
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                tr.Dispose()
                Return False
            End Try
        End Using
        Return False
    End Function
    ''' <summary>
    ''' Same lookup as OE_Get_Crs_ZCAD_GEOLOCATION, for the ACAD_GEOGRAPHICDATA entry, returning its
    ''' CoordinateSystem text or Nothing.
    ''' </summary>
    Public Function OE_Get_Crs_ACAD_GEOGRAPHICDATA() As String
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim modelSpaceId As ObjectId = bt(BlockTableRecord.ModelSpace)
            Dim ms As BlockTableRecord = tr.GetObject(modelSpaceId, OpenMode.ForRead)
            Dim schemaId As ObjectId = ms.ExtensionDictionary
            If schemaId.IsNull Then Return Nothing
            Dim schemaDict As DBDictionary = tr.GetObject(schemaId, OpenMode.ForRead)
            Try
                Dim entryId As ObjectId = schemaDict.GetAt("ACAD_GEOGRAPHICDATA")
                If Not IsNothing(entryId) Then
                    Dim GEOGRAPHICDATA As Object = tr.GetObject(entryId, OpenMode.ForRead)
                    Return GEOGRAPHICDATA.CoordinateSystem
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                tr.Dispose()
                Return Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Debug dump of every object in the drawing. It walks each handle value from 1 to one below
    ''' Handseed, resolves it without creating anything (createIfNotFound False), and skips null or
    ''' erased ids and any handle that throws. For the rest it prints handle, .NET type, RX class,
    ''' DXF name and owner handle. The loop length follows the handle seed, not the object count.
    ''' </summary>
    Public Sub OE_List_All_DBObjects()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using trans = db.TransactionManager.StartTransaction()
            Dim handleCount = db.Handseed.Value - 1
            For i As Long = 1 To handleCount
                Try
                    Dim objId = db.GetObjectId(False, New Handle(i), 0)
                    ' On ignore les null ou erased
                    If objId.IsNull OrElse objId.IsErased Then
                        Continue For
                    End If

                    Dim oDb = trans.GetObject(objId, OpenMode.ForRead, False)

                    ' Affichages
                    Debug.Print("--------------------------------")
                    Debug.Print("Handle : " & oDb.Handle.ToString())
                    Debug.Print("Type .NET : " & oDb.GetType().FullName)
                    Debug.Print("RXClass : " & oDb.GetRXClass().Name)
                    Debug.Print("DXF Name : " & oDb.GetRXClass().DxfName)

                    ' Exemple de propriété
                    If Not oDb.OwnerId.IsNull Then
                        Debug.Print("Owner : " & oDb.OwnerId.Handle.ToString())
                    End If
                Catch
                    Continue For
                End Try
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Returns the drawing's ESRI WKT as the value of the first TypedValue in the ESRI_PRJ Xrecord;
    ''' any further values are ignored. A missing key, an empty buffer or a non-Xrecord entry all
    ''' end in the catch and give Nothing.
    ''' </summary>
    Public Function OE_Get_Crs_ACAD_ESRI_PRJ() As String
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' a) Ouvrir le NamedObjectsDictionary
            Dim namedObjDict As DBDictionary =
            DirectCast(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead),
                       DBDictionary)
            ' Récupérer l’ID de l’entrée "ESRI_PRJ"
            Try
                Dim xrecId As ObjectId = namedObjDict.GetAt("ESRI_PRJ")
                If Not IsNothing(xrecId) Then
                    ' Ouvrir le Xrecord en lecture
                    Dim xrecESRI As Object = tr.GetObject(xrecId, OpenMode.ForRead)
                    Return xrecESRI.Data.AsArray()(0).Value.ToString()
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try

        End Using
    End Function
    ''' <summary>
    ''' Replaces the contents of an existing ESRI_PRJ Xrecord with one string TypedValue (group code
    ''' 1) holding the WKT; an absent entry is not created here. INSUNITS is forced to Meters first,
    ''' even if the update then fails. After the commit, a named drawing is saved to its own file as
    ''' DwgVersion.AC1027, while a drawing never saved stays unsaved. The result is False on any
    ''' failure and True otherwise.
    ''' </summary>
    Public Function OE_Set_Crs_ACAD_ESRI_PRJ(wkt As String) As Boolean
        ''' <summary>
        ''' Ancienne méthode écrase !!!
        ''' Cette commande met à jour la valeur ESRI_PRJ.
        ''' Comme vous l'avez correctement noté, vous devez modifier l'enregistrement Xrecord existant plutôt 
        ''' que d'essayer de modifier la structure DBDictionary.
        ''' Il s'agit essentiellement d'ajouter les lignes suivantes au document DWG
        ''' 0 SECTION 2 OBJECTS
        ''' 0 DICTIONARY 5 C7210 330 C7F60 100 AcDbDictionary 102 ACAD_ESRI 5 C7227 330 C7210 100 AcDbDictionary 3 PRJ 350 C725F 345 C725F 102 } 0 <= Add this line 
        ''' 0 DICTIONARY 5 C7F60 330 403 100 AcDbDictionary 0 DWGPROPS 5 C7F63 330 C7F60 100 AcDbDictionary 102 AEC_UNITS_CONTROL 5 7FC 330 C7F63 100 AcDbDictionary 102 AEC_TRACKPREFERENCES 5 7FD 330 C7F63 100 AcDbDictionary 102 } 102 ACAD_WIPEOUT_VARS 5 804 330 C7F63 100 AcDbDictionary 102 INTACT 5 805 330 804 100 AcDbDictionary 102 } 102 } 0 DICTIONARY 5 C7210 330 C7F60 100 AcDbDictionary 102 ACAD_ESRI 5 C7227 330 C7210 100 AcDbDictionary 3 PRJ 350 C725F 345 C725F 102 } <= Add this line 0 XRECORD 5 C725F 330 C7227 100 AcDbXrecord 280 1 1 ''' </summary>
        ''' <param name="wkt"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using doc.LockDocument()

            ' On force ici l’unité en mètres
            db.Insunits = UnitsValue.Meters

            ' 1) Ouvrir dans un transaction
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Try
                    ' a) Récupérer le NamedObjectsDictionary et vérifier la présence de "ESRI_PRJ"
                    Dim namedObjDict As DBDictionary =
                          DirectCast(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

                    ' Returning inside the Using blocks still disposes the transaction uncommitted
                    ' and releases the document lock.
                    If Not namedObjDict.Contains("ESRI_PRJ") Then
                        ' Si l’entrée n’existe pas, on n’insère pas de nouvel enregistrement ici.
                        ' On sort en retournant Faux, pour ne pas créer d’entrée supplémentaire.
                        Return vbFalse
                    End If

                    ' b) Ouvrir le Xrecord existant
                    Dim xrecId As ObjectId = namedObjDict.GetAt("ESRI_PRJ")
                    If xrecId.IsNull Then
                        ' L’ID est nul, on sort prudemment.
                        Return vbFalse
                    End If

                    ' c) Ouvrir le Xrecord pour écriture
                    Dim xrec = CType(tr.GetObject(xrecId, OpenMode.ForWrite), Xrecord)

                    ' d) Écraser le ResultBuffer existant par un TypedValue contenant wktText
                    '    (pour remplacer complètement l’ancien contenu).
                    xrec.Data = New ResultBuffer(New TypedValue(1, wkt)) ' RTSTR = 1

                    ' e) Valider (commit) les modifications.
                    tr.Commit()

                Catch ex As Exception
                    ' En cas d’exception, on signale l’erreur et on retourne Faux
                    Debug.Print(ex.ToString())
                    Return vbFalse

                End Try ' <- fin du Try local
            End Using ' <- fin du Using tr

            ' ────────────────────────────────────────────────────────
            ' Si tout s’est déroulé sans exception, on procède à la
            ' sauvegarde éventuelle du fichier, document encore verrouillé.
            ' ────────────────────────────────────────────────────────

            ' f) Un dessin nommé est sauvegardé sous le même nom (vous pouvez ajuster la version) ;
            '    un nouveau dessin, dont le nom de fichier est encore son gabarit, ne l'est pas.
            If doc.IsNamedDrawing Then
                Try
                    ' The save runs after the transaction is disposed but while the lock is still
                    ' held. A failed save returns False even though the Xrecord change is already
                    ' committed to the database.
                    db.SaveAs(db.Filename, True,
                          DwgVersion.AC1027,
                          db.SecurityParameters)
                Catch ex As System.Exception
                    Debug.Print(ex.ToString())
                    Return vbFalse
                End Try
            End If

        End Using ' <- fin du Using doc

        ' Si on arrive ici, tout s’est bien passé.
        Return vbTrue
    End Function

    ''' <summary>
    ''' Unlike OE_Set_Crs_ACAD_ESRI_PRJ, this always ends with a fresh ESRI_PRJ: any existing entry
    ''' is erased and removed, then a new Xrecord holding one group-code-1 string is added and
    ''' registered. It neither changes INSUNITS nor saves. If the existing entry is not an Xrecord,
    ''' DirectCast throws and False is returned with nothing committed.
    ''' </summary>
    Public Function OE_Create_Or_Replace_ESRI_PRJ(wkt As String) As Boolean
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Try
                    ' 1. Accéder au NamedObjectsDictionary ouvert en écriture
                    Dim namedObjDict As DBDictionary =
                DirectCast(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite), DBDictionary)

                    ' The named objects dictionary is opened for write from the start because the
                    ' entry is both removed and added in this one transaction.
                    If namedObjDict.Contains("ESRI_PRJ") Then
                        ' 2. Ouvrir l’entrée éventuelle en écriture
                        Dim xrecSId As ObjectId = namedObjDict.GetAt("ESRI_PRJ")
                        Dim xrecS As Xrecord = DirectCast(tr.GetObject(xrecSId, OpenMode.ForWrite), Xrecord)

                        ' 3. Supprimer l’ancienne version
                        xrecS.Erase()

                        ' 4. Retirer du dictionnaire
                        namedObjDict.Remove("ESRI_PRJ")

                    End If


                    ' 5. Créer un nouveau Xrecord contenant le WKT
                    Dim xrec As New Xrecord()
                    ' XlateReferences True lets object references in the Xrecord be translated
                    ' when it is deep-cloned; this buffer holds only text.
                    xrec.XlateReferences = True
                    xrec.Data = New ResultBuffer(New TypedValue(1, wkt))

                    ' 6. Ajouter l’entrée dans le dictionnaire
                    namedObjDict.SetAt("ESRI_PRJ", xrec)
                    tr.AddNewlyCreatedDBObject(xrec, True)

                    tr.Commit()
                    Return True

                Catch ex As Exception
                    Debug.Print(ex.ToString())
                    Return False
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Batch download over HTTP from the public EPSG web service. For each row of the epsg sheet,
    ''' it fetches the ESRI WKT for the code in column index 2 and saves it in the ESRI folder under
    ''' the name in column index 0. Set_CRS and Oe_Test_CRS later look up that file name by code.
    ''' Codes whose download fails are collected and logged one per line after the loop.
    ''' </summary>
    Public Sub OE_Get_wkt_from_epsgio()
        '''--------------------------------------------------------------------------------------------------
        'Crs Récupération des objet esri (grâce à epsg.io)
        'Récupérer la liste des epsg issu de la liste epsg.
        'La télécharger membre par membre.
        '''--------------------------------------------------------------------------------------------------
        Dim listerreurs As New List(Of String)
        Dim listeCrs As New List(Of List(Of String))
        listeCrs = OE_Epp_F.ClasseurToLists("C:\Wellevio_zw\_res\crs\_Crs_Wkt\epsg.xlsx", "epsg")
        For Each ListI In listeCrs
            Dim localfile As String = "C:\Wellevio_zw\_res\crs\_Crs_Esri\" & ListI.Item(0) & ".esriwkt"
            Dim internetfile As String = "https://epsg.io/" & ListI.Item(2) & ".esriwkt"
            Dim resultat As Boolean = OE_Http.Http_TelechargerTexteVersFichier(internetfile, localfile)
            If resultat = False Then
                listerreurs.Add(ListI.Item(2))
            End If
            If resultat = True Then
                Debug.Print(ListI.Item(2) & " Téléchargé")
            End If
            Continue For
        Next
        For Each i As String In listerreurs
            OE_Logger.Logger_ecrire_raw(i)
        Next
    End Sub
    ''' <summary>
    ''' Inventories the units across the WKT1 library. Each .wkt file yields a row of code, WKT
    ''' type, unit name and factor to SI through OE_scripter_Get_units, and files that fail to parse
    ''' are skipped. The rows are written both as a semicolon-separated log_units.csv and as
    ''' log_units.xlsx in the WKT1 folder.
    ''' </summary>
    Public Sub OE_Lister_CRS_Units()
        Dim listeWKT1 As New List(Of String)
        listeWKT1 = System.IO.Directory.GetFiles(WKT1_FOLDER, "*.wkt").ToList
        Dim LogUnits As New List(Of List(Of String))
        Dim mres As Boolean
        For Each iwkt1 In listeWKT1
            Dim listunits As New List(Of String)
            listunits = OE_scripter_Get_units(OE_Fichiers_Textes_F.Oe_Fichier_String(iwkt1), iwkt1)
            If Not IsNothing(listunits) Then
                LogUnits.Add(listunits)
            End If
        Next
        mres = OE_Epp_F.LList_to_csv(LogUnits, WKT1_FOLDER, "log_units.csv", ";")
        mres = OE_Epp_F.ListeToTableau(0, WKT1_FOLDER & "\" & "log_units.xlsx", "units", LogUnits)
    End Sub
    ''' <summary>
    ''' Parses one WKT1 text into a four-column row, turning a missing factor into an empty string
    ''' so every row has the same width. Any parse exception returns Nothing, which the caller uses
    ''' to skip the file.
    ''' </summary>
    Public Function OE_scripter_Get_units(wkt As String, nomfichier As String) As List(Of String)
        Try
            Dim logunits As New List(Of String)
            Dim OinfoWkt1 As OE_Wkt1_Info = OE_Wkt1_reader.ReadWkt1(wkt)
            Debug.Print(OinfoWkt1.EpsgCode)
            logunits.Add(OinfoWkt1.EpsgCode.ToString)
            logunits.Add(OinfoWkt1.WktType.ToString)
            logunits.Add(OinfoWkt1.Unit)
            If Not IsNothing(OinfoWkt1.UnitToSi) Then
                logunits.Add(OinfoWkt1.UnitToSi.Value)
            Else
                logunits.Add("")
            End If
            Return logunits
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps a WKT unit name to the drawing's UnitsValue, ignoring case and surrounding spaces, so "
    ''' Metre " becomes "metre" and gives Meters. Only metre, millimetre, foot and US survey foot
    ''' are recognised, in the spellings listed. Blank input gives Undefined, and any other name,
    ''' such as "kilometre", falls back to Meters. Callers therefore cannot tell an unrecognised
    ''' unit from metres.
    ''' </summary>
    Public Function OE_Crs_GetUnitsValue(ByVal unitName As String) As ZwSoft.ZwCAD.DatabaseServices.UnitsValue
        ' Retourne l’UnitsValue interne AutoCAD/ZwCAD correspondant
        ' au nom d’unité lu (typiquement extrait d’un WKT Esri).
        ' Si le nom n’est pas reconnu, on retombe par défaut sur Meters.
        ''' <param name="unitName">Le nom de l’unité tel qu’il apparaît dans le WKT</param>
        ''' <returns>La valeur de l’énumération UnitsValue correspondante</returns>

        If String.IsNullOrWhiteSpace(unitName) Then
            ' Si unitName est vide ou nul, on retourne Undefined
            Return ZwSoft.ZwCAD.DatabaseServices.UnitsValue.Undefined
        End If

        Dim u As String = unitName.Trim().ToLowerInvariant()

        Select Case u
            Case "metre", "meter"
                Return ZwSoft.ZwCAD.DatabaseServices.UnitsValue.Meters
            Case "millimetre", "millimeter"
                Return ZwSoft.ZwCAD.DatabaseServices.UnitsValue.Millimeters
            Case "foot"
                ' Int = foot = 2 ... Hypothèse
                Return ZwSoft.ZwCAD.DatabaseServices.UnitsValue.Feet
            Case "us survey foot"
                ' Int = US Survey Foot = 21 ... Hypothèse
                Return ZwSoft.ZwCAD.DatabaseServices.UnitsValue.USSurveyFeet
            Case Else
                ' Par défaut, retourner Meters → INSUNITS=6
                Return ZwSoft.ZwCAD.DatabaseServices.UnitsValue.Meters
        End Select

    End Function
    ''' <summary>
    ''' Loads every .esriwkt file into the wktesri table of DBPROJ as a row of code and wkt, the
    ''' code being the file name without its extension, so 2056.esriwkt gives code 2056. Rows are
    ''' inserted one file at a time through a single-row list that is cleared before each insert.
    ''' This table is what OE_Get_epsg_From_WktEsri searches.
    ''' </summary>
    Public Sub Scripter_Sqlite_load()

        Dim listeEsri As New List(Of String)
        Dim LogUnits As New List(Of List(Of String))
        Dim mres As Boolean
        listeEsri = System.IO.Directory.GetFiles(WKTESRI_FOLDER, "*.esriwkt").ToList
        Dim table As String = "wktesri"
        Dim field As List(Of String) = New List(Of String)
        field.Add("code")
        field.Add("wkt")

        For Each esri In listeEsri
            Dim LineObject As List(Of String) = New List(Of String)
            Dim xcode As String = Replace(Path.GetFileName(esri), ".esriwkt", "")
            LineObject.Add(xcode)
            LineObject.Add((OE_Fichiers_Textes_F.Oe_Fichier_String(esri)))

            LogUnits.Clear()
            LogUnits.Add(LineObject)
            mres = MesSqlite.Slite_Insert_FromLList_P(DBPROJ, table, field, LogUnits, False, "INSERT", 0, Nothing, Nothing)
        Next
    End Sub


End Module
