' Models one drawn wire built from a lightweight or 2D polyline. It keeps the polyline's vertices,
' handle and extents, and decodes its layer name into category, name, colour and size. Other code
' assigns the ordered connection points list. All start and end properties read its first and last
' entries, and SortCPs may reverse it so that start and end follow element-name order.
' List2Datatable turns wires into report rows, deriving the internal or external status from the
' two end cabins.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class cWire
    Private pHandles As Specialized.StringCollection
    Private pLayername As String
    Private pnts As Point3dCollection
    Private pCPs As List(Of cConnectionpoint)

    Private pColor As String
    Private pSize As Double
    Private pName As String
    Private pExtents As Extents3d
    Private pCategory As String
    Private pCableMark As cCableMarker
    Public pDist2CableMarker As Double
    Public Sub New()
        pHandles = New Specialized.StringCollection
    End Sub
    'jedem Kabel einen Namen geben
    Public Sub New(ta As Transaction, poly As Polyline)
        ' The handle list starts with this polyline's handle. HandleLst is settable, so more
        ' handles can be attached later.
        pHandles = New Specialized.StringCollection
        pHandles.Add(poly.Handle.ToString)
        pLayername = poly.Layer
        LayerNameDecode()

        pnts = New Point3dCollection
        For i = 0 To poly.NumberOfVertices - 1
            pnts.Add(poly.GetPoint3dAt(i))

        Next
        ' If the extents cannot be computed, the error is swallowed and pExtents keeps its default
        ' value. ACADZoomCommand then zooms on zero coordinates.
        Try
            pExtents = poly.GeometricExtents
        Catch ex As Exception

        End Try

    End Sub
    Public Sub New(ta As Transaction, poly As Polyline2d)
        pHandles = New Specialized.StringCollection
        pHandles.Add(poly.Handle.ToString)
        pLayername = poly.Layer
        LayerNameDecode()

        pnts = New Point3dCollection
        ' Vertices are opened through the transaction and Z is forced to 0. The Polyline
        ' constructor keeps the vertex Z.
        For Each id As ObjectId In poly
            Dim v As Vertex2d = ta.GetObject(id, OpenMode.ForRead)
            pnts.Add(New Point3d(v.Position.X, v.Position.Y, 0))
        Next
        Try
            pExtents = poly.GeometricExtents
        Catch ex As Exception

        End Try
    End Sub
    Private Sub LayerNameDecode()
        ' Example: "A_Wire_JUMPER_BU_15" gives category "Wire", name "JUMPER", colour "BU" and
        ' size 1.5. At least three parts are needed, or layerParts(2) throws.
        Dim layerParts = pLayername.Split("_")
        pCategory = layerParts(1) 'Wire
        pName = layerParts(2)

        ' With fewer than five parts, the colour stays Nothing and the size stays 0. A non-numeric
        ' size part also gives 0, because Val returns 0.
        If layerParts.Length < 5 Then Exit Sub
        pColor = layerParts(3)
        pSize = 0.1 * Val(layerParts(4))

    End Sub
    Public Property HandleLst As Specialized.StringCollection
        Get
            Return pHandles
        End Get
        Set(value As Specialized.StringCollection)
            pHandles = value
        End Set
    End Property
    Public ReadOnly Property Category As String
        Get
            Return pCategory
        End Get
    End Property
    Public Property Layername As String
        Get
            Return pLayername
        End Get
        Set(value As String)
            pLayername = value
        End Set
    End Property
    Public ReadOnly Property ACADZoomCommand As String
        Get
            ' Decimal commas are turned into points so the numbers parse in the command line. Each
            ' ";" then becomes a carriage return to act as Enter. Example: extents (1.5,2)-(10,20)
            ' give "_zoom", "w", "1.5,2", "10,20", each followed by a return.
            Return ("_zoom;w;" & pExtents.MinPoint.X.ToString.Replace(",", ".") & "," & pExtents.MinPoint.Y.ToString.Replace(",", ".") & ";" & pExtents.MaxPoint.X.ToString.Replace(",", ".") & "," & pExtents.MaxPoint.Y.ToString.Replace(",", ".") & ";").Replace(";", vbCr)
        End Get
    End Property

    Public ReadOnly Property StartCP As cConnectionpoint
        Get
            ' The start needs at least one connection point.
            If pCPs IsNot Nothing AndAlso CPs.Count > 0 Then Return pCPs(0)

            Return Nothing
        End Get
    End Property
    Public ReadOnly Property EndCp As cConnectionpoint
        Get
            ' The end needs at least two, so a wire with a single connection point has a start but
            ' no end.
            If pCPs IsNot Nothing AndAlso CPs.Count > 1 Then Return pCPs(pCPs.Count - 1)

            Return Nothing
        End Get
    End Property
    Public ReadOnly Property StartElemName As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 0 Then Return pCPs(0).Element.Name

            Return Nothing
        End Get
    End Property
    Public ReadOnly Property endElemName As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 1 Then Return pCPs(CPs.Count - 1).Element.Name

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property StartCabin As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 0 Then Return pCPs(0).Cabinname

            Return Nothing
        End Get
    End Property
    Public ReadOnly Property EndCabin As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 1 Then Return pCPs(CPs.Count - 1).Cabinname

            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property StartCPID As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 0 Then Return pCPs(0).ID

            Return Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property EndCPID As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 1 Then Return pCPs(pCPs.Count - 1).ID

            Return Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property StartBlockName As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 0 Then Return pCPs(0).Element.BlocknameWiring

            Return Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property EndblockName As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 1 Then Return pCPs(pCPs.Count - 1).Element.BlocknameWiring

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Joins the IDs in list order with ";" after each, then drops the final one. For example, IDs
    ''' A and B give "A;B".
    ''' </summary>
    Public Overridable ReadOnly Property CPIDList As String
        Get
            If pCPs IsNot Nothing AndAlso CPs.Count > 0 Then
                Dim sels = ""
                For Each cp In pCPs
                    sels &= cp.ID & ";"
                Next
                If sels.EndsWith(";") Then sels = sels.Substring(0, sels.Length - 1)
                Return sels
            End If

            Return Nothing
        End Get
    End Property
    Public ReadOnly Property CableName As String
        Get
            If pCableMark IsNot Nothing Then Return pCableMark.CableName
            Return ""
        End Get
    End Property
    Public Property WireColor As String
        Get
            Return pColor
        End Get
        Set(value As String)
            pColor = value
        End Set
    End Property
    Public ReadOnly Property WireSize As Double
        Get
            Return pSize
        End Get
    End Property
    Public ReadOnly Property WireName As String
        Get
            Return pName
        End Get
    End Property
    Public Property Points As Point3dCollection
        Get
            Return pnts
        End Get
        Set(value As Point3dCollection)
            pnts = value
        End Set
    End Property
    Public Property CableMark As cCableMarker
        Get
            Return pCableMark
        End Get
        Set(value As cCableMarker)
            pCableMark = value
        End Set
    End Property
    Public Property CPs As List(Of cConnectionpoint)
        Get
            Return pCPs
        End Get
        Set(value As List(Of cConnectionpoint))
            pCPs = value
        End Set
    End Property
    Public Sub SortCPs()
        ' Lists with fewer than two points have nothing to orient.
        If CPs Is Nothing OrElse CPs.Count < 2 Then Exit Sub
        'alphabetisch sortieren
        If CPs(0).Element.Name > CPs(CPs.Count - 1).Element.Name Then
            'falsch herum, dreh es um
            Dim ls As New List(Of cConnectionpoint)
            For i = 0 To CPs.Count - 1
                ls.Insert(0, CPs(i))
            Next
            ' CPs now points to a new list, so any reference a caller holds to the old list keeps
            ' the old order.
            CPs = ls
        End If

    End Sub
    Public Function GetDataRow() As DataRow

    End Function
    Public Function GetVerdrahtungstyp() As String
        ' Maps the wire name from the layer to a German wiring-type label used in the report. Any
        ' name not listed gives "???".
        Select Case WireName
            Case "BRIDGE", "BRIDGE-M", "BRIDGE-P"
                Return "Brücken"
            Case "JUMPER"
                Return "Jumper"
            Case "DIRECT", "INTERNAL", "RIBBONCABLE"
                Return "Sonst"
            Case "PS", "230VAC-L", "230VAC-PE", "230VAC-N", "BATTERY"
                Return "Stromversorgung"
            Case "FDCI222", "FDCIO222", "FDCIO223", "FDCIO223-IO", "SB"
                Return "Interne Verdrahtung"
            Case "LINE-M", "LINE-P"
                Return "Loop Verdrahtung"
            Case "24VDC-P", "24VDC-M"
                Return "24V Versorgung"
            Case "1x2", "2x2", "4x2", "8x2", "10x2", "25x1"
                Return "Externe Kabel"

        End Select

        Return "???"
    End Function
    Public ReadOnly Property IsVirtual As Boolean
        Get
            ' A prefix match: the layer name, upper-cased, must start with the upper-cased
            ' configured name. Wildcard characters in that setting would be treated as Like
            ' patterns.
            Return Layername.ToUpper Like cCFG.VirtualWireName.ToUpper & "*"
        End Get
    End Property
    Public Shared Function List2Datatable(lst As List(Of cWire)) As DataTable

        Dim dt As New DataTable
        dt.Columns.Add("StartCabin")
        dt.Columns.Add("StartElemName")
        dt.Columns.Add("StartElemNameSub")
        dt.Columns.Add("StartPinName")
        dt.Columns.Add("StartCPID")
        dt.Columns.Add("StartBlockname")
        dt.Columns.Add("EndCabin")
        dt.Columns.Add("EndElemName")
        dt.Columns.Add("EndElemNameSub")
        dt.Columns.Add("EndPinName")
        dt.Columns.Add("EndCpID")
        dt.Columns.Add("Endblockname")
        dt.Columns.Add("CPIDList")
        dt.Columns.Add("Wirename")
        dt.Columns.Add("WireColor")
        dt.Columns.Add("WireSize")
        dt.Columns.Add("Layername")
        dt.Columns.Add("InternerKasten")
        dt.Columns.Add("Verdrahtungstyp")
        dt.Columns.Add("Category")
        dt.Columns.Add("Cablename")
        Dim c As New DataColumn("InternalExternal")
        c.Caption = "Intern/Extern"
        dt.Columns.Add(c)
        dt.Columns.Add("Virtual")
        dt.Columns.Add("Handle")
        dt.Columns.Add("ZoomCommand")

        If lst IsNot Nothing Then

            For Each w As cWire In lst

                Dim dr = dt.NewRow
                dr("StartCPID") = w.StartCPID
                dr("StartCabin") = w.StartCabin
                ' Element names such as "X1-3" are split into "X1" and sub "3". Only the first two
                ' hyphen parts are kept, so for "X1-3-2" the "2" is dropped.
                If w.StartElemName IsNot Nothing AndAlso w.StartElemName.StartsWith("X") AndAlso w.StartElemName.Contains("-") Then
                    dr("StartElemName") = w.StartElemName.Split("-")(0)
                    dr("StartElemNameSub") = w.StartElemName.Split("-")(1)
                Else
                    dr("StartElemName") = w.StartElemName
                End If
                dr("StartPinName") = If(w.StartCP IsNot Nothing, w.StartCP.Number, "")
                dr("StartBlockname") = w.StartBlockName
                dr("EndCpID") = w.EndCPID
                dr("EndCabin") = w.EndCabin
                dr("EndPinName") = If(w.EndCp IsNot Nothing, w.EndCp.Number, "")
                If w.endElemName IsNot Nothing AndAlso w.endElemName.StartsWith("X") AndAlso w.endElemName.Contains("-") Then
                    dr("EndElemName") = w.endElemName.Split("-")(0)
                    dr("EndElemNameSub") = w.endElemName.Split("-")(1)
                Else
                    dr("EndElemName") = w.endElemName
                End If
                dr("Endblockname") = w.EndblockName
                dr("Wirename") = w.WireName
                ' CPIDList is Nothing when there are no connection points, and in VB Nothing
                ' compares equal to String.Empty, so that case gives "". Otherwise the IDs appear
                ' one per line.
                dr("CPIDList") = If(w.CPIDList <> String.Empty, w.CPIDList.ToString.Replace(";", vbLf), "")
                dr("WireColor") = w.WireColor
                dr("WireSize") = w.WireSize
                ' Missing cabins compare equal to empty strings in VB. Two missing cabins
                ' therefore count as equal here and store Nothing.
                dr("InternerKasten") = If(w.StartCabin = w.EndCabin, w.StartCabin, "")
                dr("Layername") = w.Layername
                dr("Verdrahtungstyp") = w.GetVerdrahtungstyp
                dr("Category") = w.Category
                dr("Cablename") = w.CableName
                ' A missing or empty cabin at either end gives "undefined" before cabin equality
                ' is tested. Equal cabins give "Internal", and different ones give "External".
                If w.StartCabin = String.Empty OrElse w.EndCabin = String.Empty Then
                    dr("InternalExternal") = "undefined"
                ElseIf w.StartCabin = w.EndCabin Then
                    dr("InternalExternal") = "Internal"
                Else
                    dr("InternalExternal") = "External"
                End If
                dr("Virtual") = If(w.IsVirtual, "X", "")
                ' Only the first handle in the list is exported, so a wire built with the
                ' parameterless constructor has none to offer here.
                dr("Handle") = w.HandleLst(0)
                dr("ZoomCommand") = w.ACADZoomCommand
                dt.Rows.Add(dr)
            Next

            Return dt
        Else

        End If

        Return Nothing
    End Function
End Class
