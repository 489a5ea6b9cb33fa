' Asks for a five-character commune code, downloads the cadastre DXF archives linked from a web
' page for that code into a local folder, and extracts them. Each extracted DXF is then inserted
' into the drawing as a block at the origin and deleted. The base URL and the local folder both
' come from Bdr_LireOption.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

Module OE_Cadastre_F

 Public Sub OE_Inserer_Cadastre()
	''cree la furm pour renseigner le code insee à 5 chiffres
	Dim form As New OE_Cadastre_Form
	If Not form.ShowDialog().GetValueOrDefault() Then Exit Sub

	Dim codeinsee As String = form.CodeInsee
	' The URL is the configured base, the first two characters of the code, a slash and the full
	' code; for example, code 12345 gives base & "12/12345".
	Dim Piksi_Cadastre_dxf_url As String = Bdr_LireOption("Cadastre_dxf_url") & Left(codeinsee, 2) & "/" & codeinsee

	Dim Piksi_Cadastre_dxf_chemin As String = Bdr_LireOption("Cadastre_dxf_chemin") & codeinsee & "/"
	Test_et_creer_repertoire(Piksi_Cadastre_dxf_chemin)

	Dim LhttpList As List(Of String) = OE_Http.Http_Lister_Ahref(Piksi_Cadastre_dxf_url)

	If Not (IsNothing(LhttpList)) Then
	  Dim LhttpList_dxf As New List(Of String)
	  For Each lenv In LhttpList
		' Any link containing dxf is kept; a file already in the folder is not downloaded again
		' but still counts as ready.
		If lenv Like "*dxf*" Then
		  Dim url_dxf As String = Piksi_Cadastre_dxf_url & "/" & System.IO.Path.GetFileName(New System.Uri(lenv).AbsolutePath)
		  Dim Cheminfichiercible_cadastre_dxf As String = Piksi_Cadastre_dxf_chemin & System.IO.Path.GetFileName(New System.Uri(lenv).AbsolutePath)
		  Dim ok_telecharge_dxf As Boolean = False
		  If Not System.IO.File.Exists(Cheminfichiercible_cadastre_dxf) Then
			ok_telecharge_dxf = OE_Http.Http_Telecharger_Fichier(lenv, Cheminfichiercible_cadastre_dxf)
			OE_Logger.Logger_ecrire(url_dxf)
		  Else : ok_telecharge_dxf = True
		  End If
		  If ok_telecharge_dxf = True Then
			LhttpList_dxf.Add(Cheminfichiercible_cadastre_dxf)
		  End If
		End If
	  Next

	  ' Each kept file is extracted into the same folder, where the DXF scan below picks the
	  ' results up.
	  For Each file In LhttpList_dxf
		OE_Compress.TarBz2_Extract_Dxf(file, Piksi_Cadastre_dxf_chemin)
	  Next

	  ' Only top-level DXF files are inserted, and each is deleted afterwards, while the
	  ' downloaded archives remain and so are skipped on later runs.
	  Dim Table_test As String() = System.IO.Directory.GetFiles(Piksi_Cadastre_dxf_chemin, "*.DXF", IO.SearchOption.TopDirectoryOnly)

	  For Each test In Table_test

		Dim Point3d_Insertion As New Point3d(0, 0, 0)
		Dim Rotation_bloc As Double = 0
		Dim Scale_bloc As Double = 1

		' Origin, no rotation and scale 1 keep the data at its own coordinates; the returned id is
		' unused, and a failed insertion is only logged inside the call.
		Block_Insertion_From_File_ObjectId(test, Point3d_Insertion, Rotation_bloc, Scale_bloc)
		System.IO.File.Delete(test)
	  Next

	Else : MsgBox("Pas de fichier trouvé pour INSEE: " & codeinsee)
	End If

  End Sub


End Module
