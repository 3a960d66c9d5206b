' Reads a start block from the drawing and generates a chain of physical blocks from its BLKCODE
' attribute. The constructor reads the name, handle, code, position and a direction taken from the
' block name, so it must run before generatePhysics. generatePhysics splits the code on ";" and
' parses each entry into a PhysicCodePosConf. It places blocks one after another from a running
' insertion point, which moves to each placed block's end marker or by a spacing distance. For
' blocks taken from wiring it copies attributes and adds a pair of named views with hyperlinks, so
' that the wiring block and its physical block jump to each other. All changes are made in the
' caller's transaction.
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class cPhysicStart

    Public ReadOnly Property Handle() As String
        Get
            Handle = pHandle
        End Get
    End Property

    ''' <summary>
    ''' Raw BLKCODE text, with ";" between entries.
    ''' </summary>
    Private Code As String
    Private Pos As Point3d
    Private Rotation As Double
    Private pBlockName As String
    Private pHandle As String

    Public ReadOnly Property Blockname() As String
        Get
            Blockname = pBlockName
        End Get
    End Property

    Public Sub New(ByVal blk As BlockReference, ta As Transaction)
        pBlockName = blk.Name
        pHandle = blk.Handle.ToString
        Code = BlockRefGetAttValue(ta, blk.AttributeCollection, "BLKCODE")
        Pos = blk.Position
        ' The direction is the text after the last underscore; a name such as "START_UP" gives
        ' "UP" and a base of π/2. With no underscore, LastIndexOf returns -1 and the whole name is
        ' used, and an unmatched direction leaves the base at 0.
        Dim direction As String = blk.Name.Substring(blk.Name.LastIndexOf("_") + 1)
        Select Case direction.ToUpper
            Case "RIGHT"
                Rotation = 0.0
            Case "UP"
                Rotation = Math.PI / 2
            Case "LEFT"
                Rotation = Math.PI
            Case "DOWN"
                Rotation = Math.PI * 1.5
        End Select
        ' The block's own rotation is added to the base, so a "_LEFT" block rotated by π/2 ends at
        ' 1.5π.
        Rotation += blk.Rotation
    End Sub

    ''' <summary>
    ''' Entry formats are "SPACE=&lt;distance&gt;", "BLK=&lt;block&gt;|&lt;layer&gt;" and "&lt;block
    ''' pattern&gt;|&lt;filter&gt;". An entry that matches none of them keeps Type at 0, and
    ''' generatePhysics skips it.
    ''' </summary>
    Private Class PhysicCodePosConf
        Public Property Type As PhysicCodePosConfType
        Public Property Dist As Double = 0
        Public Property Blockname As String
        Public Property FilterStr As String
        Public Property Layername As String

        Public Sub New(ByVal str As String)
            ' The prefixes are tested before "|" because BLK entries also contain "|".
            If str.ToUpper.StartsWith("SPACE") Then
                ' The text after "=" is converted implicitly to Double, using the current culture.
                Dist = str.Split("=")(1)
                Type = PhysicCodePosConfType.Placeholder
            ElseIf str.ToUpper.StartsWith("BLK") Then
                Blockname = str.Split("=")(1)
                Layername = Blockname.Split("|")(1)
                Blockname = Blockname.Split("|")(0)
                Type = PhysicCodePosConfType.Fixblock
            ElseIf str.Contains("|") Then
                Blockname = str.Split("|")(0)
                FilterStr = str.Split("|")(1)
                Type = PhysicCodePosConfType.FromWiring
            End If
        End Sub

        ''' <summary>
        ''' FilterStr holds name=pattern pairs joined by "#". Each attribute value is matched
        ''' case-insensitively with Like, and all pairs must match; for example "TYPE=K*#SIDE=L"
        ''' accepts TYPE "k12" with SIDE "l".
        ''' </summary>
        Function CheckFilter(ByVal el As cElement) As Boolean
            CheckFilter = True
            For Each s As String In FilterStr.Split("#")
                Dim sname As String = s.Split("=")(0)
                Dim sval As String = s.Split("=")(1)
                If el.GetAttVal(sname).ToLower Like sval.ToLower Then

                Else
                    Return False
                End If
            Next
        End Function
    End Class

    ''' <summary>
    ''' Returns True whenever the loop completes; an exception while handling one wiring element
    ''' only skips that element.
    ''' </summary>
    Public Function generatePhysics(doc As Bricscad.ApplicationServices.Document, ta As Transaction, ElementList As List(Of cElement)) As Boolean
        Dim ModelSpace As BlockTableRecord = getModelSpace(ta, doc.Database, OpenMode.ForWrite)
        Dim arrCodes As String() = Code.Split(";")
        Dim newPos As Point3d = Pos
        ' The view table is opened for write because the jump views are replaced and added.
        Dim vt As ViewTable = ta.GetObject(doc.Database.ViewTableId, OpenMode.ForWrite)

        For Each sCode As String In arrCodes
            If sCode <> String.Empty Then
                Dim pcp As New PhysicCodePosConf(sCode)
                If pcp.Type = PhysicCodePosConfType.FromWiring Then
                    ' Wiring block names are matched against the pattern with Like, and the
                    ' results are sorted by element name, which sets the placement order along the
                    ' chain.
                    Dim ElemList = (From elem In ElementList Where elem.BlocknameWiring.ToLower Like pcp.Blockname.ToLower Order By elem.Name Select elem).ToList
                    For Each Elem As cElement In ElemList
                        Try
                            If pcp.CheckFilter(Elem) Then
                                Dim BlockrefWiring As BlockReference = getObjectByHandle(ta, doc.Database, Elem.Handlewiring, OpenMode.ForWrite)
                                ' The physical layer takes the wiring layer's name with "_W_"
                                ' replaced by "_P_".
                                Dim NewLayerId As ObjectId = createLayer(ta, doc.Database, BlockrefWiring.Layer.Replace("_W_", "_P_"), 7, -1, 0, "", True, True, 0)
                                ' Inserted at the running point, with the wiring block's scale and
                                ' the start's rotation.
                                Dim newBlkId As ObjectId = BlockRefInsert(ta, ModelSpace, Elem.BlocknamePhys, newPos, NewLayerId, BlockrefWiring.ScaleFactors, Rotation, True, MsgTypes.All)
                                ' A failed insert leaves newPos unchanged, so the next element
                                ' goes to the same point.
                                If newBlkId.IsNull Then Continue For
                                Dim BlkRef As BlockReference = ta.GetObject(newBlkId, OpenMode.ForWrite)

                                ' The next insertion point becomes the end marker of the block
                                ' just placed.
                                newPos = GetEndPosFromBlk(BlkRef, ta)
                                For Each attref As ObjectId In BlockrefWiring.AttributeCollection
                                    Dim att As AttributeReference = ta.GetObject(attref, OpenMode.ForWrite)
                                    BlockRefSetAttValue(ta, BlkRef.AttributeCollection, att.Tag, att.TextString, False, False)
                                Next
                                BlockRefSetAttValue(ta, BlkRef.AttributeCollection, cCFG.AutoGenAttName, "X", False, False)

                                ' An existing view of the same name is erased first, so a rerun
                                ' does not collide with an old "JMP_" view; the new view centres
                                ' on the block and spans twice its extents.
                                If vt.Has("JMP_" & BlockrefWiring.Handle.ToString) Then ta.GetObject(vt("JMP_" & BlockrefWiring.Handle.ToString), OpenMode.ForWrite).Erase()
                                Dim vtrNew As New ViewTableRecord
                                vtrNew.Name = "JMP_" & BlockrefWiring.Handle.ToString
                                vtrNew.CenterPoint = New Point2d(BlockrefWiring.Position.X, BlockrefWiring.Position.Y)
                                vtrNew.Width = 2 * (BlockrefWiring.GeometricExtents.MaxPoint.X - BlockrefWiring.GeometricExtents.MinPoint.X)
                                vtrNew.Height = 2 * (BlockrefWiring.GeometricExtents.MaxPoint.Y - BlockrefWiring.GeometricExtents.MinPoint.Y)
                                vt.Add(vtrNew)
                                ta.AddNewlyCreatedDBObject(vtrNew, True)
                                ' Erstellung von Hyperlinks
                                Dim myHyperlink = New HyperLink
                                myHyperlink.Name = ""
                                myHyperlink.Description = "JMP_" & BlkRef.Handle.ToString
                                myHyperlink.SubLocation = "JMP_" & BlkRef.Handle.ToString
                                ' The wiring block's old hyperlinks are removed, so it keeps only
                                ' the link to the view of its newest physical block.
                                If BlockrefWiring.Hyperlinks IsNot Nothing AndAlso BlockrefWiring.Hyperlinks.Count > 0 Then
                                    While BlockrefWiring.Hyperlinks.Count > 0
                                        BlockrefWiring.Hyperlinks.RemoveAt(0)
                                    End While
                                End If
                                BlockrefWiring.Hyperlinks.Add(myHyperlink)


                                ' This mirrors the steps above: the view is centred on the
                                ' physical block, and its hyperlink points back to the wiring
                                ' block's view.
                                If vt.Has("JMP_" & BlkRef.Handle.ToString) Then ta.GetObject(vt("JMP_" & BlkRef.Handle.ToString), OpenMode.ForWrite).Erase()
                                Dim vtrNew2 As New ViewTableRecord
                                vtrNew2.Name = "JMP_" & BlkRef.Handle.ToString
                                vtrNew2.CenterPoint = New Point2d(BlkRef.Position.X, BlkRef.Position.Y)
                                vtrNew2.Width = 2 * (BlkRef.GeometricExtents.MaxPoint.X - BlkRef.GeometricExtents.MinPoint.X)
                                vtrNew2.Height = 2 * (BlkRef.GeometricExtents.MaxPoint.Y - BlkRef.GeometricExtents.MinPoint.Y)
                                vt.Add(vtrNew2)
                                ta.AddNewlyCreatedDBObject(vtrNew2, True)
                                ' Erstellung von Hyperlinks
                                Dim myHyperlink2 = New HyperLink
                                myHyperlink2.Name = ""
                                myHyperlink2.Description = "JMP_" & BlockrefWiring.Handle.ToString
                                myHyperlink2.SubLocation = "JMP_" & BlockrefWiring.Handle.ToString
                                If BlkRef.Hyperlinks IsNot Nothing AndAlso BlkRef.Hyperlinks.Count > 0 Then
                                    While BlkRef.Hyperlinks.Count > 0
                                        BlkRef.Hyperlinks.RemoveAt(0)
                                    End While
                                End If
                                BlkRef.Hyperlinks.Add(myHyperlink2)
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                ElseIf pcp.Type = PhysicCodePosConfType.Placeholder Then
                    ' The offset is built along X from the previous point, with Z set to 0, and is
                    ' then passed to mMath.RotateVector together with that point and Rotation.
                    Dim tp As Point3d = newPos
                    newPos = New Point3d(newPos.X + pcp.Dist, newPos.Y, 0)
                    newPos = mMath.RotateVector(tp, newPos, Rotation)
                ElseIf pcp.Type = PhysicCodePosConfType.Fixblock Then
                    ' Fixed blocks go on the layer named in the entry, at unit scale and with the
                    ' start's rotation.
                    Dim idlay As ObjectId = createLayer(ta, doc.Database, pcp.Layername, 7, -1, 0, "", True, True, 0)
                    Dim newFixId As ObjectId = BlockRefInsert(ta, ModelSpace, pcp.Blockname, newPos, idlay, New Scale3d(1, 1, 1), Rotation, True, MsgTypes.All)
                    ' As for a wiring block, a failed insert skips the step and newPos stays.
                    If newFixId.IsNull Then Continue For
                    ' The block is opened even on a locked layer, so that its end marker can be
                    ' read.
                    Dim Blkref As BlockReference = ta.GetObject(newFixId, OpenMode.ForWrite, False, True)
                    newPos = GetEndPosFromBlk(Blkref, ta)
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Explodes the block into temporary pieces and looks for a nested block named
    ''' cCFG.PhysicsEndPntBlkName, compared without case. It returns that block's position, or the
    ''' block's own insertion point when no such block is found.
    ''' </summary>
    Function GetEndPosFromBlk(blk As BlockReference, ta As Transaction) As Point3d
        Dim list As New DBObjectCollection
        blk.Explode(list)
        Try
            For Each ent As Entity In list
                If TypeOf ent Is BlockReference AndAlso CType(ent, BlockReference).Name.ToLower = cCFG.PhysicsEndPntBlkName.ToLower Then
                    Return CType(ent, BlockReference).Position
                End If
            Next
            Return blk.Position
        Finally
            ' The exploded pieces belong to no drawing and are released.
            For Each ent As DBObject In list
                ent.Dispose()
            Next
        End Try
    End Function

    ''' <summary>
    ''' The values start at 1, so an unparsed entry's default of 0 matches no case.
    ''' </summary>
    Enum PhysicCodePosConfType
        FromWiring = 1
        Placeholder = 2
        Fixblock = 3
    End Enum

End Class
