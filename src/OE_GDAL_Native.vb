' Converts a single 2D point between two coordinate reference systems identified by integer codes,
' by calling the GDAL/OGR C API through P/Invoke. A code-to-authority table supplies the authority
' prefix that turns each code into a definition such as "EPSG:1234". OE_Init_Crs_Authority fills
' that table from a spreadsheet sheet, and until it runs OE_Transform returns Nothing for every
' code. Each transform call creates its own source and target spatial references and
' transformation handle, and releases them before returning. A batch check walks the same sheet
' and logs every code whose transformation to or from EPSG:4326 cannot be created.
Imports System.Runtime.InteropServices
Imports CallaLix.OE_Pnt2D

Module OE_GDAL_Native
    ''' <summary>
    ''' This is GDAL's OAMS_TRADITIONAL_GIS_ORDER value: coordinates are passed as x =
    ''' easting/longitude and y = northing/latitude, whatever axis order the CRS definition
    ''' declares.
    ''' </summary>
    Private Const OAMS_TRADITIONAL_GIS_ORDER As Integer = 0

    ''' <summary>
    ''' The OSR/OCT functions use the C calling convention, and strings are marshalled as ANSI to
    ''' match GDAL's char* parameters.
    ''' </summary>
    <DllImport("gdal.dll", CallingConvention:=CallingConvention.Cdecl,
           CharSet:=CharSet.Ansi, EntryPoint:="OSRNewSpatialReference")>
    Private Function OSRNewSpatialReference(wkt As String) As IntPtr
    End Function

    ''' <summary>
    ''' Returns an OGRErr code, where 0 (OGRERR_NONE) means success; callers treat any other value
    ''' as an invalid definition.
    ''' </summary>
    <DllImport("gdal.dll", CallingConvention:=CallingConvention.Cdecl,
           CharSet:=CharSet.Ansi, EntryPoint:="OSRSetFromUserInput")>
    Private Function OSRSetFromUserInput(hSRS As IntPtr, definition As String) As Integer
    End Function

    <DllImport("gdal.dll", CallingConvention:=CallingConvention.Cdecl,
           EntryPoint:="OSRSetAxisMappingStrategy")>
    Private Sub OSRSetAxisMappingStrategy(hSRS As IntPtr, strategy As Integer)
    End Sub

    <DllImport("gdal.dll", CallingConvention:=CallingConvention.Cdecl,
           EntryPoint:="OSRDestroySpatialReference")>
    Private Sub OSRDestroySpatialReference(hSRS As IntPtr)
    End Sub

    <DllImport("gdal.dll", CallingConvention:=CallingConvention.Cdecl,
           EntryPoint:="OCTNewCoordinateTransformation")>
    Private Function OCTNewCoordinateTransformation(hSourceSRS As IntPtr, hTargetSRS As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Transforms nCount points in place in the three arrays and returns nonzero on success or 0 on
    ''' failure; In/Out makes the results come back into the managed arrays.
    ''' </summary>
    <DllImport("gdal.dll", CallingConvention:=CallingConvention.Cdecl,
           EntryPoint:="OCTTransform")>
    Private Function OCTTransform(hCT As IntPtr, nCount As Integer,
                          <[In], Out> x() As Double,
                          <[In], Out> y() As Double,
                          <[In], Out> z() As Double) As Integer
    End Function

    <DllImport("gdal.dll", CallingConvention:=CallingConvention.Cdecl,
           EntryPoint:="OCTDestroyCoordinateTransformation")>
    Private Sub OCTDestroyCoordinateTransformation(hCT As IntPtr)
    End Sub

    ''' <summary>
    ''' Maps a numeric CRS code to its authority name, taken from column 1 of the sheet with the
    ''' code in column 2; it stays empty until OE_Init_Crs_Authority runs.
    ''' </summary>
    Dim CrsAuthority As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Rebuilds the table from scratch, so a second call reloads rather than appends. Rows whose
    ''' code column is not an integer are skipped, and when a code appears twice the first row's
    ''' authority is kept.
    ''' </summary>
    Public Sub OE_Init_Crs_Authority()
        CrsAuthority.Clear()
        Dim listcrs As New List(Of List(Of String))
        listcrs = OE_Epp_F.ClasseurToLists("C:\Wellevio_zw\_res\crs\epsg.xlsx", "epsg_full")
        For Each coord As List(Of String) In listcrs
            Dim code As Integer
            If Integer.TryParse(coord(2), code) AndAlso Not CrsAuthority.ContainsKey(code) Then
                CrsAuthority.Add(code, coord(1))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns Nothing for unknown codes, and OE_Transform turns that into an error.
    ''' </summary>
    Public Function OE_Get_Crs_Authority(code As Integer) As String
        If CrsAuthority.ContainsKey(code) Then Return CrsAuthority(code)
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the transformed point, or Nothing on any failure. The reason is only written to the
    ''' debug output, so callers must test the result for Nothing.
    ''' </summary>
    Public Function OE_Transform(codeIn As Integer, codeOut As Integer, pt As OE_Pnt2D) As OE_Pnt2D
        ' Handles start at zero so the Finally block can tell which native objects were actually
        ' created before an exception.
        Dim hSrcSRS As IntPtr = IntPtr.Zero
        Dim hDstSRS As IntPtr = IntPtr.Zero
        Dim hCT As IntPtr = IntPtr.Zero

        Try
            Dim authorityIn As String = OE_Get_Crs_Authority(codeIn)
            Dim authorityOut As String = OE_Get_Crs_Authority(codeOut)

            If String.IsNullOrWhiteSpace(authorityIn) Then
                Throw New Exception("Autorité introuvable pour le CRS : " & codeIn)
            End If
            If String.IsNullOrWhiteSpace(authorityOut) Then
                Throw New Exception("Autorité introuvable pour le CRS : " & codeOut)
            End If

            ' For example, authority " epsg" with code 1234 gives "EPSG:1234", the authority:code
            ' form that OSRSetFromUserInput accepts.
            Dim sourceCrs As String = authorityIn.Trim.ToUpper & ":" & codeIn
            Dim targetCrs As String = authorityOut.Trim.ToUpper & ":" & codeOut

            ' The spatial reference is created empty (no WKT) and filled afterwards from the
            ' authority:code string.
            hSrcSRS = OSRNewSpatialReference(Nothing)
            If hSrcSRS = IntPtr.Zero Then Throw New Exception("Impossible de créer le CRS source")

            hDstSRS = OSRNewSpatialReference(Nothing)
            If hDstSRS = IntPtr.Zero Then Throw New Exception("Impossible de créer le CRS destination")

            If OSRSetFromUserInput(hSrcSRS, sourceCrs) <> 0 Then
                Throw New Exception("CRS source invalide : " & sourceCrs)
            End If

            If OSRSetFromUserInput(hDstSRS, targetCrs) <> 0 Then
                Throw New Exception("CRS destination invalide : " & targetCrs)
            End If

            ' Without this, GDAL follows the axis order declared by the authority, so for some
            ' geographic CRSs latitude would arrive in X.
            OSRSetAxisMappingStrategy(hSrcSRS, OAMS_TRADITIONAL_GIS_ORDER)
            OSRSetAxisMappingStrategy(hDstSRS, OAMS_TRADITIONAL_GIS_ORDER)

            hCT = OCTNewCoordinateTransformation(hSrcSRS, hDstSRS)
            If hCT = IntPtr.Zero Then Throw New Exception("Transformation impossible : " & sourceCrs & " -> " & targetCrs)

            ' OCTTransform works on arrays, so the single point is wrapped in one-element arrays.
            Dim x(0) As Double
            x(0) = pt.X

            Dim y(0) As Double
            y(0) = pt.Y

            ' Height stays 0.0 and the transformed z is discarded; only X and Y are returned.
            Dim z(0) As Double

            If OCTTransform(hCT, 1, x, y, z) = 0 Then Throw New Exception("Échec transformation du point")

            Return New OE_Pnt2D With {.X = x(0), .Y = y(0)}
        Catch ex As Exception
            Debug.Print("Erreur transformation " & codeIn & " -> " & codeOut & " : " & ex.Message)
            Return Nothing
        Finally
            ' The transformation is destroyed before the two spatial references it was built from.
            If hCT <> IntPtr.Zero Then OCTDestroyCoordinateTransformation(hCT)
            If hSrcSRS <> IntPtr.Zero Then OSRDestroySpatialReference(hSrcSRS)
            If hDstSRS <> IntPtr.Zero Then OSRDestroySpatialReference(hDstSRS)
        End Try
    End Function


    ''' <summary>
    ''' Checks, for every sheet row, that a transformation can be built from the CRS to EPSG:4326
    ''' and back, and logs one tab-separated line for each failing direction. It reads the sheet
    ''' directly and does not depend on CrsAuthority.
    ''' </summary>
    Sub OE_Test_All_CRS()
        Dim listcrs As List(Of List(Of String)) =
            OE_Epp_F.ClasseurToLists("C:\Wellevio_zw\_res\crs\epsg.xlsx", "epsg_full")

        For Each coord As List(Of String) In listcrs
            Dim authority As String = coord(1).Trim.ToUpper
            Dim code As Integer
            If Not Integer.TryParse(coord(2), code) Then
                OE_Logger.Logger_ecrire_raw(authority & vbTab & coord(2) & vbTab & "Code invalide")
                Continue For
            End If

            If Not OE_Test_Transformation(authority, code, "EPSG", 4326) Then
                OE_Logger.Logger_ecrire_raw(
                    authority & vbTab & code & vbTab &
                    "EPSG" & vbTab & 4326
                )
            End If

            If Not OE_Test_Transformation("EPSG", 4326, authority, code) Then
                OE_Logger.Logger_ecrire_raw(
                    "EPSG" & vbTab & 4326 & vbTab &
                    authority & vbTab & code
                )
            End If
        Next
    End Sub
    ''' <summary>
    ''' Only checks that GDAL can build the transformation. No point is transformed, so a CRS pair
    ''' can pass here and still fail in OCTTransform. Any failure, including an exception, yields
    ''' False.
    ''' </summary>
    Private Function OE_Test_Transformation(
            authorityIn As String,
            codeIn As Integer,
            authorityOut As String,
            codeOut As Integer) As Boolean

        Dim hSrcSRS As IntPtr = IntPtr.Zero
        Dim hDstSRS As IntPtr = IntPtr.Zero
        Dim hCT As IntPtr = IntPtr.Zero

        Try
            Dim sourceCrs As String = authorityIn.Trim.ToUpper & ":" & codeIn
            Dim targetCrs As String = authorityOut.Trim.ToUpper & ":" & codeOut

            hSrcSRS = OSRNewSpatialReference(Nothing)
            ' Returning from inside Try still runs Finally, so partially created handles are
            ' released.
            If hSrcSRS = IntPtr.Zero Then Return False

            hDstSRS = OSRNewSpatialReference(Nothing)
            If hDstSRS = IntPtr.Zero Then Return False

            If OSRSetFromUserInput(hSrcSRS, sourceCrs) <> 0 Then Return False
            If OSRSetFromUserInput(hDstSRS, targetCrs) <> 0 Then Return False

            OSRSetAxisMappingStrategy(hSrcSRS, OAMS_TRADITIONAL_GIS_ORDER)
            OSRSetAxisMappingStrategy(hDstSRS, OAMS_TRADITIONAL_GIS_ORDER)

            hCT = OCTNewCoordinateTransformation(hSrcSRS, hDstSRS)

            Return hCT <> IntPtr.Zero

        Catch ex As Exception
            Return False

        Finally
            If hCT <> IntPtr.Zero Then OCTDestroyCoordinateTransformation(hCT)
            If hSrcSRS <> IntPtr.Zero Then OSRDestroySpatialReference(hSrcSRS)
            If hDstSRS <> IntPtr.Zero Then OSRDestroySpatialReference(hDstSRS)
        End Try
    End Function
End Module
