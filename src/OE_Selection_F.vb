' Builds ZwCAD selection sets from the active document's editor, keeping only entities that match
' one object type and one layer name. There are four ways to pick: the user picks interactively,
' the whole drawing is scanned, the user clicks a crossing polygon, or a window or crossing
' polygon is taken from an existing polyline's vertices. Each function builds the same two-entry
' filter: the type under DxfCode.Start and the layer under DxfCode.LayerName. Each returns Nothing
' when the selection status is not OK, so callers must test for Nothing. Polyline vertices come
' from OE_Polyline_F.OE_Polyline_GetVertexs3D.
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.ApplicationServices
Imports System.Diagnostics


Module OE_Selection_F
    ''' <summary>
    ''' Retourne Selection Filter objet calque
    ''' </summary>
    ''' <returns>ZwSoft.ZwCAD.EditorInput.SelectionSet</returns>
    Public Function OE_Selection_Filter_Object_Layer(ByVal FiltreObjet As String, ByVal FiltreCalque As String) As ZwSoft.ZwCAD.EditorInput.SelectionSet

        Dim ED As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        Dim TyVaCol(1) As TypedValue
        ' An entity must match both entries to be kept. For example, FiltreObjet "LINE" with
        ' FiltreCalque "0" keeps only lines on layer 0.
        TyVaCol.SetValue(New TypedValue(DxfCode.Start, FiltreObjet), 0)
        TyVaCol.SetValue(New TypedValue(DxfCode.LayerName, FiltreCalque), 1)


        Dim SelFi As New SelectionFilter(TyVaCol)

        Dim SelRes As PromptSelectionResult
        Dim SelOpt As New PromptSelectionOptions

        ' Prompts the user to pick objects. Cancelling, or a pick that leaves nothing after
        ' filtering, gives a non-OK status and so Nothing.
        SelRes = ED.GetSelection(SelFi)

        If SelRes.Status = PromptStatus.OK Then
            Return SelRes.Value
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Retourne selection filer all objet calque
    ''' </summary>
    ''' <returns>ZwSoft.ZwCAD.EditorInput.SelectionSet</returns>
    Public Function OE_Selection_ALl_Filter_Object_Layer(ByVal FiltreObjet As String, ByVal FiltreCalque As String) As ZwSoft.ZwCAD.EditorInput.SelectionSet

        Dim ED As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        Dim TyVaCol(1) As TypedValue
        TyVaCol.SetValue(New TypedValue(DxfCode.Start, FiltreObjet), 0)
        TyVaCol.SetValue(New TypedValue(DxfCode.LayerName, FiltreCalque), 1)


        Dim SelFi As New SelectionFilter(TyVaCol)

        Dim SelRes As PromptSelectionResult

        ' Scans the whole drawing database without prompting the user.
        SelRes = ED.SelectAll(SelFi)

        If SelRes.Status = PromptStatus.OK Then
            Return SelRes.Value
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Retourne selection par Crossing
    ''' </summary>
    ''' <returns>ZwSoft.ZwCAD.EditorInput.SelectionSet</returns>
    Public Function OE_Selection_Cross_Perimetre(ByVal FiltreObjet As String, ByVal FiltreCalque As String) As ZwSoft.ZwCAD.EditorInput.SelectionSet
        Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim Db As Database = Doc.Database

        Dim POPT As New ZwSoft.ZwCAD.EditorInput.PromptPointOptions("")
        Dim PtColection As New Point3dCollection
        Dim Contin As Boolean = True
        POPT.Message = vbLf & "Choisir contour de selection"
        POPT.UseDashedLine = True
        Dim Pp As PromptPointResult
        Try
            ' Each accepted point is appended in click order. The loop ends only when GetPoint
            ' reports Cancel or Error, such as on Escape; any other status appends Pp.Value and
            ' prompts again.
            While Contin
                Pp = Doc.Editor.GetPoint(POPT)

                If Pp.Status = PromptStatus.Cancel Or Pp.Status = PromptStatus.Error Then
                    Contin = False
                Else
                    PtColection.Add(Pp.Value)
                End If
            End While
        Catch ex As Exception
            ' An exception while picking is only printed. The points gathered so far are still
            ' used to build the polygon below.
            Debug.Print(ex.ToString)

        End Try


        Dim ED As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        Dim TyVaCol(1) As TypedValue
        TyVaCol.SetValue(New TypedValue(DxfCode.Start, FiltreObjet), 0)
        TyVaCol.SetValue(New TypedValue(DxfCode.LayerName, FiltreCalque), 1)


        Dim SelFi As New SelectionFilter(TyVaCol)

        Dim SelRes As PromptSelectionResult

        ' The clicked points, in order, form the polygon. Crossing keeps entities inside it or
        ' touching its edge.
        SelRes = ED.SelectCrossingPolygon(PtColection, SelFi)

        If SelRes.Status = PromptStatus.OK Then
            Return SelRes.Value
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Selection par Window within sur region polyline, possible aussi par Cross
    ''' </summary>
    ''' <returns>ZwSoft.ZwCAD.EditorInput.SelectionSet</returns>
    Public Function SelectionPolylineIn(ObjectIDPoly As ObjectId,
                                        FiltreObjet As String,
                                        FiltreCalque As String,
                                        optionCross As Boolean) As ZwSoft.ZwCAD.EditorInput.SelectionSet

        Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim Db As Database = Doc.Database

        Dim ED As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        Try

            Dim PtColection As Point3dCollection

            ' The polyline is opened read-only only long enough to copy its vertices. The CType
            ' cast throws if the id is not a Polyline, and the Catch below turns that into
            ' Nothing.
            Using tr As Transaction = Db.TransactionManager.StartTransaction()
                Dim polyligne3D As Polyline = CType(tr.GetObject(ObjectIDPoly, OpenMode.ForRead), Polyline)
                PtColection = OE_Polyline_F.OE_Polyline_GetVertexs3D(polyligne3D)
                tr.Commit()
            End Using

            Dim TyVaCol As TypedValue() = {New TypedValue(DxfCode.Start, FiltreObjet), New TypedValue(DxfCode.LayerName, FiltreCalque)}

            Dim SelFi As New SelectionFilter(TyVaCol)
            Dim SelRes As PromptSelectionResult

            ' True keeps entities inside or crossing the polyline boundary. False keeps only
            ' entities lying entirely inside it.
            If optionCross Then
                SelRes = ED.SelectCrossingPolygon(PtColection, SelFi)
            Else
                SelRes = ED.SelectWindowPolygon(PtColection, SelFi)
            End If

            If SelRes.Status = PromptStatus.OK Then
                Return SelRes.Value
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Any failure, such as a bad id, a wrong entity type or a selection error, ends here
            ' and yields Nothing, the same result as an empty selection.
            Debug.Print("")
            Return Nothing
        End Try
    End Function

End Module
