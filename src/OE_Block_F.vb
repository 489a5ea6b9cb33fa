' Brings an external drawing file into the active drawing as a block and places one reference of
' it, and reads attribute text back from a placed reference. The file importer adds the block
' definition only when its name is not yet in the block table and commits that. It then hands the
' name to the reference inserter, which adds the reference to the current space with one attribute
' reference per non-constant attribute definition. All methods work on the active document's
' database, and the two insertion methods log exceptions instead of throwing.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

Module OE_Block_F

  ''' <summary>
  ''' Returns the text of the first attribute on the block reference whose tag equals Tag, or
  ''' Nothing when the reference has no attributes or none matches; ObjectID must open as a
  ''' BlockReference or the assignment fails.
  ''' </summary>
  Public Function OE_Block_Lireattribut(ByVal ObjectID As ObjectId, ByVal Tag As String) As String
	Dim FicDoc As Database = Application.DocumentManager.MdiActiveDocument.Database
	Dim blkref As BlockReference ' Ouverture de la reference de block
	Dim atts As AttributeCollection 'Création collection avec les totos
	Dim attRef As AttributeReference ' Definition ATTRIBUT REference

	Dim memOK As Boolean = 0

	Using trans = FicDoc.TransactionManager.StartTransaction() 'Démarrage d'une transaction

	  ' ObjectID must point to a block reference, opened for read, so nothing is changed.
	  blkref = trans.GetObject(ObjectID, OpenMode.ForRead)
	  'Test si entité attributeblock
	  If blkref.AttributeCollection.Count > 0 Then
		atts = blkref.AttributeCollection
		For Each attId As ObjectId In atts
		  Dim dbObj As DBObject = trans.GetObject(attId, OpenMode.ForRead)
		  attRef = dbObj
		  If attRef.Tag.ToString() = Tag Then
			Return attRef.TextString
		  End If
		Next
	  End If

	  ' Reached only when no tag matched, and memOK is never set, so the result here is always
	  ' Nothing.
	  If memOK = False Then
		OE_Block_Lireattribut = Nothing
		Exit Function
	  End If

	  trans.Commit()
	End Using
  End Function


  ''' <summary>
  ''' Returns the ObjectId of the new reference, or a null ObjectId when reading or importing the
  ''' file fails, with the exception logged.
  ''' </summary>
  Public Function Block_Insertion_From_File_ObjectId(ByVal CHemin As String, ByVal LePoint3D As Point3d, ByVal LaRotation As Double, ByVal Echelle As Double) As ObjectId
	Dim aDoc As Document = Application.DocumentManager.MdiActiveDocument
	Dim ThisDrawing As Database = aDoc.Database
	Dim Trouve As Boolean = False
	Dim dbBlock As New Database

	Try

	  'Lecture du fichier à importer
	  Dim fic As New IO.FileInfo(CHemin)
	  Dim sExt As String = fic.Extension
	  ' The extension is compared upper-cased, so .dwg and .DWG both go to ReadDwgFile; any other
	  ' extension, not only .dxf, is read as DXF, with errors reported to a fixed log file.
	  If sExt.ToUpper = ".DWG" Then
		dbBlock.ReadDwgFile(CHemin, IO.FileShare.Read, True, "")
	  Else
		dbBlock.DxfIn(CHemin, "C:\Wellevio_zw\_tmp\_log\DxfErrorContext.txt")
	  End If

	  'Import du bloc
	  Dim sBlockName As String = SymbolUtilityServices.GetBlockNameFromInsertPathName(CHemin)

	  ' The block name is the file name without folder or extension, so a path ending in plan.dxf
	  ' gives plan.
	  Dim TblBlock As BlockTable

	  Using LeTrans As Transaction = ThisDrawing.TransactionManager.StartTransaction
		TblBlock = LeTrans.GetObject(ThisDrawing.BlockTableId, OpenMode.ForRead)
		System.Diagnostics.Debug.Print("")
		Try
		  ' Item throws when the name is absent, so the catch is the not-found branch: only then
		  ' is the file's database inserted as a new definition, and an existing definition of the
		  ' same name is reused without importing the file's content.
		  Dim BlkID As ObjectId = TblBlock.Item(sBlockName)
		  Trouve = True
		Catch ex As Exception
		  Trouve = False
		  ThisDrawing.Insert(sBlockName, dbBlock, True)
		End Try
		' Committing here, before the reference is placed, makes the new definition visible to the
		' lookup in the next method's own transaction.
		LeTrans.Commit()
	  End Using

	  Return Block_Insertion_Reference_ObjectId(sBlockName, LePoint3D, LaRotation, Echelle)

	Catch ex As Exception
	  OE_Logger.Logger_ecrire(ex.ToString)
	Finally
	  ' The side database is disposed on every path, success or failure.
	  dbBlock.Dispose()
	End Try

  End Function

 ''' <summary>
 ''' Places one reference of an existing block definition, found by name, in the current space at
 ''' the given point, rotation in radians and uniform scale; a missing name makes Item throw, and
 ''' that is logged.
 ''' </summary>
 Public Function Block_Insertion_Reference_ObjectId(ByVal NomBlock As String, ByVal LePoint3D As Point3d, ByVal LaRotation As Double, ByVal Echelle As Double) As ObjectId
	Dim aDoc As Document = Application.DocumentManager.MdiActiveDocument
	Dim ThisDrawing As Database = aDoc.Database

	Try

	  Using LeTrans As Transaction = ThisDrawing.TransactionManager.StartTransaction()

		'recherche le BloctableId du nomBlock
		Dim LeBlocTable As BlockTable = LeTrans.GetObject(ThisDrawing.BlockTableId, OpenMode.ForRead)
		Dim LeBlocTableId As ObjectId = LeBlocTable.Item(NomBlock.ToString)

		Using LeBlocTableRef As New BlockReference(LePoint3D, LeBlocTableId)
		  ' Current space is opened for write so the reference can be appended; once added to the
		  ' transaction it is discarded if Commit is not reached.
		  Dim LePropTable As BlockTableRecord = LeTrans.GetObject(ThisDrawing.CurrentSpaceId, OpenMode.ForWrite)
		  Dim rxAttDef As ZwSoft.ZwCAD.Runtime.RXClass = ZwSoft.ZwCAD.Runtime.RXObject.GetClass(GetType(AttributeDefinition))
		  LePropTable.AppendEntity(LeBlocTableRef)
		  LeTrans.AddNewlyCreatedDBObject(LeBlocTableRef, True)

		  LeBlocTableRef.Rotation = LaRotation
		  Dim echelleBlock As New Scale3d(Echelle, Echelle, Echelle)
		  LeBlocTableRef.ScaleFactors = echelleBlock

		  ' The id is valid here because the reference was appended to the space above.
		  Block_Insertion_Reference_ObjectId = LeBlocTableRef.ObjectId

		  ' Rotation and scale are set before this loop because BlockTransform, used below to
		  ' place each attribute, is built from them.
		  Dim LeBlocProperties As BlockTableRecord = LeTrans.GetObject(LeBlocTableId, OpenMode.ForRead)

		  For Each objToModify As ObjectId In LeBlocProperties

			Dim dbobj As DBObject = LeTrans.GetObject(objToModify, OpenMode.ForRead)
			If TypeOf dbobj Is AttributeDefinition Then
			  Dim ptrObj As AttributeDefinition = dbobj
			  ' Constant attribute definitions are skipped; each variable one gets a reference
			  ' filled with the definition's default text.
			  If ptrObj.Constant = False Then
				Using AttrRef As AttributeReference = New AttributeReference
				  AttrRef.SetAttributeFromBlock(ptrObj, LeBlocTableRef.BlockTransform)
				  AttrRef.TextString = ptrObj.TextString
				  LeBlocTableRef.AttributeCollection.AppendAttribute(AttrRef)
				  LeTrans.AddNewlyCreatedDBObject(AttrRef, True)
				End Using
			  End If
			End If
		  Next
		End Using

		LeTrans.Commit()
	  End Using

	Catch ex As Exception
	  OE_Logger.Logger_ecrire(ex.ToString)
	End Try

  End Function

End Module
