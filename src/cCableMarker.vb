' Turns connection-point and cable-marker block references into objects, reading their attribute
' values through the caller's transaction. A cConnectionpoint records its block and parent
' handles, its position and an ID built from the parent's attributes and its own number, and
' belongs to either an element or a cable marker. A cCableMarker reads its direction, orientation
' and cable data from its block name and attributes. Once EndMarker is set, ReadWires finds the
' wires crossing the line between the two markers and orders them. List2Datatable then turns the
' markers into table rows, and takes each row's cabins from the first ordered wire.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.ApplicationServices
Imports Teigha.EditorInput
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports System.Windows.Forms
Imports TORTERIO

''' <summary>
''' Which constructor is used decides which owner is kept: Element is filled by the first and
''' CableMarker by the second, and the other stays Nothing.
''' </summary>
Public Class cConnectionpoint
    Private pHandle As String
    Private pParentHandle As String
    Private pPos As Point3d
    Private pID As String
    Private pNumber As String
    Private pRemoteID As String
    Private pCabinname As String
    Private pElement As cElement
    Private pCableMarker As cCableMarker
    Private pWire As cWire
    Public Property Number As String
        Get
            Return pNumber
        End Get
        Set(value As String)
            pNumber = value
        End Set
    End Property
    Public Property Wire As cWire
        Get
            Return pWire
        End Get
        Set(value As cWire)
            pWire = value
        End Set
    End Property
    Public Property Handle As String
        Get
            Return pHandle
        End Get
        Set(value As String)
            pHandle = value
        End Set
    End Property
    Public Property ParentHandle As String
        Get
            Return pParentHandle
        End Get
        Set(value As String)
            pParentHandle = value
        End Set
    End Property
    Public Property Pos As Point3d
        Get
            Return pPos
        End Get
        Set(value As Point3d)
            pPos = value
        End Set
    End Property
    Public Property ID As String
        Get
            Return pID
        End Get
        Set(value As String)
            pID = value
        End Set
    End Property
    Public Property RemoteID As String
        Get
            Return pRemoteID
        End Get
        Set(value As String)
            pRemoteID = value
        End Set
    End Property
    Public ReadOnly Property Cabinname As String
        Get
            Return pCabinname
        End Get
    End Property
    Public ReadOnly Property Element As cElement
        Get
            Return pElement
        End Get
    End Property
    Public ReadOnly Property CableMarker As cCableMarker
        Get
            Return pCableMarker
        End Get
    End Property
    Public Property RemotePinTxtHandle As String

    ''' <summary>
    ''' Builds a point owned by an element; Cabinname is read here once and has no setter.
    ''' </summary>
    Public Sub New(cpBlk As BlockReference, ParentBlk As BlockReference, ta As Transaction, tElement As cElement)
        Me.pHandle = cpBlk.Handle.ToString
        Me.pParentHandle = ParentBlk.Handle.ToString
        Me.pCabinname = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, ParentBlk.AttributeCollection, cCFG.ATT_Cabinname)
        ' GenID also sets Number as a side effect, so Number is filled once construction ends.
        Me.pID = GenID(cpBlk, ParentBlk, ta)
        Me.Pos = cpBlk.Position
        Me.pElement = tElement
    End Sub
    Public Sub New(cpBlk As BlockReference, ParentBlk As BlockReference, ta As Transaction, tCableMarker As cCableMarker)
        Me.pHandle = cpBlk.Handle.ToString
        Me.pParentHandle = ParentBlk.Handle.ToString
        Me.pCabinname = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, ParentBlk.AttributeCollection, cCFG.ATT_Cabinname)
        Me.pID = GenID(cpBlk, ParentBlk, ta)
        Me.Pos = cpBlk.Position
        Me.pCableMarker = tCableMarker
    End Sub

    ''' <summary>
    ''' Joins cabin, element name and number with underscores. If the number attribute is empty the
    ''' point's name attribute is used instead, so cabin "A1", element "K3", empty number and name
    ''' "13" give "A1_K3_13".
    ''' </summary>
    Private Function GenID(cpBlk As BlockReference, ParentBlk As BlockReference, ta As Transaction) As String
        Dim Cabinname As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, ParentBlk.AttributeCollection, cCFG.ATT_Cabinname)
        Dim ElemName As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, ParentBlk.AttributeCollection, cCFG.Att_ElemName)
        Dim cpName As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, cpBlk.AttributeCollection, cCFG.Att_CpName)
        Me.Number = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, cpBlk.AttributeCollection, cCFG.Att_CpNumber)
        Me.Number = If(Me.Number = String.Empty, cpName, Me.Number)

        Return Cabinname & "_" & ElemName & "_" & Me.Number
    End Function

End Class

''' <summary>
''' Describes one cable marker, paired through EndMarker with its opposite marker; the wires that
''' cross the segment between the two form the cable.
''' </summary>
Public Class cCableMarker

    Private pnts As Point3dCollection
    Private pCPs As List(Of cConnectionpoint)
    Public Property Start_end As String
    Public Property Rotation As Double
    Public Property Position As Point3d
    Public Property EndMarker As cCableMarker
    Public Property CableName As String
    Public Property CPs As List(Of cConnectionpoint)
        Get
            Return pCPs
        End Get
        Set(value As List(Of cConnectionpoint))
            pCPs = value
        End Set
    End Property

    ''' <summary>
    ''' Start_end is "E" only when the block name ends in "END", ignoring case, and "S" otherwise.
    ''' </summary>
    Public Sub New(MarkBlk As BlockReference, ta As Transaction)

        Me.Start_end = "S"
        Me.Rotation = 0
        If MarkBlk.Name.ToUpper.EndsWith("END") Then
            Me.Start_end = "E"
        End If
        ' The block rotation is offset by a direction word in the name, checked as left, then up,
        ' then down, so only the first match counts: rotation 0 with "down" gives 3π/2.
        Me.Rotation = MarkBlk.Rotation
        If MarkBlk.Name.ToLower.Contains("left") Then
            Me.Rotation += Math.PI
        ElseIf MarkBlk.Name.ToLower.Contains("up") Then
            Me.Rotation += Math.PI / 2
        ElseIf MarkBlk.Name.ToLower.Contains("down") Then
            Me.Rotation += Math.PI / 2 * 3
        End If
        Me.Position = MarkBlk.Position
        ' Tags are looked up by literal names. Length and Size go through Val, so text that does
        ' not begin with a number gives 0.
        Me.CableName = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "Cablename")
        Me.pCableLaying = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "Cable_Laying")
        Me.pFunction = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "Function")
        Me.pwireMarks = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "wire_Marks")
        Me.pLength = Val(TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "Length"))
        Me.pCategory = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "Category")
        Me.pColor = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "Color")
        Me.pCableType = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "Type")
        Me.pSize = Val(TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, MarkBlk.AttributeCollection, "Size"))
        Me.playerName = MarkBlk.Layer
        Me.phandle = MarkBlk.Handle.ToString
        ' The extents are kept so ACADZoomCommand can frame this marker later.
        Me.pExtents = MarkBlk.GeometricExtents

    End Sub
    ''' <summary>
    ''' Stays Nothing until ReadWires runs; List2Datatable then leaves both cabin columns blank.
    ''' </summary>
    Private pwires As List(Of cWire)
    Private pCableLaying As String
    Private pFunction As String
    Private pwireMarks As String
    Private pColor As String
    Private pSize As Double
    Private pCableType As String
    Private pCategory As String
    Private playerName As String
    Private pExtents As Extents3d
    Private pLength As Double
    Private phandle As String
    ''' <summary>
    ''' EndMarker must be set before this call, since its position is the end of the test segment.
    ''' Each crossing wire gets a back reference to this marker and its 2D distance from this
    ''' marker's position.
    ''' </summary>
    Public Sub ReadWires(wirelist As List(Of cWire))
        Dim sPnt As Point3d = Me.Position
        Dim ePnt As Point3d = Me.EndMarker.Position
        Dim ixs As New List(Of cWire)
        For Each w As cWire In wirelist
            If w.Points IsNot Nothing AndAlso w.Points.Count > 0 Then
                ' A wire with a single point has no segment to test. Segments are tested in order
                ' and the first crossing counts, so a wire that crosses the line twice is added once.
                For i As Integer = 0 To w.Points.Count - 2
                    Dim ix As Point3d = mMath.IntersectionVector(sPnt, ePnt, w.Points.Item(i), w.Points.Item(i + 1), False, False, True)
                    ' The intersection counts only if PointOnLine accepts it for the segment
                    ' between the two markers.
                    If mMath.PointOnLine(sPnt, ePnt, ix) Then
                        ixs.Add(w)
                        w.CableMark = Me
                        w.pDist2CableMarker = mMath.GetDist2d(ix, sPnt)
                        Exit For
                    End If
                Next
            End If
        Next
        ' Insertion sort by ascending distance from this marker. The test is strict less-than, so
        ' equal distances keep their input order: distances 5, 2, 5 give 2, then the first 5, then
        ' the second 5.
        Dim wires As New List(Of cWire)
        If ixs.Count > 0 Then
            For Each wire As cWire In ixs
                If wires.Count = 0 Then
                    wires.Add(wire)
                Else
                    Dim inserted As Boolean = False
                    For i As Integer = 0 To wires.Count - 1
                        If wire.pDist2CableMarker < wires.Item(i).pDist2CableMarker Then
                            wires.Insert(i, wire)
                            inserted = True
                            Exit For
                        End If
                    Next
                    If inserted = False Then
                        wires.Add(wire)
                    End If
                End If
            Next

        End If

        ' Marks separated by semicolons are given in order to the sorted wires. With "BK;BU" and
        ' three wires, the nearest gets BK, the next BU, and the third keeps its colour. Marks
        ' beyond the number of wires are ignored.
        If Me.pwireMarks <> String.Empty Then
            Dim splitw() As String = Me.pwireMarks.Split(";"c)
            For i As Integer = 0 To wires.Count - 1
                If i < splitw.Length Then wires.Item(i).WireColor = splitw(i)
            Next

        End If
        ' The list is replaced on every call, so calling it again after wires change rebuilds it
        ' from scratch.
        Me.pwires = wires
    End Sub


    Public ReadOnly Property CableLaying As String
        Get
            Return Me.pCableLaying
        End Get
    End Property
    Public ReadOnly Property FunctionDesc As String
        Get
            Return Me.pFunction
        End Get
    End Property
    Public ReadOnly Property wireMarks As String
        Get
            Return Me.pwireMarks
        End Get
    End Property

    ''' <summary>
    ''' Columns are added without a type, so every cell is stored as a string, Length and Size
    ''' included. A Nothing list returns Nothing, not an empty table.
    ''' </summary>
    Public Shared Function List2Datatable(lst As List(Of cCableMarker)) As DataTable
        List2Datatable = Nothing
        Dim dt As New DataTable
        dt.Columns.Add("StartCabin")
        dt.Columns.Add("EndCabin")
        dt.Columns.Add("Name")
        dt.Columns.Add("Length")
        dt.Columns.Add("Color")
        dt.Columns.Add("Type")
        dt.Columns.Add("Size")
        dt.Columns.Add("Category")
        dt.Columns.Add("Handle")
        dt.Columns.Add("ZoomCommand")

        If lst IsNot Nothing Then
            For Each cm As cCableMarker In lst
                Dim r As DataRow = dt.NewRow
                ' Start and end cabin come only from the nearest wire; a marker with no wires
                ' keeps those cells empty.
                If cm.pwires IsNot Nothing AndAlso cm.pwires.Count > 0 Then
                    r("StartCabin") = cm.pwires.Item(0).StartCabin
                    r("EndCabin") = cm.pwires.Item(0).EndCabin
                End If
                r("Name") = cm.CableName
                r("Length") = cm.pLength
                r("Color") = cm.pColor
                r("Size") = cm.pSize
                r("Type") = cm.pCableType
                r("Category") = cm.pCategory
                r("Handle") = cm.phandle
                r("ZoomCommand") = cm.ACADZoomCommand
                dt.Rows.Add(r)

            Next
            Return dt
        Else
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Builds a window-zoom command from the stored extents. Commas become dots so coordinates
    ''' written with a comma as decimal separator still parse, and each semicolon becomes a carriage
    ''' return that acts as Enter between prompts. Extents from (1.5, 2) to (10, 20) give "_zoom",
    ''' "w", "1.5,2" and "10,20", each followed by a return.
    ''' </summary>
    Public ReadOnly Property ACADZoomCommand As String
        Get
            Return ("_zoom;w;" & Me.pExtents.MinPoint.X.ToString.Replace(",", ".") & "," & Me.pExtents.MinPoint.Y.ToString.Replace(",", ".") & ";" &
                Me.pExtents.MaxPoint.X.ToString.Replace(",", ".") & "," & Me.pExtents.MaxPoint.Y.ToString.Replace(",", ".") & ";").Replace(";", vbCr)
        End Get
    End Property
    Public Property Points As Point3dCollection
        Get
            Return Me.pnts
        End Get
        Set(value As Point3dCollection)
            Me.pnts = value
        End Set
    End Property
End Class
