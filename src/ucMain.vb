' Backs a BricsCAD panel that reads wires, parts, terminals and cable markers from the active
' drawing into grids and lets the user jump to or edit those entities. cmdRead_Click runs the
' shared reader first and then binds the lists it filled. The double-click handlers on the grids
' turn the row's hex handle into an ObjectId, zoom to that entity in model space, then select and
' highlight it. Parts loaded from the current selection become editable on their att_ columns, and
' each changed row writes those values back to the block's attributes. Other buttons turn
' wire-layer lines into polylines and remove mark texts and transparency, each inside a
' transaction that is disposed in Finally.
Imports TORTERIO.TORTERIOAcadConn
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports Teigha.Geometry

Public Class ucMain
    Private Sub cmdRead_Click(sender As Object, e As EventArgs) Handles cmdRead.Click

        ' The value is stored in the shared configuration before the read runs. Val takes the
        ' leading number, so "40%" gives 40 and text that is not a number gives 0.
        cCFG.MarkTransparency = Val(txt_Transparency.Text)
        ' This must run first, because every list bound below (wireList, ElementList,
        ' CableMarkers) is read from cReadData after this call.
        cReadData.ReadData()
        dg_CPs.AutoGenerateColumns = False
        dv_wireList.DataSource = cWire.List2Datatable(cReadData.wireList)

        dgTermList.AutoGenerateColumns = False
        dg_CPs.DataSource = cReadData.GetCPsFromElements(cReadData.ElementList)
        Dim tmpBs As New BindingSource
        ' The terminals go through a BindingSource rather than a DataTable. That is why
        ' dgTermList_CellDoubleClick can cast DataBoundItem straight to cKlemme.
        tmpBs.DataSource = cReadData.GetKlemmenFromElements(cReadData.ElementList)
        dgTermList.DataSource = tmpBs

        Dim tb = cElement.List2Datatable(cReadData.ElementList)
        ' This parts table gets no editable columns and no RowChanged handler, so edits made after
        ' a full read are not written back. Only cmd_SelectBlock_Click wires that up.
        dv_Parts.EditableColumnNames.Clear()
        dv_Parts.DataSource = tb
        ' The handler is removed before it is added so that repeated clicks on Read leave exactly
        ' one subscription. Without this, one double-click would zoom once for every earlier read.
        RemoveHandler dv_Parts.MainGrid.CellDoubleClick, AddressOf dgPartList_CellDoubleClick
        AddHandler dv_Parts.MainGrid.CellDoubleClick, AddressOf dgPartList_CellDoubleClick

        RemoveHandler dv_wireList.MainGrid.CellDoubleClick, AddressOf dgList_CellDoubleClick
        AddHandler dv_wireList.MainGrid.CellDoubleClick, AddressOf dgList_CellDoubleClick


        dgv_Cables.DataSource = cCableMarker.List2Datatable(cReadData.CableMarkers)
        RemoveHandler dgv_Cables.MainGrid.CellDoubleClick, AddressOf dgCableList_CellDoubleClick
        AddHandler dgv_Cables.MainGrid.CellDoubleClick, AddressOf dgCableList_CellDoubleClick
        ' The terminal export runs on every read. The image export and the physics step run only
        ' when their check boxes are ticked.
        cReadData.ExportTerminalList()

        If chk_GenerateImg.Checked Then
            cReadData.ExportElementImgs()
        End If

        If chk_GenPhysics.Checked Then
            cReadData.GenPhysics()
        End If

    End Sub

    ''' <summary>
    ''' This writes an edited parts row back to the drawing. The row's Handle column finds the
    ''' entity, and each column named att_* (ignoring case) sets the attribute tag that remains
    ''' after "att_" is removed. For example, column "ATT_Tag" sets attribute "tag".
    ''' </summary>
    Private Sub dv_Parts_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Dim lock As DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
        Try

            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            trans = doc.Database.TransactionManager.StartTransaction()
            ' The document lock is taken so the entity can be opened for write from this panel.
            ' Finally disposes the transaction before the lock.
            lock = doc.LockDocument()

            Dim hdl As String = CStr(e.Row.Item("Handle"))
            Dim dbObj = CType(TORTERIOAcTools.getObjectByHandle(trans, doc.Database, hdl, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.Entity)

            ' Entities that are not block references have no attributes, so the transaction is
            ' committed without any change.
            If TypeOf dbObj Is Teigha.DatabaseServices.BlockReference Then
                Dim bRef = CType(dbObj, Teigha.DatabaseServices.BlockReference)
                For Each col As DataColumn In CType(dv_Parts.DataSource, DataTable).Columns
                    If col.ColumnName.ToLower Like "att_*" Then
                        Dim att = bRef.AttributeCollection
                        ' Replace removes every "att_" in the name, so a column "att_att_x" would
                        ' target tag "x".
                        TORTERIOAcTools.BlockRefSetAttValue(trans, att, col.ColumnName.ToLower.Replace("att_", ""), e.Row(col.ColumnName).ToString, False, False)
                    End If
                Next
            End If
            ' If anything above throws, this commit is skipped and disposing the transaction
            ' throws away any attribute values already set.
            trans.Commit()
        Catch ex As Exception
            MsgBox("Fehler beim erstellen der Stückliste aus Selektion")
        Finally
            If Not trans Is Nothing Then trans.Dispose()
            If Not lock Is Nothing Then lock.Dispose()
        End Try
    End Sub

    Private Sub dgList_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)

    End Sub

    ''' <summary>
    ''' This zooms to the cable marker in the clicked row. It does nothing for the header row (index
    ''' -1) or an empty handle, and it only acts while the model space layout is active.
    ''' </summary>
    Private Sub dgCableList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then
            Dim tmpHdl As String = CStr(dgv_Cables.MainGrid.Rows(e.RowIndex).Cells("Handle").Value)
            If Not tmpHdl = String.Empty Then
                Dim doc = TORTERIOAcConn.AcadDocument_Current
                With doc
                    If CType(AcadVersionSpecific.getAcadDocCOM(doc, True).ActiveLayout, BricscadDb.IAcadLayout).ModelType Then
                        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
                        Try
                            trans = .TransactionManager.StartTransaction
                            ' The handle is stored as hexadecimal text, so "2A3" becomes 675
                            ' before the ObjectId lookup. Text that is not hex throws and ends in
                            ' the error message.
                            Dim bRef = CType(trans.GetObject((.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(Convert.ToInt64(tmpHdl, 16)), 0)), Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)
                            Dim ex = bRef.GeometricExtents
                            ' The view first zooms to the block's extents. The relative 0.5 scale
                            ' then halves the magnification so the element shows with its
                            ' surroundings.
                            CType(AcadVersionSpecific.getAcadDocCOM(doc, True).Application, BricscadApp.IAcadApplication).ZoomWindow(ex.MinPoint.ToArray, ex.MaxPoint.ToArray)
                            CType(AcadVersionSpecific.getAcadDocCOM(doc, True).Application, BricscadApp.IAcadApplication).ZoomScaled(0.5, BricscadDb.AcZoomScaleType.acZoomScaledRelative)
                            TORTERIOAcConn.AcSetFocus()

                            ' The implied selection makes the entity the pick-first selection for
                            ' the next command. The highlight is applied through the open
                            ' transaction, which is why the code commits it.
                            .Editor.SetImpliedSelection({bRef.Id})

                            TORTERIOAcTools.setObjectHighlight(trans, bRef.Id, True)
                            trans.Commit()
                        Catch ex As Exception
                            MsgBox($"Unbekannter Fehler bei Zoom-To-Element{vbCrLf}{ex.Message}")
                        Finally
                            If Not trans Is Nothing Then
                                trans.Dispose()
                                trans = Nothing
                            End If
                        End Try
                    Else
                        MsgBox("Zum Anzeigen des Elements muß der Modelbereich aktiv sein.")
                    End If
                End With


            End If
        End If
    End Sub

    ''' <summary>
    ''' This works like the cable handler, but for the wire list. The entity is cast to Curve, so
    ''' any line, polyline or other curve handle resolves, while a handle to a non-curve makes the
    ''' cast throw.
    ''' </summary>
    Private Sub dgList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)

        If e.RowIndex >= 0 Then
            Dim tmpHdl As String = CStr(dv_wireList.MainGrid.Rows(e.RowIndex).Cells("Handle").Value)
            If Not tmpHdl = String.Empty Then
                Dim doc = TORTERIOAcConn.AcadDocument_Current
                With doc
                    If CType(AcadVersionSpecific.getAcadDocCOM(doc, True).ActiveLayout, BricscadDb.IAcadLayout).ModelType Then
                        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
                        Try
                            trans = .TransactionManager.StartTransaction
                            Dim objectId As Teigha.DatabaseServices.ObjectId = .Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(Convert.ToInt64(tmpHdl, 16)), 0)
                            Dim ob = CType(trans.GetObject(objectId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Curve)
                            Dim ex = ob.GeometricExtents
                            CType(AcadVersionSpecific.getAcadDocCOM(doc, True).Application, BricscadApp.IAcadApplication).ZoomWindow(ex.MinPoint.ToArray, ex.MaxPoint.ToArray)
                            CType(AcadVersionSpecific.getAcadDocCOM(doc, True).Application, BricscadApp.IAcadApplication).ZoomScaled(0.5, BricscadDb.AcZoomScaleType.acZoomScaledRelative)
                            TORTERIOAcConn.AcSetFocus()

                            .Editor.SetImpliedSelection({ob.Id})
                            TORTERIOAcTools.setObjectHighlight(trans, ob.Id, True)

                            trans.Commit()
                        Catch ex As Exception
                            MsgBox($"Unbekannter Fehler bei Zoom-To-Element{vbCrLf}{ex.Message}")
                        Finally
                            If Not trans Is Nothing Then
                                trans.Dispose()
                                trans = Nothing
                            End If
                        End Try
                    Else
                        MsgBox("Zum Anzeigen des Elements muß der Modelbereich aktiv sein.")
                    End If
                End With


            End If
        End If
    End Sub

    ''' <summary>
    ''' This works like the cable handler for the parts list. It casts to Entity, so it also accepts
    ''' parts that are not block references.
    ''' </summary>
    Private Sub dgPartList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then
            Dim tmpHdl As String = CStr(dv_Parts.MainGrid.Rows(e.RowIndex).Cells("Handle").Value)
            If Not tmpHdl = String.Empty Then
                Dim doc = TORTERIOAcConn.AcadDocument_Current
                With doc
                    If CType(AcadVersionSpecific.getAcadDocCOM(doc, True).ActiveLayout, BricscadDb.IAcadLayout).ModelType Then
                        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
                        Try
                            trans = .TransactionManager.StartTransaction
                            Dim bRef = CType(trans.GetObject((.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(Convert.ToInt64(tmpHdl, 16)), 0)), Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                            Dim ex = bRef.GeometricExtents
                            CType(AcadVersionSpecific.getAcadDocCOM(doc, True).Application, BricscadApp.IAcadApplication).ZoomWindow(ex.MinPoint.ToArray, ex.MaxPoint.ToArray)
                            CType(AcadVersionSpecific.getAcadDocCOM(doc, True).Application, BricscadApp.IAcadApplication).ZoomScaled(0.5, BricscadDb.AcZoomScaleType.acZoomScaledRelative)
                            TORTERIOAcConn.AcSetFocus()

                            .Editor.SetImpliedSelection({bRef.Id})

                            TORTERIOAcTools.setObjectHighlight(trans, bRef.Id, True)
                            trans.Commit()
                        Catch ex As Exception
                            MsgBox($"Unbekannter Fehler bei Zoom-To-Element{vbCrLf}{ex.Message}")
                        Finally
                            If Not trans Is Nothing Then
                                trans.Dispose()
                                trans = Nothing
                            End If
                        End Try
                    Else
                        MsgBox("Zum Anzeigen des Elements muß der Modelbereich aktiv sein.")
                    End If
                End With

            End If
        End If
    End Sub

    ''' <summary>
    ''' The row's bound object is used directly instead of a Handle cell, because this grid is bound
    ''' to cKlemme objects through a BindingSource. A row without a bound item is skipped.
    ''' </summary>
    Private Sub dgTermList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgTermList.CellDoubleClick
        If e.RowIndex >= 0 Then

            Dim klemme = CType(dgTermList.Rows(e.RowIndex).DataBoundItem, cKlemme)
            If Not klemme Is Nothing Then
                Dim doc = TORTERIOAcConn.AcadDocument_Current
                With doc
                    If CType(AcadVersionSpecific.getAcadDocCOM(doc, True).ActiveLayout, BricscadDb.IAcadLayout).ModelType Then
                        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
                        Try
                            trans = .TransactionManager.StartTransaction
                            ' Here the cast is to BlockReference, so a terminal handle that points
                            ' to any other entity type throws and ends in the error message.
                            Dim bRef = CType(trans.GetObject((.Database.GetObjectId(False, New Teigha.DatabaseServices.Handle(Convert.ToInt64(klemme.Handle, 16)), 0)), Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)
                            Dim ex = bRef.GeometricExtents
                            CType(AcadVersionSpecific.getAcadDocCOM(doc, True).Application, BricscadApp.IAcadApplication).ZoomWindow(ex.MinPoint.ToArray, ex.MaxPoint.ToArray)
                            CType(AcadVersionSpecific.getAcadDocCOM(doc, True).Application, BricscadApp.IAcadApplication).ZoomScaled(0.5, BricscadDb.AcZoomScaleType.acZoomScaledRelative)
                            TORTERIOAcConn.AcSetFocus()

                            .Editor.SetImpliedSelection({bRef.Id})

                            TORTERIOAcTools.setObjectHighlight(trans, bRef.Id, True)
                            trans.Commit()
                        Catch ex As Exception
                            MsgBox($"Unbekannter Fehler bei Zoom-To-Element{vbCrLf}{ex.Message}")
                        Finally
                            If Not trans Is Nothing Then
                                trans.Dispose()
                                trans = Nothing
                            End If
                        End Try
                    Else
                        MsgBox("Zum Anzeigen des Elements muß der Modelbereich aktiv sein.")
                    End If
                End With

            End If
        End If
    End Sub

    Private Sub dgList_CellContentClick_1(sender As Object, e As DataGridViewCellEventArgs)

    End Sub

    ''' <summary>
    ''' This renders a fixed model-space window, from (6100,360) to (6200,400), into a 400×400 image
    ''' and saves it as a bitmap. Any exception is swallowed without a message.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs)

        Dim lock As DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
        Try
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            trans = doc.Database.TransactionManager.StartTransaction
            lock = doc.LockDocument
            Dim modelSp = TORTERIOAcTools.getModelSpace(trans, doc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
            Dim img = TORTERIOAcBlockPreview.getImage(doc, modelSp.Id, New Point3d(6100, 360, 0), New Point3d(6200, 400, 0), New Size(400, 400), True, Nothing)

            img.Save("c:\Temp\preview.bmp")

            trans.Commit()

        Catch ex As Exception

        Finally
            If Not trans Is Nothing Then trans.Dispose()
            If Not lock Is Nothing Then lock.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Cells with DBNull turn gray. In a table built from several blocks, this marks the attribute
    ''' columns that a given block does not have.
    ''' </summary>
    Private Sub dv_Parts_Cellformat(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If IsDBNull(e.Value) Then
            e.CellStyle.BackColor = System.Drawing.Color.Gray
        End If

    End Sub

    ''' <summary>
    ''' This fills the parts grid from the blocks in the current selection and makes only the att_*
    ''' columns editable. Each row change is then saved to the drawing by dv_Parts_RowChanged.
    ''' </summary>
    Private Sub cmd_SelectBlock_Click(sender As Object, e As EventArgs) Handles cmd_FillPartsListFromSelection.Click
        Dim lock As DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
        Try
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            trans = doc.Database.TransactionManager.StartTransaction()
            lock = doc.LockDocument()

            Dim objLst = cReadData.GetElementsFromCurrentSelectionSet(doc, trans)
            ' With an empty or missing selection, the grid keeps its previous contents and
            ' handlers.
            If Not objLst Is Nothing AndAlso objLst.Count > 0 Then
                Dim tb = cElement.List2Datatable(objLst)
                dv_Parts.DataSource = tb
                dv_Parts.EditableColumnNames.Clear()

                'columns für editable felder anpassen
                For Each col As DataColumn In tb.Columns
                    If col.ColumnName.ToLower Like "att_*" Then
                        dv_Parts.EditableColumnNames.Add(col.ColumnName)
                    End If
                Next
                dv_Parts.IsReadOnly = False

                ' The remove-then-add pattern means that running this more than once never writes
                ' a change twice. The handler is attached to the new table, because each selection
                ' builds a fresh DataTable.
                RemoveHandler tb.RowChanged, AddressOf dv_Parts_RowChanged
                AddHandler tb.RowChanged, AddressOf dv_Parts_RowChanged

                RemoveHandler dv_Parts.CellFormat, AddressOf dv_Parts_Cellformat
                AddHandler dv_Parts.CellFormat, AddressOf dv_Parts_Cellformat
            End If

            trans.Commit()
        Catch ex As Exception
            MsgBox("Fehler beim erstellen der Stückliste aus Selektion")
        Finally
            If Not trans Is Nothing Then trans.Dispose()
            If Not lock Is Nothing Then lock.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' This replaces each LINE on the wire layer filter with a two-vertex polyline that has the
    ''' same layer and color, then erases the original line.
    ''' </summary>
    Private Sub cmd_ConvLine2Poly_Click(sender As Object, e As EventArgs) Handles cmd_ConvLine2Poly.Click

        Dim lock As DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing

        Try
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            trans = doc.Database.TransactionManager.StartTransaction()
            lock = doc.LockDocument()
            Dim modelSpace = TORTERIOAcTools.getModelSpace(trans, doc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
            Dim SelSet_DWGLines = TORTERIOAcTools.getSelectionSet_ByObjectType(doc.Editor, "LINE", cCFG.WireLayerFilter, True, False, "")
            If Not SelSet_DWGLines Is Nothing AndAlso SelSet_DWGLines.Count > 0 Then
                ' The entities are opened for write because each line is erased after its polyline
                ' is added.
                Dim collection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(SelSet_DWGLines, trans, Teigha.DatabaseServices.OpenMode.ForWrite)
                For Each _line As Teigha.DatabaseServices.Line In collection
                    Dim newPoly = New Teigha.DatabaseServices.Polyline()
                    newPoly.AddVertexAt(0, New Teigha.Geometry.Point2d(_line.StartPoint.X, _line.StartPoint.Y), 0.0, 0.0, 0.0)
                    ' Both vertices are inserted at index 0, so the end point comes before the
                    ' start point. The polyline runs from end to start, and the polyline elevation
                    ' stays at its default.
                    newPoly.AddVertexAt(0, New Teigha.Geometry.Point2d(_line.EndPoint.X, _line.EndPoint.Y), 0.0, 0.0, 0.0)
                    newPoly.LayerId = _line.LayerId
                    newPoly.Color = _line.Color

                    modelSpace.AppendEntity(newPoly)
                    ' The new polyline is appended to model space and registered with the
                    ' transaction before the commit. Otherwise it would not be committed with the
                    ' erase.
                    trans.AddNewlyCreatedDBObject(newPoly, True)

                    _line.Erase()
                Next
            End If


            trans.Commit()
        Catch ex As Exception
            MsgBox("Fehler beim Konvertieren von Linien " & ex.Message)
        Finally
            If Not trans Is Nothing Then trans.Dispose()
            If Not lock Is Nothing Then lock.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' This removes the mark texts and resets transparency in one transaction, so a failure in
    ''' either step leaves the drawing unchanged.
    ''' </summary>
    Private Sub cmd_CleanDWg_Click(sender As Object, e As EventArgs) Handles cmd_CleanDWg.Click
        Dim lock As DocumentLock = Nothing
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing

        Try
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            trans = doc.Database.TransactionManager.StartTransaction()
            lock = doc.LockDocument()
            Dim modelSpace = TORTERIOAcTools.getModelSpace(trans, doc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)

            ' The mark texts are deleted before the transparency is reset, all through the same
            ' transaction.
            cReadData.DeleteMarkTxts(doc, trans)
            cReadData.ResetTransparency(doc, trans)

            trans.Commit()
        Catch ex As Exception
            MsgBox("Fehler beim Konvertieren von Linien " & ex.Message)
        Finally
            If Not trans Is Nothing Then trans.Dispose()
            If Not lock Is Nothing Then lock.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Two tab pages are removed when the panel loads. cmdRead_Click still fills their grids
    ''' (dgTermList and dg_CPs), but they are not shown.
    ''' </summary>
    Private Sub ucMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        tabMain.TabPages.RemoveByKey("tpklemmliste")
        tabMain.TabPages.RemoveByKey("tpCPList")
    End Sub
End Class
