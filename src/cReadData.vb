' Reads a wiring drawing in the active BricsCAD document into module-level lists of elements,
' wires, jump blocks, physics start blocks and cable markers, and links them to each other.
' ReadData is the entry point. Under one document lock and one transaction it clears the old mark
' texts and transparency, reads every object kind, joins wires across paired jump blocks, and
' attaches connection points to wires by position. It then marks the points and wires and pairs
' the cable markers. ExportTerminalList, ExportElementImgs and GenPhysics read the shared lists
' that ReadData filled. Position and ID lookups are linear scans over ElementList.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.Colors
Imports _Bricscad = Bricscad
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Bricscad.Ribbon
Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml
Imports Bricscad.Internal


Module cReadData
    ''' <summary>
    ''' Shared state filled by ReadData. WorkWires replaces wireList with a merged list, so these
    ''' lists only agree with each other after a full ReadData run.
    ''' </summary>
    Public wireList As List(Of cWire)
    Public ElementList As List(Of cElement)
    Public JumpBlkList As List(Of cJumpBlock)
    Public PhysStartBlks As List(Of cPhysicStart)
    Public CableMarkers As List(Of cCableMarker)

    Public Sub ExportTerminalList()
        Try
            If ElementList IsNot Nothing AndAlso ElementList.Count > 0 Then
                ' The workbook sits next to the drawing under the drawing's base name. For
                ' example, plan.dwg in some folder gives plan_Terminals.xlsx in that same folder.
                Dim strOutputXlsxFile As String = Path.GetDirectoryName(Application.DocumentManager.MdiActiveDocument.Name) _
                                                  & "\" & Path.GetFileNameWithoutExtension(Application.DocumentManager.MdiActiveDocument.Name) & "_Terminals.xlsx"
                ' The old file is removed so the package starts from an empty workbook instead of
                ' loading the sheets from the previous export.
                If System.IO.File.Exists(strOutputXlsxFile) Then File.Delete(strOutputXlsxFile)

                Dim xlXpack As ExcelPackage = New ExcelPackage(New FileInfo(strOutputXlsxFile))
                ' Only elements with a terminal name are exported. They are sorted by element name
                ' before grouping, so the rows inside each terminal's sheet follow element name
                ' order.
                Dim terminalGroups = (From elem As cElement In ElementList
                    Where elem.TerminalName <> String.Empty
                    Order By elem.Name
                    Group By elem.TerminalName Into Group).ToList
                If terminalGroups.Count > 0 Then
                    For Each grp In terminalGroups
                        ' One worksheet is created per terminal name, and the group key is used
                        ' directly as the sheet name.
                        Dim xlsx As ExcelWorksheet = xlXpack.Workbook.Worksheets.Add(grp.TerminalName)
                        ' The header mirrors itself. Columns A–D describe the first connection
                        ' point's remote side, E–G describe the element itself, and H–K describe
                        ' the second connection point in reverse order.
                        xlsx.Cells("A" & 1).Value = "Function"
                        xlsx.Cells("A" & 1).Style.Font.Bold = True
                        xlsx.Column(1).Width = 30
                        xlsx.Cells("B" & 1).Value = "RemoteID"
                        xlsx.Cells("B" & 1).Style.Font.Bold = True
                        xlsx.Column(2).Width = 20
                        xlsx.Cells("C" & 1).Value = "WireName"
                        xlsx.Cells("C" & 1).Style.Font.Bold = True
                        xlsx.Column(3).Width = 15
                        xlsx.Cells("D" & 1).Value = "Nummer"
                        xlsx.Cells("D" & 1).Style.Font.Bold = True
                        xlsx.Column(4).Width = 10
                        xlsx.Cells("E" & 1).Value = "Terminal Nummer"
                        xlsx.Cells("E" & 1).Style.Font.Bold = True
                        xlsx.Column(5).Width = 10
                        xlsx.Cells("F" & 1).Value = "Sicherung"
                        xlsx.Cells("F" & 1).Style.Font.Bold = True
                        xlsx.Column(6).Width = 10
                        xlsx.Cells("G" & 1).Value = "Bridge"
                        xlsx.Cells("G" & 1).Style.Font.Bold = True
                        xlsx.Column(7).Width = 5
                        xlsx.Cells("H" & 1).Value = "Nummer"
                        xlsx.Cells("H" & 1).Style.Font.Bold = True
                        xlsx.Column(8).Width = 10
                        xlsx.Cells("I" & 1).Value = "WireName"
                        xlsx.Cells("I" & 1).Style.Font.Bold = True
                        xlsx.Column(9).Width = 10
                        xlsx.Cells("J" & 1).Value = "RemoteID"
                        xlsx.Cells("J" & 1).Style.Font.Bold = True
                        xlsx.Column(10).Width = 20
                        xlsx.Cells("K" & 1).Value = "Function"
                        xlsx.Cells("K" & 1).Style.Font.Bold = True
                        xlsx.Column(11).Width = 30
                        ' The data row counter starts below the header and restarts on every
                        ' sheet.
                        Dim i As Int32 = 2
                        For Each elem As cElement In grp.Group
                            'first write only first cp with  nr RemoteID wire
                            If elem.CPs IsNot Nothing AndAlso elem.CPs.Count > 0 AndAlso elem.CPs(0).RemoteID <> String.Empty Then
                                ' WorkWires builds RemoteID as IDs joined by ";" with a trailing
                                ' ";". For example, "12;34;" splits into "12", "34" and "", and
                                ' the empty piece is skipped below.
                                Dim RemoteIDs As String() = elem.CPs(0).RemoteID.Split(";")
                                For Each rid As String In RemoteIDs
                                    If rid <> String.Empty Then
                                        Dim cp As cConnectionpoint = getCPByID(rid)
                                        ' The attribute name comes from the remote point's number
                                        ' with "'" removed and "-" turned into "_", so number 1-2'
                                        ' reads FUNCTION_1_2. The values of all remote points are
                                        ' appended into one cell with no separator.
                                        xlsx.Cells("A" & i).Value &= cp.Element.GetAttVal("FUNCTION_" & cp.Number.Replace("'", "").Replace("-", "_"))
                                    End If
                                Next
                                If elem.CPs(0).RemoteID IsNot Nothing Then
                                    ' Trimming the semicolons and then replacing the inner ones
                                    ' turns "12;34;" into two lines, "12" and "34". Wrap text
                                    ' makes Excel show both lines.
                                    xlsx.Cells("B" & i).Value = elem.CPs(0).RemoteID.ToString.Trim(";").Replace(";", vbCrLf)
                                    xlsx.Cells("B" & i).Style.WrapText = True

                                End If

                                xlsx.Cells("C" & i).Value = If(elem.CPs(0).Wire IsNot Nothing, elem.CPs(0).Wire.WireName, "")

                                xlsx.Cells("D" & i).Value = elem.CPs(0).Number
                            End If
                            'Second terminalnr
                            xlsx.Cells("E" & i).Value = elem.Name
                            'sicherung 
                            xlsx.Cells("F" & i).Value = elem.GetAttVal("Value")

                            'Jumpblock nur am bus durchleiten
                            Dim buscp As cConnectionpoint = Nothing
                            ' The bus point is the last connection point whose number starts with
                            ' B, in any case, and that has remote IDs. A later match overwrites an
                            ' earlier one.
                            For Each cp As cConnectionpoint In elem.CPs
                                If cp.Number.ToUpper Like "B*" AndAlso cp.RemoteID <> String.Empty Then
                                    buscp = cp
                                End If
                            Next
                            If buscp IsNot Nothing AndAlso buscp.Wire IsNot Nothing Then
                                ' The arrow in G shows where the bus point sits on its wire. "/\"
                                ' means it is the wire's start point, "\/" means the end point,
                                ' and "|" means neither, as for a point in the middle of a joined
                                ' wire.
                                If buscp.Wire.StartCPID = buscp.ID Then
                                    xlsx.Cells("G" & i).Value = "/\"
                                ElseIf buscp.Wire.EndCPID = buscp.ID Then
                                    xlsx.Cells("G" & i).Value = "\/"
                                Else
                                    xlsx.Cells("G" & i).Value = "|"
                                End If
                            End If
                            xlsx.Cells("G" & i).Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Center

                            'Now write second cp for each if cp has one
                            If elem.CPs IsNot Nothing AndAlso elem.CPs.Count > 1 Then
                                xlsx.Cells("H" & i).Value = elem.CPs(1).Number
                                xlsx.Cells("I" & i).Value = If(elem.CPs(1).Wire IsNot Nothing, elem.CPs(1).Wire.WireName, "")
                                If elem.CPs(1).RemoteID IsNot Nothing Then
                                    xlsx.Cells("J" & i).Value = elem.CPs(1).RemoteID.ToString.Trim(";").Replace(";", vbCrLf)

                                End If
                                If elem.CPs(1).RemoteID <> String.Empty Then
                                    Dim RemoteIDs As String() = elem.CPs(1).RemoteID.Split(";")
                                    For Each rid As String In RemoteIDs
                                        If rid <> String.Empty Then
                                            Dim cp As cConnectionpoint = getCPByID(rid)
                                            xlsx.Cells("K" & i).Value &= cp.Element.GetAttVal("FUNCTION_" & cp.Number.Replace("'", "").Replace("-", "_"))
                                            ' Wrap text on J is set only here, so it applies only
                                            ' when at least one non-empty remote ID was found.
                                            xlsx.Cells("J" & i).Style.WrapText = True

                                        End If
                                    Next

                                End If
                            End If
                            'set background color every second line
                            If i Mod 2 = 0 Then
                                xlsx.Cells("A" & i & ":K" & i).Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid
                                xlsx.Cells("A" & i & ":K" & i).Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.LightGray)
                            End If
                            i += 1
                        Next

                    Next
                    ' Nothing is saved when no element has a terminal name, so in that case the
                    ' old file is already gone and no new one is written.
                    xlXpack.Save()
                End If
            End If
        Catch ex As Exception
            ' Any error shows its message, and the workbook is left unsaved.
            MsgBox("Fehler beim erstellen der Terminalliste." & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The connection points are flattened in element order and then in each element's own point
    ''' order. Every element must have a non-null CPs list. Nothing or an empty input gives an empty
    ''' list.
    ''' </summary>
    Public Function GetCPsFromElements(ByVal Elements As List(Of cElement)) As List(Of cConnectionpoint)
        Dim cplist As New List(Of cConnectionpoint)
        If Elements IsNot Nothing AndAlso Elements.Count > 0 Then
            For Each elem As cElement In Elements
                For Each cp As cConnectionpoint In elem.CPs
                    cplist.Add(cp)
                Next
            Next
        End If
        Return cplist
    End Function
    ''' <summary>
    ''' Erases every entity that the selection returns on the connection-point mark layer, which is
    ''' the layer MarkCP writes its texts to. Errors are swallowed, and whatever was already erased
    ''' stays erased.
    ''' </summary>
    Public Sub DeleteMarkTxts(ByVal doc As Document, ByVal ta As Transaction)
        Try
            Dim ed As Editor = doc.Editor
            Dim ss As SelectionSet = getSelectionSet(ed, cCFG.CPMarkLayer, True, False, "")
            If ss IsNot Nothing AndAlso ss.Count > 0 Then
                For Each id As ObjectId In ss.GetObjectIds()
                    Dim ent As Entity = ta.GetObject(id, OpenMode.ForWrite)
                    ent.Erase()
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub ResetTransparency(ByVal doc As Document, ByVal ta As Transaction)
        Try
            Dim db As Database = doc.Database
            ' Only model space entities are reset. The reset must run before MarkWires so that
            ' only the current run's marks stay translucent.
            Dim btr As BlockTableRecord = getModelSpace(ta, db, OpenMode.ForRead)
            For Each acid As ObjectId In btr
                Dim ent As Entity = ta.GetObject(acid, OpenMode.ForWrite, False, True)
                ' Alpha 255 is fully opaque. Entities on locked layers are opened too. Any
                ' exception ends the loop and is swallowed, so later entities keep their
                ' transparency.
                Dim alpha As Byte = 255
                ent.Transparency = New Transparency(alpha)
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only wires with both a start and an end connection point are marked. Every polyline handle
    ''' collected for the wire is marked, including handles added when jump blocks joined it.
    ''' </summary>
    Public Sub MarkWires(ByVal wires As List(Of cWire), ByVal doc As Document, ByVal ta As Transaction)
        Try
            If wires IsNot Nothing AndAlso wires.Count > 0 Then
                For Each wire As cWire In wires
                    If wire.EndCp IsNot Nothing AndAlso wire.StartCP IsNot Nothing Then
                        For i As Int32 = 0 To wire.HandleLst.Count - 1
                            ' Handles are stored as hex strings. For example, "2A3" parses to 675.
                            Dim cur_handle As Handle = New Handle(Convert.ToInt64(wire.HandleLst(i), 16))
                            Dim objid As ObjectId = doc.Database.GetObjectId(False, cur_handle, 0)
                            Dim ent As Entity = ta.GetObject(objid, OpenMode.ForWrite, False, True)
                            ' The percentage becomes an alpha value. For example, MarkTransparency
                            ' 30 gives 255 × 70 / 100 = 178.5, which rounds to 178. A value
                            ' outside 0–100 does not fit a Byte and throws, and the catch then
                            ' ends marking for all remaining wires.
                            Dim alpha As Byte = 255 * (100 - cCFG.MarkTransparency) / 100
                            ent.Transparency = New Transparency(alpha)
                        Next
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Both ends of each fully connected wire are labelled. A point that ends several wires gets
    ''' one text per wire end, stacked at the same spot.
    ''' </summary>
    Public Sub MarkCps(ByVal wires As List(Of cWire), ByVal doc As Document, ByVal ta As Transaction)
        Try
            If wires IsNot Nothing AndAlso wires.Count > 0 Then
                For Each wire As cWire In wires
                    If wire.EndCp IsNot Nothing AndAlso wire.StartCP IsNot Nothing Then
                        MarkCP(wire.EndCp, doc, ta)
                        MarkCP(wire.StartCP, doc, ta)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub MarkCP(ByVal cp As cConnectionpoint, ByVal doc As Document, ByVal ta As Transaction)
        Dim lid As ObjectId = createLayer(ta, doc.Database, cCFG.CPMarkLayer, 7, -1, 0, "", True, True, 0)
        Dim txt As New DBText()

        ' The label is the point's semicolon-joined remote ID list, drawn at the point's position
        ' and rotated 25° (about 0.436 rad).
        txt.TextString = cp.RemoteID
        txt.Position = cp.Pos
        txt.Rotation = 25 * Math.PI / 180
        txt.Height = cCFG.CPMarkSize
        txt.LayerId = lid
        Dim btr As BlockTableRecord = getModelSpace(ta, doc.Database, OpenMode.ForWrite)
        btr.AppendEntity(txt)
        ta.AddNewlyCreatedDBObject(txt, True)
        ' The handle is read only after the text has been appended and added to the transaction,
        ' since a new object has no handle before it is in the database.
        cp.RemotePinTxtHandle = txt.Handle.ToString
    End Sub

    ''' <summary>
    ''' Erases the generated blocks, those named MRP_P_* whose auto-generate attribute is "X", and
    ''' then lets every physics start block generate again against ElementList. The commit comes
    ''' last, so an error shows a message and disposing the uncommitted transaction drops all the
    ''' changes.
    ''' </summary>
    Public Sub GenPhysics()
        Dim doclock As DocumentLock = Nothing
        Dim ta As Transaction = Nothing
        Try
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            doclock = doc.LockDocument
            Dim ss As SelectionSet = getSelectionSet_ByBlockNames(doc.Editor, "MRP_P_*", "*", True, False, "")
            If ss IsNot Nothing AndAlso ss.Count > 0 Then

                Dim objsColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)
                For Each acblk As BlockReference In objsColl


                    'attributeauslesen
                    Dim attcoll As AttributeCollection = acblk.AttributeCollection
                    If BlockRefGetAttValue(ta, attcoll, cCFG.AutoGenAttName).ToUpper = "X" Then
                        acblk.Erase()
                    End If
                Next
            End If

            'nun create physic auslösen
            For Each phys In PhysStartBlks
                phys.generatePhysics(doc, ta, ElementList)
            Next
            ta.Commit()

        Catch ex As Exception
            MsgBox("Error generating Physics" & vbCrLf & ex.Message)
        Finally
            If ta IsNot Nothing Then ta.Dispose()
            If doclock IsNot Nothing Then doclock.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes one bitmap per element with GenImage into a folder named after the drawing next to
    ''' it. It then writes one combined bitmap per terminal group.
    ''' </summary>
    Public Sub ExportElementImgs()
        Try
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Dim targtroot As String = Path.Combine(Path.GetDirectoryName(doc.Name), Path.GetFileNameWithoutExtension(doc.Name))
            If Not Directory.Exists(targtroot) Then Directory.CreateDirectory(targtroot)
            'first cleanup
            For Each fl In Directory.GetFiles(targtroot)
                File.Delete(fl)
            Next
            If ElementList IsNot Nothing Then
                For Each elem In ElementList
                    If elem.GenImage Then
                        Dim width As Double = elem.UR.X - elem.LL.X
                        Dim Height As Double = elem.UR.Y - elem.LL.Y
                        Dim center As Point2d = New Point2d((elem.UR.X + elem.LL.X) / 2, (elem.UR.Y + elem.LL.Y) / 2)
                        'shift elem boundary to allowed values
                        If width > Height Then
                            For Each siz As Double In cCFG.ElementPicSizes
                                If siz > width Then
                                    width = siz
                                    Height = siz
                                End If
                            Next
                        Else
                            For Each siz As Double In cCFG.ElementPicSizes
                                If siz > Height Then
                                    width = siz
                                    Height = siz
                                End If
                            Next
                        End If
                        ' Nothing as the second argument asks for the element on its own. The
                        ' image is disposed right after saving to release it.
                        Dim img As Image = elem.getImage(doc, Nothing)
                        img.Save(Path.Combine(targtroot, elem.Name & ".bmp"))
                        img.Dispose()

                    End If
                Next
                'Now also export the bridged elements
                Dim terminalGroups = (From elem As cElement In ElementList
                                      Where elem.TerminalName <> String.Empty
                                      Order By elem.Name
                                      Group By elem.TerminalName Into Group).ToList
                If terminalGroups.Count > 0 Then
                    For Each grp In terminalGroups
                        ' A group is drawn only when its first member, in element name order, has
                        ' GenImage set. All members are passed so one picture covers the whole
                        ' terminal.
                        If grp.Group(0).GenImage Then
                            Dim img As Image = grp.Group(0).getImage(doc, grp.Group.ToArray)
                            img.Save(Path.Combine(targtroot, grp.TerminalName & ".bmp"))
                            img.Dispose()
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Exportieren der Elementbilder." & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Collects blocks on the cable marker layers, skipping the jump block, and reads their
    ''' connection-point sub-blocks by exploding them. Markers with Start_end "S" are starts, and
    ''' all others are ends. Each start is paired with its nearest matching end, and only paired
    ''' starts are returned. The result is Nothing when nothing is selected or when an error occurs
    ''' before the list is created.
    ''' </summary>
    Public Function ReadCableMarkers(ByVal doc As Document, ByVal ta As Transaction) As List(Of cCableMarker)
        Dim cable As List(Of cCableMarker)
        Try

            Dim ss As SelectionSet = getSelectionSet_ByBlockNames(doc.Editor, "*", cCFG.CableMarkerLayerfilter, True, False, "")
            If ss IsNot Nothing AndAlso ss.Count > 0 Then
                Dim objsColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)
                cable = New List(Of cCableMarker)
                Dim aCPblknames() As String = cCFG.ConnectionpointBlkName.ToLower.split(";")
                Dim startList As New List(Of cCableMarker)
                Dim endList As New List(Of cCableMarker)
                For Each blkref As BlockReference In objsColl
                    If blkref.Name.ToLower <> cCFG.JumpBlkName.tolower Then
                        Dim cm As New cCableMarker(blkref, ta)
                        cm.CPs = New List(Of cConnectionpoint)
                        'first get all cps
                        Dim expl_bc As DBObjectCollection = BlockRefExplode(ta, doc.Database, blkref)
                        If expl_bc IsNot Nothing AndAlso expl_bc.Count > 0 Then
                            For Each ent As Entity In expl_bc

                                If TypeOf (ent) Is BlockReference Then
                                    Dim acblkref As BlockReference = ent
                                    If aCPblknames.Contains(acblkref.Name.ToLower) Then

                                        cm.CPs.Add(New cConnectionpoint(acblkref, blkref, ta, cm))
                                    End If
                                End If
                                ' Every exploded piece is erased once it has been inspected,
                                ' including the pieces that were used to build connection points.
                                ent.Erase()
                            Next
                            If cm.Start_end = "S" Then
                                startList.Add(cm)
                            Else
                                endList.Add(cm)
                            End If
                        End If
                    End If
                Next
                'Now all cables 
                For Each sta As cCableMarker In startList
                    ' The test point lies 500000 units along the start marker's direction.
                    ' Together with the start position it defines the line that an end marker must
                    ' lie on.
                    Dim testpos As Point3d = New Point3d(sta.Position.X + 500000, sta.Position.Y, 0)
                    testpos = RotateVector(sta.Position, testpos, sta.Rotation)
                    Dim dist As Double = Double.MaxValue
                    Dim partner As cCableMarker = Nothing

                    For Each fin In endList
                        'first point has to be on angle
                        If Math.Abs(Math.Abs(fin.Rotation - sta.Rotation) - Math.PI) < 0.01 Then
                            'point on line
                            If PointOnLine(sta.Position, testpos, fin.Position) Then
                                ' The closest candidate wins, and a tie keeps the earlier end in
                                ' endList. An end marker is not removed once paired, so several
                                ' starts can share one end.
                                Dim curdist As Double = GetDist2d(fin.Position, sta.Position)
                                If curdist < dist Then
                                    dist = curdist
                                    partner = fin
                                End If
                            End If
                        End If
                    Next
                    If partner IsNot Nothing Then
                        sta.EndMarker = partner
                        cable.Add(sta)
                    End If

                Next

            End If
        Catch ex As Exception

        End Try
        Return cable
    End Function
    ''' <summary>
    ''' The call order matters. The old marks are cleared before new ones are made. Elements and
    ''' jump blocks must exist before WorkWires, because it looks points and jumps up by position.
    ''' Marks come after WorkWires, because the texts show the RemoteID it builds. Cable markers
    ''' come after the merge, so they see the joined wires. The function returns Nothing after an
    ''' error.
    ''' </summary>
    Public Function ReadData() As List(Of cWire)
        Dim doclock As DocumentLock = Nothing
        Dim ta As Transaction = Nothing
        Try
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            ' The document is locked before the transaction starts. Finally disposes them in
            ' reverse order, so an uncommitted transaction is dropped while the document is still
            ' locked.
            doclock = doc.LockDocument
            ta = doc.Database.TransactionManager.StartTransaction()
            DeleteMarkTxts(doc, ta)
            ResetTransparency(doc, ta)

            ElementList = ReadAllElems(doc, ta)
            wireList = ReadAllWires(doc, ta)
            JumpBlkList = ReadJumpBlks(doc, ta)
            PhysStartBlks = ReadPhysStartBlks(doc, ta)
            ' Wires are joined and connected only when both wires and elements were found. The
            ' marking and cable steps still run on whatever lists exist.
            If wireList IsNot Nothing AndAlso wireList.Count > 0 _
                AndAlso ElementList IsNot Nothing AndAlso ElementList.Count > 0 Then
                WorkWires()

            End If
            MarkCps(wireList, doc, ta)
            MarkWires(wireList, doc, ta)
            CableMarkers = ReadCableMarkers(doc, ta)
            ' Each cable marker receives the merged wireList, not the raw polyline list.
            WorkCables()
            ta.Commit()

            Return wireList

        Catch ex As Exception
            MsgBox("Fehler beim Verarbeiten der Zeichnung " & ex.Message)
        Finally
            If ta IsNot Nothing Then ta.Dispose()
            If doclock IsNot Nothing Then doclock.Dispose()
        End Try
    End Function
    Private Sub WorkCables()
        If CableMarkers IsNot Nothing AndAlso CableMarkers.Count > 0 Then
            For Each cable In CableMarkers
                cable.ReadWires(wireList)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The first pass joins wires that meet paired jump blocks. A wire whose first or last point
    ''' lies within Tol of a jump block that has a partner takes in the partner's wire points on
    ''' that side, plus its first handle. Absorbed wires are skipped later and left out of the new
    ''' list. The second pass attaches connection points to each wire by position and records the
    ''' remote IDs.
    ''' </summary>
    Private Sub WorkWires()

        'merge wire which ar bridged by jumpblocks
        Dim new_w_lst As New List(Of cWire)
        Dim after_jumpHandleexists As New Specialized.StringCollection
        For Each wire As cWire In wireList
            ' Wires with no points are also left out of the new list. The skip test checks only
            ' the first handle, which is the handle that was recorded for absorbed wires.
            If wire.Points IsNot Nothing AndAlso wire.Points.Count > 0 AndAlso Not after_jumpHandleexists.Contains(wire.HandleLst(0)) Then
                Dim startjmp As cJumpBlock = getJumpblkByPos(wire.Points(0))
                Dim endjmp As cJumpBlock = getJumpblkByPos(wire.Points(wire.Points.Count - 1))

                If startjmp IsNot Nothing AndAlso startjmp.RemoteBlk IsNot Nothing Then
                    Dim remoteWire As cWire = startjmp.RemoteBlk.getWire(wireList)
                    If remoteWire IsNot Nothing Then
                        wire.HandleLst.Add(remoteWire.HandleLst(0))
                        after_jumpHandleexists.Add(remoteWire.HandleLst(0))
                        'add the other wire handles
                        If GetDist2d(startjmp.RemoteBlk.Pos, remoteWire.Points(0)) < GetDist2d(startjmp.RemoteBlk.Pos, remoteWire.Points(remoteWire.Points.Count - 1)) Then
                            For Each pt As Point3d In remoteWire.Points
                                wire.Points.Insert(0, pt)
                            Next
                        Else
                            For i = remoteWire.Points.Count - 1 To 0 Step -1
                                wire.Points.Insert(0, remoteWire.Points(i))
                            Next

                        End If
                    End If
                End If
                If endjmp IsNot Nothing AndAlso endjmp.RemoteBlk IsNot Nothing Then
                    Dim remoteWire As cWire = endjmp.RemoteBlk.getWire(wireList)
                    If remoteWire IsNot Nothing Then
                        wire.HandleLst.Add(remoteWire.HandleLst(0))
                        after_jumpHandleexists.Add(remoteWire.HandleLst(0))
                        'add the other wire handles
                        If GetDist2d(endjmp.RemoteBlk.Pos, remoteWire.Points(0)) < GetDist2d(endjmp.RemoteBlk.Pos, remoteWire.Points(remoteWire.Points.Count - 1)) Then
                            For Each pt As Point3d In remoteWire.Points
                                wire.Points.Add(pt)
                            Next
                        Else
                            For i = remoteWire.Points.Count - 1 To 0 Step -1
                                wire.Points.Add(remoteWire.Points(i))
                            Next

                        End If
                    End If
                End If
                new_w_lst.Add(wire)
            End If
        Next
        wireList = new_w_lst
        For Each wire As cWire In wireList
            If wire.Points IsNot Nothing AndAlso wire.Points.Count > 0 Then
                'GetPoints  via linetable
                wire.CPs = New List(Of cConnectionpoint)
                ' Each point is matched to the first connection point within Tol. A point repeated
                ' back to back is added only once, but the same point can appear again later if it
                ' is not adjacent.
                For Each pt As Point3d In wire.Points
                    Dim cp As cConnectionpoint = getCPByPos(pt)
                    If cp IsNot Nothing Then
                        If wire.CPs Is Nothing OrElse wire.CPs.Count = 0 OrElse wire.CPs(wire.CPs.Count - 1).ID <> cp.ID Then
                            wire.CPs.Add(cp)
                        End If
                    End If
                Next
                wire.SortCPs()
                ' Each point gets the IDs of all the other points on the wire, each followed by
                ' ";". With points A, B and C, A gets "B;C;" and B gets "A;C;". Because the IDs
                ' are appended, a point on two wires collects both lists, while Wire keeps the
                ' last wire processed.
                For Each cp As cConnectionpoint In wire.CPs
                    Dim remID As String = ""
                    For Each cp2 As cConnectionpoint In wire.CPs
                        If cp.ID <> cp2.ID Then
                            remID &= cp2.ID & ";"
                        End If
                    Next

                    cp.RemoteID &= remID
                    cp.Wire = wire

                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the first connection point within Tol in 2D, in ElementList order, or Nothing if
    ''' there is none. ElementList must not be Nothing.
    ''' </summary>
    Private Function getCPByPos(ByVal Pos As Point3d) As cConnectionpoint
        getCPByPos = Nothing
        For Each elem As cElement In ElementList
            For Each cp As cConnectionpoint In elem.CPs
                If GetDist2d(cp.Pos, Pos) < cCFG.Tol Then
                    Return cp
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' An exact string match on the ID. It returns Nothing when no point has that ID.
    ''' </summary>
    Private Function getCPByID(ByVal ID As String) As cConnectionpoint
        getCPByID = Nothing
        For Each elem As cElement In ElementList
            For Each cp As cConnectionpoint In elem.CPs
                If cp.ID = ID Then
                    Return cp
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Returns the first jump block within Tol of the position, or Nothing if there is none or the
    ''' list is empty.
    ''' </summary>
    Private Function getJumpblkByPos(ByVal Pos As Point3d) As cJumpBlock
        getJumpblkByPos = Nothing
        If JumpBlkList IsNot Nothing AndAlso JumpBlkList.Count > 0 Then
            For Each bl As cJumpBlock In JumpBlkList
                If GetDist2d(bl.Pos, Pos) < cCFG.Tol Then
                    Return bl
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Wraps every physics start block in a cPhysicStart. The list is created first, so it comes
    ''' back empty when nothing matches. After an error it holds the blocks read so far.
    ''' </summary>
    Public Function ReadPhysStartBlks(ByVal doc As Document, ByVal ta As Transaction) As List(Of cPhysicStart)
        Dim PhysBlk As List(Of cPhysicStart)

        Try
            PhysBlk = New List(Of cPhysicStart)

            Dim ss As SelectionSet = getSelectionSet_ByBlockNames(doc.Editor, cCFG.PhysicsStartBlkName, "*", True, False, "")
            If ss IsNot Nothing AndAlso ss.Count > 0 Then
                Dim objsColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)

                For Each blkref As BlockReference In objsColl
                    PhysBlk.Add(New cPhysicStart(blkref, ta))
                Next
            End If
        Catch ex As Exception
            MsgBox("Error reading Physicblocks" & vbCrLf & ex.Message)
        End Try
        Return PhysBlk
    End Function

    ''' <summary>
    ''' Reads every jump block and gives each one a named view JMP_&lt;handle&gt; centered on it. It
    ''' then pairs blocks that share a RemoteID and links each one, by hyperlink, to its partner's
    ''' view. After an error a message appears, and the blocks read so far are returned.
    ''' </summary>
    Public Function ReadJumpBlks(ByVal doc As Document, ByVal ta As Transaction) As List(Of cJumpBlock)
        Dim jmp As List(Of cJumpBlock)
        Try
            jmp = New List(Of cJumpBlock)
            Dim vt As ViewTable = ta.GetObject(doc.Database.ViewTableId, OpenMode.ForWrite)

            Dim ss As SelectionSet = getSelectionSet_ByBlockNames(doc.Editor, cCFG.JumpBlkName, "*", True, False, "")
            If ss IsNot Nothing AndAlso ss.Count > 0 Then
                Dim objsColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)

                For Each blkref As BlockReference In objsColl
                    Dim jblk As New cJumpBlock(blkref, ta)
                    jmp.Add(jblk)
                    'one view per jumpblock
                    Dim viewName As String = "JMP_" & jblk.Handle
                    ' A view left from an earlier run with the same name is erased first, so the
                    ' new record can be added under that name.
                    If vt.Has(viewName) Then ta.GetObject(vt(viewName), OpenMode.ForWrite).Erase()
                    Dim vtr As New ViewTableRecord
                    vtr.Name = viewName
                    vtr.CenterPoint = New Point2d(jblk.Pos.X, jblk.Pos.Y)
                    ' The view spans twice the block's extents. For example, a block 10 wide and 4
                    ' high gets a view 20 × 8.
                    vtr.Width = 2 * (blkref.GeometricExtents.MaxPoint.X - blkref.GeometricExtents.MinPoint.X)
                    vtr.Height = 2 * (blkref.GeometricExtents.MaxPoint.Y - blkref.GeometricExtents.MinPoint.Y)
                    vt.Add(vtr)
                    ta.AddNewlyCreatedDBObject(vtr, True)
                Next
                For Each elem In jmp
                    For Each elemRem In jmp
                        ' With exactly two blocks per RemoteID, each points at the other. With
                        ' three blocks A, B and C, later matches overwrite earlier ones, ending
                        ' with A→C, B→C and C→B, for both RemoteBlk and the hyperlink.
                        If elem.RemoteID = elemRem.RemoteID AndAlso elem.Handle <> elemRem.Handle Then
                            elem.RemoteBlk = elemRem
                            elemRem.RemoteBlk = elem
                            'link to the view of the partner block
                            Dim hl As New HyperLink
                            hl.Name = ""
                            hl.Description = "JMP_" & elemRem.Handle
                            ' The sub-location names the partner's view, so following the
                            ' hyperlink opens the view around the partner block.
                            hl.SubLocation = "JMP_" & elemRem.Handle
                            Dim jmpRef As BlockReference = ta.GetObject(elem.ObjectId, OpenMode.ForWrite)
                            If jmpRef.Hyperlinks IsNot Nothing AndAlso jmpRef.Hyperlinks.Count > 0 Then
                                ' Existing hyperlinks are cleared so that each block keeps only
                                ' the one link set here.
                                While jmpRef.Hyperlinks.Count > 0
                                    jmpRef.Hyperlinks.RemoveAt(0)
                                End While
                            End If
                            jmpRef.Hyperlinks.Add(hl)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            MsgBox("Fehler beim behandeln der Jumpblöcke")
        End Try
        Return jmp

    End Function
    ''' <summary>
    ''' Returns Nothing when the selection is empty or after an error, which is shown. Callers must
    ''' check for Nothing, as ReadData does before WorkWires.
    ''' </summary>
    Public Function ReadAllElems(ByVal doc As Document, ByVal ta As Transaction) As List(Of cElement)
        Dim Element As List(Of cElement)
        Try

            Dim ss As SelectionSet = getSelectionSet_ByBlockNames(doc.Editor, "*", cCFG.ElementLayerFilterwiring, True, False, "")
            If ss IsNot Nothing AndAlso ss.Count > 0 Then
                Dim objsColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForRead)
                Element = New List(Of cElement)
                Dim aCPblknames() As String = cCFG.ConnectionpointBlkName.ToLower.split(";")
                Dim btr As BlockTableRecord = getModelSpace(ta, doc.Database, OpenMode.ForWrite)
                For Each blkref As BlockReference In objsColl
                    ' Every block on the element layers is an element except the jump block. The
                    ' name test ignores case.
                    If blkref.Name.ToLower <> cCFG.JumpBlkName.tolower Then
                        Dim elem As New cElement(blkref, ta)
                        elem.CPs = New List(Of cConnectionpoint)
                        'first get all cps
                        Dim dbColl As New DBObjectCollection
                        ' Explode builds in-memory copies that are not in the drawing.
                        blkref.Explode(dbColl)
                        If dbColl IsNot Nothing AndAlso dbColl.Count > 0 Then
                            For Each ent As Entity In dbColl

                                If TypeOf (ent) Is BlockReference Then
                                    Dim acblkref As BlockReference = ent
                                    If aCPblknames.Contains(acblkref.Name.ToLower) Then
                                        ' A connection-point piece is added to model space while
                                        ' cConnectionpoint is built from it, and it is erased
                                        ' afterwards, so it does not remain in the drawing.
                                        btr.AppendEntity(acblkref)
                                        ta.AddNewlyCreatedDBObject(acblkref, True)
                                        elem.CPs.Add(New cConnectionpoint(acblkref, blkref, ta, elem))
                                        acblkref.Erase()
                                    End If
                                End If
                                ' Exploded pieces that were not added to the drawing are released.
                                If ent.Database Is Nothing Then ent.Dispose()
                            Next
                            ' An element whose explode yields no pieces is not added to the list.
                            Element.Add(elem)

                        End If
                    End If
                Next

            End If


        Catch ex As Exception
            MsgBox("Fehler beim auslesen der Elemente." & vbCrLf & ex.Message)
            Element = Nothing
        End Try
        Return Element
    End Function
    ''' <summary>
    ''' Builds elements from the current pick-first selection instead of the whole drawing. It
    ''' returns Nothing when no objects are preselected or after an error.
    ''' </summary>
    Public Function GetElementsFromCurrentSelectionSet(ByVal doc As Document, ByVal ta As Transaction) As List(Of cElement)
        Dim Element As List(Of cElement)
        Try

            Dim ed As Editor = doc.Editor
            Dim psr As PromptSelectionResult = ed.SelectImplied
            If psr.Value IsNot Nothing AndAlso psr.Value.Count > 0 Then
                Dim ss As SelectionSet = psr.Value
                If ss IsNot Nothing AndAlso ss.Count > 0 Then
                    Dim objsColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)
                    Element = New List(Of cElement)
                    Dim aCPblknames() As String = cCFG.ConnectionpointBlkName.ToLower.split(";")
                    For Each ent As Entity In objsColl

                        If TypeOf (ent) Is BlockReference Then
                            Dim blkref As BlockReference = ent
                            ' Both sides are lowered before the Like match, so the layer filter
                            ' pattern matches regardless of case.
                            If ent.Layer.ToLower Like cCFG.ElementLayerFilterwiring.tolower AndAlso blkref.Name.ToLower <> cCFG.JumpBlkName.tolower Then


                                Dim elem As New cElement(blkref, ta)
                                elem.CPs = New List(Of cConnectionpoint)
                                'first get all cps
                                Dim dbColl As DBObjectCollection = BlockRefExplode(ta, doc.Database, blkref)
                                If dbColl IsNot Nothing AndAlso dbColl.Count > 0 Then
                                    For Each ent1 As Entity In dbColl

                                        If TypeOf (ent1) Is BlockReference Then
                                            Dim acblkref As BlockReference = ent1
                                            If aCPblknames.Contains(acblkref.Name.ToLower) Then

                                                elem.CPs.Add(New cConnectionpoint(acblkref, blkref, ta, elem))

                                            End If
                                        End If
                                        ' Every exploded piece is erased after inspection, as in
                                        ' ReadCableMarkers.
                                        ent1.Erase()
                                    Next
                                    Element.Add(elem)
                                End If
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            MsgBox("Fehler beim auslesen von Selectionset." & vbCrLf & ex.Message)
            Element = Nothing
        End Try
        Return Element
    End Function
    ''' <summary>
    ''' Only Polyline and Polyline2d entities on the wire layers become wires, and anything else
    ''' there is ignored. The result is Nothing when nothing is selected or when an error, which is
    ''' swallowed, occurs before the list is created.
    ''' </summary>
    Public Function ReadAllWires(ByVal doc As Document, ByVal ta As Transaction) As List(Of cWire)
        Dim wires As List(Of cWire)
        Try
            Dim ss As SelectionSet = getSelectionSet(doc.Editor, cCFG.WireLayerFilter, True, False, "")
            If ss IsNot Nothing AndAlso ss.Count > 0 Then
                Dim objsColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)
                wires = New List(Of cWire)
                For Each acent As Entity In objsColl
                    If TypeOf (acent) Is Polyline Then
                        Dim w As New cWire(ta, DirectCast(acent, Polyline))
                        wires.Add(w)
                    ElseIf TypeOf (acent) Is Polyline2d Then
                        Dim w As New cWire(ta, DirectCast(acent, Polyline2d))
                        wires.Add(w)
                    End If
                Next


            End If
        Catch ex As Exception

        End Try
        Return wires
    End Function
    Public Function GetKlemmenFromElements(ByVal Elements As List(Of cElement)) As List(Of cKlemme)
        Dim klemmenList As New List(Of cKlemme)
        If Elements IsNot Nothing AndAlso Elements.Count > 0 Then
            For Each elem As cElement In Elements
                ' Elements whose name starts with X, in any case, become cKlemme objects built
                ' from the connection points named "1", "2" and "B". An empty or Nothing input
                ' gives an empty list.
                If elem.Name <> String.Empty AndAlso elem.Name.ToString.ToUpper Like "X*" Then
                    Dim tmp As New cKlemme(elem.GetCPByName("1"), elem.GetCPByName("2"), elem.GetCPByName("B"), elem.BlocknameWiring, elem.Name, elem.Handlewiring, elem)
                    klemmenList.Add(tmp)
                End If
            Next
        End If
        Return klemmenList
    End Function
End Module
