' Wraps one wiring block reference from the drawing as an element for reports and previews. The
' constructor reads the block's name, handle, attributes and extents inside the caller's
' transaction. The connection points list is assigned from outside through CPs, and
' isInternalElement and GetCPByName need it set first. getImage turns the stored LL/UR corners
' into a square preview window of model space, and List2Datatable flattens a list of elements into
' one table with a column for every attribute tag seen.
Imports System.Data

Imports Teigha.Geometry
Imports Teigha.GraphicsInterface
Imports Teigha.DatabaseServices
Imports Bricscad.Runtime
Imports Bricscad.ApplicationServices
Public Class cElement
    Private pBlockNameWiring As String
    Private pBlockNamePhys As String
    Private pHandleWiring As String
    Private pName As String
    Private pCabinName As String 'Schrank
    Private pCPs As List(Of cConnectionpoint)
    Private pAttributes As New Specialized.StringDictionary
    Public LL, UR As Point3d
    Public Property GenImage As Boolean = False
    ''' <summary>
    ''' The caller's transaction must be open, because each attribute reference is fetched through
    ''' it. The physical block name is the wiring name with each "_W_" replaced by "_P_".
    ''' </summary>
    Public Sub New(blk As BlockReference, ta As Transaction)
        pBlockNameWiring = blk.Name
        pBlockNamePhys = pBlockNameWiring.Replace("_W_", "_P_")
        pHandleWiring = blk.Handle.ToString
        pName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, cCFG.Att_ElemName)
        pCabinName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, cCFG.ATT_Cabinname)

        'Read all Attributes into Dictionary
        For Each id As ObjectId In blk.AttributeCollection
            Dim att As AttributeReference = ta.GetObject(id, OpenMode.ForRead)
            ' StringDictionary stores keys in lower case and throws on a duplicate key, so a block
            ' with two attributes of the same tag fails here.
            pAttributes.Add(att.Tag, att.TextString)
        Next

        ' GenImage is True only when the marker attribute's value, upper-cased, equals "X".
        GenImage = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, cCFG.ImgMarkAtt).ToUpper = "X"

        ' The lower-left and upper-right corners are kept so that getImage can build its window
        ' without reopening the block.
        LL = blk.GeometricExtents.MinPoint
        UR = blk.GeometricExtents.MaxPoint

    End Sub
    Public Function GetAttVal(ByVal AttName As String) As String
        ' The lookup ignores case because of how StringDictionary stores keys, and an unknown tag
        ' yields Nothing rather than an error.
        Return pAttributes.Item(AttName)

    End Function
    Public Property CPs As List(Of cConnectionpoint)
        Get
            Return pCPs
        End Get
        Set(value As List(Of cConnectionpoint))
            pCPs = value
        End Set
    End Property
    Public ReadOnly Property Name As String
        Get
            Return pName
        End Get
    End Property
    Public ReadOnly Property TerminalName As String
        Get
            ' A name such as "X12-3" gives "X12", the part before the first hyphen.
            If pName.StartsWith("X") AndAlso pName.Contains("-") Then
                Return pName.Split("-")(0)

            Else

            End If

        End Get
    End Property

    Private ReadOnly Property Attributes As Specialized.StringDictionary
        Get
            Return pAttributes
        End Get
    End Property
    Public ReadOnly Property Handlewiring As String
        Get
            Return pHandleWiring
        End Get
    End Property
    Public ReadOnly Property BlocknameWiring As String
        Get
            Return pBlockNameWiring
        End Get
    End Property
    Public ReadOnly Property BlocknamePhys As String
        Get
            Return pBlockNamePhys
        End Get
    End Property
    Public ReadOnly Property isInternalElement As Boolean
        Get
            ' Starts at True and turns False at the first connection point whose wire exists and
            ' is not virtual. Points with no wire, or with only virtual wires, leave it internal.
            ' pCPs must be assigned before this is read.
            isInternalElement = True
            For Each cp In pCPs
                If cp.Wire IsNot Nothing Then
                    If Not cp.Wire.IsVirtual Then
                        Return False

                    End If
                End If
            Next

        End Get
    End Property
    Public Function GetCPByName(ByVal CPName As String) As cConnectionpoint
        For Each cp As cConnectionpoint In pCPs
            ' Both sides are lowered, so "a1" matches "A1". The first match in list order wins.
            If cp.Number.ToLower = CPName.ToLower Then
                Return cp
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' A preview of model space around this element, and the other elements when they are given. The
    ''' window is squared to the smallest of cCFG.ElementPicSizes that holds it (the largest when none
    ''' does), around its centre.
    ''' </summary>
    Public Function getImage(ByRef AcadDoc As Document, OtherElements() As cElement) As Bitmap
        Dim min As Point3d = LL
        Dim max As Point3d = UR
        If OtherElements IsNot Nothing Then
            For Each el In OtherElements
                min = New Point3d(Math.Min(min.X, el.LL.X), Math.Min(min.Y, el.LL.Y), 0)
                max = New Point3d(Math.Max(max.X, el.UR.X), Math.Max(max.Y, el.UR.Y), 0)
            Next
        End If
        ' Worked example: if the sizes were 50, 100 and 200, a side of 80 picks 100. A side of 250
        ' matches none, so DefaultIfEmpty falls back to the largest, 200.
        Dim side As Double = Math.Max(max.X - min.X, max.Y - min.Y)
        Dim siz As Double = cCFG.ElementPicSizes.Where(Function(s) s >= side).DefaultIfEmpty(cCFG.ElementPicSizes.Max).Min
        Dim center As New Point3d((min.X + max.X) / 2, (min.Y + max.Y) / 2, 0)
        ' The transaction is used only to find the model space id. It is disposed when the Using
        ' block ends, without a commit.
        Using ta As Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim msId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ta, AcadDoc.Database, OpenMode.ForRead).Id
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcBlockPreview.getImage(AcadDoc, msId, New Point3d(center.X - siz / 2, center.Y - siz / 2, 0), New Point3d(center.X + siz / 2, center.Y + siz / 2, 0), cCFG.ImgSize, True, Nothing)
        End Using
    End Function
    Shared Function List2Datatable(lst As List(Of cElement)) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("ElemName") With {.Caption = "Element Name"})
        dt.Columns.Add(New DataColumn("Blockname") With {.Caption = "Blockname"})
        dt.Columns.Add(New DataColumn("Cabinname") With {.Caption = "Cabinname"})
        ' Attribute columns are prefixed with "ATT_" and carry the lower-case tag, for example
        ' "ATT_color".
        Dim attp As String = "ATT_"
        If lst IsNot Nothing Then
            For Each el In lst

                'create missing columns
                If el.pAttributes IsNot Nothing AndAlso el.pAttributes.Count > 0 Then
                    ' A first pass over every element creates the union of attribute columns in
                    ' first-seen order. This lets rows whose element lacks some tag leave those
                    ' cells empty.
                    For Each n As String In el.pAttributes.Keys

                        If Not dt.Columns.Contains(attp & n) Then
                            dt.Columns.Add(New DataColumn(attp & n) With {.Caption = attp & n})

                        End If
                    Next
                End If
            Next
        End If
        ' Handle is added after the attribute columns, so it is always the last column.
        dt.Columns.Add(New DataColumn("Handle") With {.Caption = "Handle"})

        If lst IsNot Nothing Then
            For Each el In lst
                ' Second pass, with one row per element. Attribute values go into the columns made
                ' in the first pass.
                Dim dr = dt.NewRow
                dr("ElemName") = el.Name
                dr("Blockname") = el.BlocknameWiring
                dr("Cabinname") = el.pCabinName
                If el.pAttributes IsNot Nothing AndAlso el.pAttributes.Count > 0 Then
                    For Each n As String In el.pAttributes.Keys
                        dr(attp & n) = el.pAttributes.Item(n)
                    Next
                End If
                dr("Handle") = el.pHandleWiring
                dt.Rows.Add(dr)
            Next

            Return dt
        Else

        End If

        Return Nothing
    End Function

End Class
