Imports RenveLio
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' The palette's jobs, used as a user uses them.
''' </summary>
Public Class PaletteTests

    ''' <summary>
    ''' K1 (cabin C1) wired to terminal X1-1 (C1); X1-1 wired through a pair of jump blocks to K2 (C2);
    ''' a direct connection, a 2D polyline, from K2 to nowhere.
    ''' </summary>
    Private Function WiringDrawing() As ucMain
        ' NewDrawing puts each drawing in a fresh folder, so no workbook or image from an earlier
        ' test lies beside it.
        NewDrawing()
        DefineElement("MRP_W_Relay", "A1@0,0;A2@10,0")
        DefineElement("MRP_W_Terminal", "1@0,0;2@10,0")
        DefineBlock("MRP_W_Wire_Jump", New Line(Pt(0, 0), Pt(1, 1)))
        Element("MRP_W_Relay", 0, 0, "Name=K1", "Cabinname=C1", "FUNCTION_A2=Motor on")
        Element("MRP_W_Terminal", 100, 0, "Name=X1-1", "Cabinname=C1")
        Element("MRP_W_Relay", 200, 50, "Name=K2", "Cabinname=C2")
        ' Both jump references carry RemoteID J1, which pairs them. One ends the wire from X1-1 at
        ' 150,0, and the other starts the wire to K2 at 150,50.
        Add(Ref("MRP_W_Wire_Jump", 150, 0, "MRP_W_Jump", "RemoteID=J1"))
        Add(Ref("MRP_W_Wire_Jump", 150, 50, "MRP_W_Jump", "RemoteID=J1"))
        ' The ends 10,0 and 100,0 fall on K1's A2 point (0 + 10) and on X1-1's pin 1 point (100 +
        ' 0). The assertions expect Wirename JUMPER and WireColor BU taken from this layer name.
        Poly("MRP_Wire_JUMPER_BU_15", 10, 0, 100, 0)
        Poly("MRP_Wire_PS_RD_25", 110, 0, 150, 0)
        Poly("MRP_Wire_PS_RD_25", 150, 50, 200, 50)
        ' This is a Polyline2d, not a Polyline. It is expected as the virtual row, named DIRECT.
        Add(New Polyline2d(New Point3dCollection From {Pt(210, 50), Pt(250, 50)}) With {.Layer = "MRP_WIRE_DIRECT_CONNECTION"})
        ' OpenPalette clears Messages and starts the box closer before the palette is built, so
        ' only this test's boxes are counted.
        Return OpenPalette()
    End Function

    <Fact>
    Public Sub Read_ListsEachWireOnceWithItsEnds()
        Dim uc = WiringDrawing()
        ' Four curves are expected to give three rows, because the two PS polylines joined by the
        ' jump pair count as one wire.
        Click(uc.cmdRead)
        Dim wires = Rows(uc.dv_wireList)
        Assert.Equal(3, wires.Count)
        Dim jumper = wires.Single(Function(r) r("Wirename") = "JUMPER")
        ' X1-1 is expected to split at the hyphen into element X1 and sub-name 1. Connection point
        ' ids join cabin, element and pin with underscores, as in C1_K1_A2.
        Assert.Equal({"K1", "A2", "X1", "1", "1", "C1_K1_A2", "C1_X1-1_1", "BU", "Jumper", "Internal", "Wire", ""},
                     {jumper("StartElemName"), jumper("StartPinName"), jumper("EndElemName"), jumper("EndElemNameSub"), jumper("EndPinName"), jumper("StartCPID"), jumper("EndCpID"), jumper("WireColor"), jumper("Verdrahtungstyp"), jumper("InternalExternal"), jumper("Category"), jumper("Virtual")})
        Dim jumped = wires.Single(Function(r) r("Wirename") = "PS")
        ' The jumped wire lists both far ends, K2's A1 and X1-1's pin 2, separated by a line feed.
        ' Its cabins C2 and C1 differ, so it is External, while JUMPER stays inside C1 and is
        ' Internal.
        Assert.Equal("C2_K2_A1" & vbLf & "C1_X1-1_2", jumped("CPIDList"))
        Assert.Equal({"External", "Stromversorgung"}, {jumped("InternalExternal"), jumped("Verdrahtungstyp")})
        Dim direct = wires.Single(Function(r) r("Virtual") = "X")
        Assert.Equal({"DIRECT", "undefined", "Sonst"}, {direct("Wirename"), direct("InternalExternal"), direct("Verdrahtungstyp")})
        ' The zoom command is a window zoom from the first point to the last, with every part
        ' ended by a carriage return. The cable test reads the first point's x back out of this
        ' string.
        Assert.Equal("_zoom" & vbCr & "w" & vbCr & "210,50" & vbCr & "250,50" & vbCr, direct("ZoomCommand"))
        Assert.Empty(Messages)
    End Sub

    ''' <summary>
    ''' A transparency of 60 becomes alpha 102, since 255 × (100 − 60) / 100 = 102.
    ''' </summary>
    <Fact>
    Public Sub Read_MarksBothEndsOfConnectedWiresAndFadesThem()
        Dim uc = WiringDrawing()
        uc.txt_Transparency.Text = "60"
        Click(uc.cmdRead)
        ' After a second read there are still 4 marks: one at each end of the JUMPER wire and one
        ' at each end of the jumped PS wire. The direct connection reaches no second point and
        ' gets none.
        Click(uc.cmdRead)
        Dim marks = Entities(Of DBText)().Where(Function(t) t.Layer = "MRP_Mark_CP").ToList
        Assert.Equal(4, marks.Count)
        ' The mark at K1's end, 10,0, names the opposite end, X1-1 pin 1, followed by a semicolon.
        Assert.Equal("C1_X1-1_1;", marks.Single(Function(t) t.Position.Equals(Pt(10, 0))).TextString)
        ' Each key joins a curve's layer with the smallest x of its extents. For example,
        ' MRP_Wire_JUMPER_BU_15 with 10 gives MRP_Wire_JUMPER_BU_1510. ToDictionary throws on a
        ' repeated key, so each pair must be distinct.
        Dim alphas = Entities(Of Curve)().ToDictionary(Function(c) c.Layer & c.GeometricExtents.MinPoint.X, Function(c) c.Transparency.Alpha)
        ' The three wire polylines are faded, while the direct connection keeps full alpha 255.
        Assert.Equal({102, 102, 102, 255}, {alphas("MRP_Wire_JUMPER_BU_1510"), alphas("MRP_Wire_PS_RD_25110"), alphas("MRP_Wire_PS_RD_25150"), alphas("MRP_WIRE_DIRECT_CONNECTION210")})
    End Sub

    <Fact>
    Public Sub Read_ListsThePartsWithTheirAttributes()
        Dim uc = WiringDrawing()
        Click(uc.cmdRead)
        Dim parts = Rows(uc.dv_Parts)
        ' Parts follow drawing order, and the two jump blocks are not listed.
        Assert.Equal({"K1", "X1-1", "K2"}, parts.Select(Function(r) r("ElemName")))
        Dim k1 = Entities(Of BlockReference)().First(Function(b) Att(b, "Name") = "K1")
        ' Attribute columns are named ATT_ plus the lowercased tag, so FUNCTION_A2 becomes
        ' ATT_function_a2. Handle holds the block's handle as its ToString prints it.
        Assert.Equal({"MRP_W_Relay", "C1", "K1", "Motor on", k1.Handle.ToString}, {parts(0)("Blockname"), parts(0)("Cabinname"), parts(0)("ATT_name"), parts(0)("ATT_function_a2"), parts(0)("Handle")})
        Assert.Equal("Handle", parts(0).Table.Columns(parts(0).Table.Columns.Count - 1).ColumnName)
        ' An element without an attribute gets DBNull in that column, not an empty string.
        Assert.True(IsDBNull(parts(1)("ATT_function_a2")))
    End Sub

    <Fact>
    Public Sub Read_GivesEachJumpBlockAViewAndALinkToItsPartner()
        Dim uc = WiringDrawing()
        Click(uc.cmdRead)
        ' The second read must reuse the views and links already made. Hyperlinks.Single below
        ' would fail if a link were added twice.
        Click(uc.cmdRead)
        Dim jumps = Entities(Of BlockReference)().Where(Function(b) b.Name = "MRP_W_Wire_Jump").ToList
        Dim views As ViewTable = Obj(Doc.Database.ViewTableId)
        For i = 0 To 1
            ' Each view is named JMP_ plus the jump's own handle and centred at its y. The link
            ' points to the partner's view, with 1 − i swapping 0 and 1.
            Dim view As ViewTableRecord = Obj(views("JMP_" & jumps(i).Handle.ToString))
            Assert.Equal(jumps(i).Position.Y, view.CenterPoint.Y)
            Assert.Equal("JMP_" & jumps(1 - i).Handle.ToString, jumps(i).Hyperlinks.Single.SubLocation)
        Next
    End Sub

    ''' <summary>
    ''' A start marker at 0,0 and its end marker at 100,0; wires crossing the line between them at
    ''' x 60 and 20, and one at x 80 that would cross it only if extended.
    ''' </summary>
    Private Function CableDrawing() As ucMain
        NewDrawing()
        DefineBlock("MRP_Cablemarker", New Line(Pt(0, 0), Pt(2, 0)))
        DefineBlock("MRP_Cablemarker_left_END", New Line(Pt(0, 0), Pt(2, 0)))
        ' wire_Marks gives the colours in order. The assertions give BN to the wire at x 20 and BU
        ' to the one at x 60, so the nearer wire to the start marker comes first and GY is left
        ' over.
        Add(Ref("MRP_Cablemarker", 0, 0, "MRP_Cablemarkers", "Cablename=W100", "wire_Marks=BN;BU;GY", "Length=12", "Type=LiYY", "Size=1.5", "Category=Power", "Color=GY"))
        Add(Ref("MRP_Cablemarker_left_END", 100, 0, "MRP_Cablemarkers"))
        Poly("MRP_CableWires_W_BK_10", 60, -10, 60, 10)
        Poly("MRP_CableWires_W_BK_10", 20, -10, 20, 10)
        ' This wire runs from y 5 to y 20 and never reaches the marker line at y 0. It keeps BK
        ' from its layer and gets no cable name.
        Poly("MRP_CableWires_W_BK_10", 80, 5, 80, 20)
        Return OpenPalette()
    End Function

    <Fact>
    Public Sub Read_ListsTheCableAndMarksTheWiresItCrosses()
        Dim uc = CableDrawing()
        Click(uc.cmdRead)
        Dim cable = Rows(uc.dgv_Cables).Single
        Assert.Equal({"W100", "12", "LiYY", "1.5", "Power", "GY"}, {cable("Name"), cable("Length"), cable("Type"), cable("Size"), cable("Category"), cable("Color")})
        ' Splitting the zoom command on carriage returns gives _zoom, w, then x,y, so index 2 is
        ' the first point. For example, 60,-10 gives 60. Two rows with the same x would make
        ' ToDictionary throw.
        Dim byX = Rows(uc.dv_wireList).ToDictionary(Function(r) CInt(Split(r("ZoomCommand"), vbCr)(2).Split(","c)(0)))
        Assert.Equal({"W100", "BN"}, {byX(20)("Cablename"), byX(20)("WireColor")})
        Assert.Equal({"W100", "BU"}, {byX(60)("Cablename"), byX(60)("WireColor")})
        Assert.Equal({"", "BK"}, {byX(80)("Cablename"), byX(80)("WireColor")})
    End Sub

    Private Sub DoubleClickRow(grid As TORTERIO.DataVisualizer, row As Integer)
        ' Calls the grid's protected OnCellDoubleClick through reflection, as a double-click on
        ' column 0 of that row would. DoEvents then lets queued work run before the checks.
        grid.MainGrid.GetType.GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid.MainGrid, {New DataGridViewCellEventArgs(0, row)})
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Asserts the view shows the entity's extents at half scale, and the entity is selected and highlighted.
    ''' </summary>
    Private Sub AssertZoomedTo(ent As Entity)
        ' The view corners are read from the application behind the document's COM object.
        Dim view = CType(Doc.AcadDocument, BricscadApp.AcadDocument).Application
        Dim ext = ent.GeometricExtents
        Dim w = ext.MaxPoint.X - ext.MinPoint.X, h = ext.MaxPoint.Y - ext.MinPoint.Y
        ' The view is the extents padded by half their width and height on every side. A box from
        ' 0,0 to 10,4 would give a view from -5,-2 to 15,6, compared to 9 decimals.
        Assert.Equal(ext.MinPoint.X - w / 2, view.ViewLowerLeft(0), 9)
        Assert.Equal(ext.MinPoint.Y - h / 2, view.ViewLowerLeft(1), 9)
        Assert.Equal(ext.MaxPoint.X + w / 2, view.ViewUpperRight(0), 9)
        Assert.Equal(ext.MaxPoint.Y + h / 2, view.ViewUpperRight(1), 9)
        ' Assert.Same needs the very object that Obj returns for the single selected id.
        Assert.Same(ent, Obj(Doc.Editor.SelectImplied.Value.GetObjectIds.Single))
        Assert.True(ent.IsHighlighted)
    End Sub

    <Fact>
    Public Sub DoubleClick_ZoomsToTheRowsEntityOnlyInModelSpace()
        Dim uc = WiringDrawing()
        Click(uc.cmdRead)
        Dim k2 = Entities(Of BlockReference)().First(Function(b) Att(b, "Name") = "K2")
        ' Row 2 is K2, the third element in drawing order.
        DoubleClickRow(uc.dv_Parts, 2)
        AssertZoomedTo(k2)
        DoubleClickRow(uc.dv_wireList, 0)
        ' A wire row's Handle is hex. It is turned back into an object id to find the curve the
        ' double-click should show.
        AssertZoomedTo(Obj(Doc.Database.GetObjectId(False, New Handle(Convert.ToInt64(Rows(uc.dv_wireList)(0)("Handle"), 16)), 0)))
        Dim selected = Doc.Editor.SelectImplied.Value
        ' With a paper layout active, a double-click is expected only to show the message and to
        ' leave the earlier selection as it was.
        CType(Doc.AcadDocument, BricscadApp.AcadDocument).ActiveLayout.ModelType = False
        DoubleClickRow(uc.dv_Parts, 0)
        Assert.Equal(selected.GetObjectIds, Doc.Editor.SelectImplied.Value.GetObjectIds)
        Assert.Equal({"Zum Anzeigen des Elements muß der Modelbereich aktiv sein."}, Messages)

        uc = CableDrawing()
        Click(uc.cmdRead)
        DoubleClickRow(uc.dgv_Cables, 0)
        ' A cable row zooms to its start marker.
        AssertZoomedTo(Entities(Of BlockReference)().First(Function(b) b.Name = "MRP_Cablemarker"))
    End Sub

    ''' <summary>
    ''' Terminals X1-1 and X1-2 (with GenPicture X) wired to K1's pins A1 and A2, whose functions K1
    ''' carries, and bridged at their B points; terminal X2-1 unwired.
    ''' </summary>
    Private Function TerminalDrawing() As ucMain
        NewDrawing()
        DefineElement("MRP_W_Relay", "A1@0,0;A2@10,0")
        ' Terminals get a third point, B at 5,3. The bridge at x 105 from y 3 to y 23 joins X1-1's
        ' B (105,3) and X1-2's B (105,23).
        DefineElement("MRP_W_Terminal", "1@0,0;2@10,0;B@5,3")
        Element("MRP_W_Relay", 0, 0, "Name=K1", "Cabinname=C1", "FUNCTION_A1=Pump", "FUNCTION_A2=Fan")
        Element("MRP_W_Terminal", 100, 0, "Name=X1-1", "Cabinname=C1", "GenPicture=X")
        ' GenPicture is X here and x on X1-2. The image test expects both terminals to get an
        ' image, so the flag's case does not matter.
        Element("MRP_W_Terminal", 100, 20, "Name=X1-2", "Cabinname=C1", "GenPicture=x")
        Element("MRP_W_Terminal", 100, 40, "Name=X2-1", "Cabinname=C1")
        ' The PS wire bends below the parts, from K1's A1 at 0,0 to X1-1's pin 1 at 100,0, and
        ' only its end points are joined.
        Poly("MRP_Wire_PS_RD_25", 0, 0, 0, -10, 100, -10, 100, 0)
        Poly("MRP_Wire_LINE-P_BU_15", 10, 0, 100, 20)
        Poly("MRP_Wire_BRIDGE_GY_15", 105, 3, 105, 23)
        Return OpenPalette()
    End Function

    <Fact>
    Public Sub Read_WritesTheTerminalWorkbook()
        Dim uc = TerminalDrawing()
        Click(uc.cmdRead)
        ' The workbook lies beside the drawing and is named after it with _Terminals.xlsx. It has
        ' one sheet per strip, taken from the name before the hyphen, so X1-1 and X1-2 share X1.
        Using xl As New OfficeOpenXml.ExcelPackage(New FileInfo(Path.ChangeExtension(Doc.Name, Nothing) & "_Terminals.xlsx"))
            Assert.Equal({"X1", "X2"}, xl.Workbook.Worksheets.Select(Function(ws) ws.Name))
            Dim x1 = xl.Workbook.Worksheets("X1").Cells
            ' Row 2 is X1-1: A holds the function of the wired pin A1, B its connection point id,
            ' C the wire name, E the terminal and H its right pin, 2.
            Assert.Equal({"Pump", "C1_K1_A1", "PS", "1", "X1-1", "2"}, {"A2", "B2", "C2", "D2", "E2", "H2"}.Select(Function(c) x1(c).Text))
            Assert.Equal({"Fan", "C1_K1_A2", "LINE-P", "1", "X1-2"}, {"A3", "B3", "C3", "D3", "E3"}.Select(Function(c) x1(c).Text))
            ' On the bridge between X1-1 and X1-2, the first row gets /\ and the next one \/.
            Assert.Equal({"/\", "\/"}, {x1("G2").Text, x1("G3").Text})
        End Using

        uc = WiringDrawing()
        ' With X1-1 erased, the wiring drawing has no terminal left, so no workbook is expected
        ' and no error box either.
        Entities(Of BlockReference)().First(Function(b) Att(b, "Name") = "X1-1").Erase()
        Click(uc.cmdRead)
        Assert.False(File.Exists(Path.ChangeExtension(Doc.Name, Nothing) & "_Terminals.xlsx"))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub Read_WithGenerateImages_WritesAnImagePerMarkedElementAndTerminal()
        Dim uc = TerminalDrawing()
        Dim folder = Path.ChangeExtension(Doc.Name, Nothing)
        Directory.CreateDirectory(folder)
        ' The old file is expected to be gone after the read, since the listing below holds only
        ' the new images.
        File.WriteAllText(Path.Combine(folder, "old.bmp"), "")
        ' ImgSize is shared, so Finally puts the old value back for the tests that follow. A size
        ' of 8 by 6 keeps the bitmaps small.
        Dim size = cCFG.ImgSize
        cCFG.ImgSize = New Size(8, 6)
        Try
            uc.chk_GenerateImg.Checked = True
            Click(uc.cmdRead)
            ' There is one image per terminal with GenPicture and one for strip X1, while X2-1 has
            ' no flag and gets none. Ordinal order puts X1-1.bmp before X1.bmp, since '-' sorts
            ' before '.'.
            Assert.Equal({"X1-1.bmp", "X1-2.bmp", "X1.bmp"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
            For Each f In Directory.GetFiles(folder)
                Using img = Image.FromFile(f)
                    Assert.Equal(New Size(8, 6), img.Size)
                End Using
            Next
        Finally
            cCFG.ImgSize = size
        End Try
    End Sub

    <Fact>
    Public Sub Read_FillsTheTerminalColumns()
        Dim uc = TerminalDrawing()
        Click(uc.cmdRead)
        ' The terminal grid is bound through a BindingSource whose items are cKlemme objects.
        Dim terms = CType(uc.dgTermList.DataSource, BindingSource).Cast(Of cKlemme).ToList
        Assert.Equal({"X1-1", "X1-2", "X2-1"}, terms.Select(Function(t) t.Name))
        ' The left pin 1 carries the far end's id with a trailing semicolon. The right pin 2 is
        ' unwired, so RemoteIDRight is Nothing.
        Assert.Equal({"1", "C1_K1_A1;", "2", Nothing, "X", "C1"}, {terms(0).NameLeft, terms(0).RemoteIDLeft, terms(0).NameRight, terms(0).RemoteIDRight, terms(0).BridgeSymb, terms(0).Cabinname})
        ' The unwired X2-1 has no remote id, and its bridge symbol is empty rather than Nothing.
        Assert.Equal({Nothing, ""}, {terms(2).RemoteIDLeft, terms(2).BridgeSymb})
    End Sub

    ''' <summary>
    ''' Relays K2 (TYPE K, CAB A1), K1 (K, A2) and Q1 (Q, A1); physical relays 20 long and rails 5 long,
    ''' each with an end point; a start block at 1000,0 with the given BLKCODE.
    ''' </summary>
    Private Function PhysicsDrawing(startBlock As String, code As String) As ucMain
        NewDrawing()
        DefineElement("MRP_W_Relay", "A1@0,0")
        DefineBlock("MRP_P_ENDPOINT", New Line(Pt(0, 0), Pt(0, 1)))
        DefineBlock("MRP_P_Relay", New Line(Pt(0, 0), Pt(20, 10)), Ref("MRP_P_ENDPOINT", 20, 0, "0"), New AttributeDefinition With {.Tag = "Name"}, New AttributeDefinition With {.Tag = "AUTOGENERATED"})
        DefineBlock("MRP_P_Rail", New Line(Pt(0, 0), Pt(5, 1)), Ref("MRP_P_ENDPOINT", 5, 0, "0"))
        DefineBlock(startBlock, New Line(Pt(0, 0), Pt(1, 1)))
        Element("MRP_W_Relay", 0, 0, "Name=K2", "TYPE=K", "CAB=A1")
        Element("MRP_W_Relay", 50, 0, "Name=K1", "TYPE=K", "CAB=A2")
        Element("MRP_W_Relay", 100, 0, "Name=Q1", "TYPE=Q", "CAB=A1")
        ' The start block's name gives the direction, RIGHT or UP in these tests. BLKCODE lists
        ' the steps, separated by semicolons.
        Add(Ref(startBlock, 1000, 0, "MRP_P_Start", "BLKCODE=" & code))
        Dim uc = OpenPalette()
        uc.chk_GenPhysics.Checked = True
        Return uc
    End Function

    Private Function Placed(block As String) As List(Of BlockReference)
        Return Entities(Of BlockReference)().Where(Function(b) b.Name = block).ToList
    End Function

    <Fact>
    Public Sub Read_WithGeneratePhysics_PlacesTheBlkcodeStepsOneAfterTheOther()
        ' The steps are every wiring relay whose TYPE matches K*, then a gap of 5, then one rail
        ' on layer MRP_P_Rails.
        Dim uc = PhysicsDrawing("MRP_P_StartBlk_RIGHT", "MRP_W_Relay|TYPE=K*;SPACE=5;BLK=MRP_P_Rail|MRP_P_Rails")
        Click(uc.cmdRead)
        Click(uc.cmdRead)
        Dim relays = Placed("MRP_P_Relay")
        ' K1 comes first although K2 is drawn first. K1 sits at 1000 and K2 at 1000 + 20 = 1020.
        Assert.Equal({"K1@1000,0", "K2@1020,0"}, relays.Select(Function(b) Att(b, "Name") & "@" & b.Position.X & "," & b.Position.Y))
        Assert.All(relays, Sub(b) Assert.Equal({"X", "MRP_P_Elem"}, {Att(b, "AUTOGENERATED"), b.Layer}))
        ' The rail follows K2 at 1020 + 20 + 5 = 1045. After two reads there are two rails, yet
        ' still only two relays.
        Assert.Equal({"1045,0,MRP_P_Rails", "1045,0,MRP_P_Rails"}, Placed("MRP_P_Rail").Select(Function(b) b.Position.X & "," & b.Position.Y & "," & b.Layer))
        Dim k1 = Entities(Of BlockReference)().First(Function(b) b.Name = "MRP_W_Relay" AndAlso Att(b, "Name") = "K1")
        Assert.Equal("JMP_" & relays(0).Handle.ToString, k1.Hyperlinks.Single.SubLocation)
        ' The placed relay and its wiring element each link to the other's JMP_ view.
        Assert.Equal("JMP_" & k1.Handle.ToString, relays(0).Hyperlinks.Single.SubLocation)
        Assert.True(CType(Obj(Doc.Database.ViewTableId), ViewTable).Has("JMP_" & relays(0).Handle.ToString))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub GeneratePhysics_FollowsTheStartBlocksDirectionAndEveryFilterCondition_SkipsAMissingBlock()
        ' Conditions joined by # must all hold, so only K2 (TYPE K, CAB A1) qualifies. UP turns
        ' the relay by π/2 and stacks the steps along y.
        Dim uc = PhysicsDrawing("MRP_P_StartBlk_UP", "MRP_W_Relay|TYPE=K*#CAB=A1;SPACE=5;BLK=MRP_P_Rail|MRP_P_Rails")
        Click(uc.cmdRead)
        Dim relay = Placed("MRP_P_Relay").Single
        Assert.Equal("K2", Att(relay, "Name"))
        Assert.Equal({1000.0, 0, Math.PI / 2}, {relay.Position.X, relay.Position.Y, relay.Rotation})
        Dim rail = Placed("MRP_P_Rail").Single
        ' The rail lands at y 20 + 5 = 25. Rounding absorbs the cosine of π/2, which is not
        ' exactly zero in floating point.
        Assert.Equal({1000.0, 25}, {Math.Round(rail.Position.X, 9), Math.Round(rail.Position.Y, 9)})

        ' A BLK step naming an undefined block is skipped without a message, and the relay step
        ' after it still starts at 1000.
        uc = PhysicsDrawing("MRP_P_StartBlk_RIGHT", "BLK=MRP_P_Missing|MRP_P_Rails;MRP_W_Relay|TYPE=Q*")
        Click(uc.cmdRead)
        Assert.Equal({"Q1@1000,0"}, Placed("MRP_P_Relay").Select(Function(b) Att(b, "Name") & "@" & b.Position.X & "," & b.Position.Y))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub FromSelection_ListsTheSelectedElementsAndWritesEditsBack()
        Dim uc = WiringDrawing()
        Click(uc.cmdRead)
        Dim readList = uc.dv_Parts.DataSource
        Doc.Editor.SetImpliedSelection({})
        Click(uc.cmd_FillPartsListFromSelection)
        ' An empty selection leaves the list from the read in place as the same DataTable object.
        Assert.Same(readList, uc.dv_Parts.DataSource)

        Dim blocks = Entities(Of BlockReference)()
        Dim k1 = blocks.First(Function(b) Att(b, "Name") = "K1")
        ' The selection mixes an element, a jump block and a wire. Only the element is expected,
        ' and the count check shows no block was added or erased.
        Doc.Editor.SetImpliedSelection({k1.ObjectId, blocks.First(Function(b) b.Name = "MRP_W_Wire_Jump").ObjectId, Entities(Of Polyline)()(0).ObjectId})
        Click(uc.cmd_FillPartsListFromSelection)
        Assert.Equal({"K1"}, Rows(uc.dv_Parts).Select(Function(r) r("ElemName")))
        Assert.Equal(blocks.Count, Entities(Of BlockReference)().Count)
        Dim g = uc.dv_Parts.MainGrid
        ' Only the attribute columns are editable, sorted here by name. ElemName, Handle and the
        ' other columns stay read-only.
        Assert.Equal({"ATT_cabinname", "ATT_function_a2", "ATT_name"}, g.Columns.Cast(Of DataGridViewColumn).Where(Function(c) Not c.ReadOnly).Select(Function(c) c.Name).OrderBy(Function(n) n))
        g.CurrentCell = g.Rows(0).Cells("ATT_function_a2")
        g.BeginEdit(True)
        g.EditingControl.Text = "Pump"
        g.EndEdit()
        ' EndCurrentEdit commits the row to the DataTable. After that, the new text is expected on
        ' the block's FUNCTION_A2 while Name stays K1.
        g.BindingContext(g.DataSource).EndCurrentEdit()
        Assert.Equal({"Pump", "K1"}, {Att(k1, "FUNCTION_A2"), Att(k1, "Name")})
        Assert.Empty(Messages)

        Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument = Nothing
        Click(uc.cmd_FillPartsListFromSelection)
        ' Without an active document, the button is expected to show exactly one error box.
        Assert.Equal({"Fehler beim erstellen der Stückliste aus Selektion"}, Messages)
    End Sub

    <Fact>
    Public Sub ConvLineToPoly_TurnsWireLinesIntoPolylinesWithTheirLayerAndColour()
        NewDrawing()
        ' Colour index 1 on the line is expected to carry over to the polyline.
        AddLine("MRP_Wire_JUMPER_BU_15", 0, 0, 10, 5).Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 1)
        AddLine("0", 0, 0, 10, 0)
        Dim uc = OpenPalette()
        Click(uc.cmd_ConvLine2Poly)
        Dim poly = Entities(Of Polyline)().Single
        Assert.Equal({"MRP_Wire_JUMPER_BU_15", "1"}, {poly.Layer, CStr(poly.Color.ColorIndex)})
        ' Here the polyline is expected to start at the line's end point, 10,5.
        Assert.Equal({Pt(10, 5), Pt(0, 0)}, {poly.GetPoint3dAt(0), poly.GetPoint3dAt(1)})
        Assert.Equal({"0"}, Entities(Of Line)().Select(Function(l) l.Layer))
    End Sub

    <Fact>
    Public Sub CleanDwg_RemovesTheMarksAndMakesEverythingOpaque()
        Dim uc = WiringDrawing()
        Click(uc.cmdRead)
        Assert.Contains(Entities(Of Entity)(), Function(e) e.Layer = "MRP_Mark_CP")
        ' Read leaves marks and faded wires behind. Clean is expected to erase every entity on
        ' MRP_Mark_CP and to return every alpha to 255.
        Click(uc.cmd_CleanDWg)
        Assert.DoesNotContain(Entities(Of Entity)(), Function(e) e.Layer = "MRP_Mark_CP")
        Assert.All(Entities(Of Entity)(), Sub(e) Assert.Equal(255, e.Transparency.Alpha))
    End Sub

    <Fact>
    Public Sub CablePairing_NeedsAnEndMarkerOnTheStartsLineFacingIt()
        NewDrawing()
        For Each name In {"MRP_Cablemarker", "MRP_Cablemarker_up", "MRP_Cablemarker_down_END", "MRP_Cablemarker_left_END", "MRP_Cablemarker_END"}
            DefineBlock(name, New Line(Pt(0, 0), Pt(2, 0)))
        Next
        ' A faces up and its down END at 0,50 lies on its line facing it, so A is paired.
        Add(Ref("MRP_Cablemarker_up", 0, 0, "MRP_Cablemarkers", "Cablename=A"))
        Add(Ref("MRP_Cablemarker_down_END", 0, 50, "MRP_Cablemarkers"))
        Add(Ref("MRP_Cablemarker", 200, 0, "MRP_Cablemarkers", "Cablename=B"))
        ' B's line is y 0, but this left END sits at y 30, so B is not paired.
        Add(Ref("MRP_Cablemarker_left_END", 300, 30, "MRP_Cablemarkers"))
        Add(Ref("MRP_Cablemarker", 200, 100, "MRP_Cablemarkers", "Cablename=C"))
        ' This END is on C's line, but it is the undirected one and does not face C, so C is not
        ' paired either.
        Add(Ref("MRP_Cablemarker_END", 300, 100, "MRP_Cablemarkers"))
        Dim uc = OpenPalette()
        Click(uc.cmdRead)
        Assert.Equal({"A"}, Rows(uc.dgv_Cables).Select(Function(r) r("Name")))
    End Sub

End Class
