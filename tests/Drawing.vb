Imports Bricscad.ApplicationServices
Imports RenveLio
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds test drawings in the CAD stand-in with its own API, and drives the palette as a user does.
''' </summary>
Module Drawing

    Public ReadOnly Property Doc As Document
        Get
            Return Application.DocumentManager.MdiActiveDocument
        End Get
    End Property

    ''' <summary>
    ''' A new, empty drawing in a folder of its own, made active.
    ''' </summary>
    Public Function NewDrawing() As Document
        Dim dir = Path.Combine(Path.GetTempPath, "RenveLioTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Return Application.DocumentManager.Add(Path.Combine(dir, "Plan.dwg"))
    End Function

    Public Function Obj(id As ObjectId) As DBObject
        Return Doc.TransactionManager.StartTransaction.GetObject(id, OpenMode.ForRead)
    End Function

    Public Function Space() As BlockTableRecord
        Return Obj(CType(Obj(Doc.Database.BlockTableId), BlockTable)(BlockTableRecord.ModelSpace))
    End Function

    ''' <summary>
    ''' The live model-space entities of a type.
    ''' </summary>
    Public Function Entities(Of T As Entity)() As List(Of T)
        Return Space.Cast(Of ObjectId).Select(Function(id) Obj(id)).OfType(Of T).ToList
    End Function

    Public Function Add(Of T As Entity)(ent As T) As T
        Space.AppendEntity(ent)
        Return ent
    End Function

    Public Function DefineBlock(name As String, ParamArray ents As Entity()) As BlockTableRecord
        Dim btr As New BlockTableRecord With {.Name = name}
        CType(Obj(Doc.Database.BlockTableId), BlockTable).Add(btr)
        For Each e In ents
            btr.AppendEntity(e)
        Next
        Return btr
    End Function

    ''' <summary>
    ''' A reference to a defined block, not yet in the drawing, with attributes given as "Tag=Value".
    ''' </summary>
    Public Function Ref(block As String, x As Double, y As Double, layer As String, ParamArray atts As String()) As BlockReference
        Dim br As New BlockReference(New Point3d(x, y, 0), CType(Obj(Doc.Database.BlockTableId), BlockTable)(block)) With {.Layer = layer}
        For Each kv In atts
            br.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = kv.Split("="c)(0), .TextString = kv.Substring(kv.IndexOf("="c) + 1)})
        Next
        Return br
    End Function

    Public Function Pt(x As Double, y As Double) As Point3d
        Return New Point3d(x, y, 0)
    End Function

    Public Function Poly(layer As String, ParamArray xy As Double()) As Polyline
        Dim p As New Polyline With {.Layer = layer}
        For i = 0 To xy.Length \ 2 - 1
            p.AddVertexAt(i, New Point2d(xy(2 * i), xy(2 * i + 1)), 0, 0, 0)
        Next
        Return Add(p)
    End Function

    ''' <summary>
    ''' A line on a layer, the layer made when missing.
    ''' </summary>
    Public Function AddLine(layer As String, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Line
        Dim lt As LayerTable = Obj(Doc.Database.LayerTableId)
        If Not lt.Has(layer) Then lt.Add(New LayerTableRecord With {.Name = layer})
        Return Add(New Line(Pt(x1, y1), Pt(x2, y2)) With {.Layer = layer})
    End Function

    ''' <summary>
    ''' An element block 10 by 4 whose connection points ("1@0,0;2@10,0") are nested blocks with a Number.
    ''' </summary>
    Public Sub DefineElement(name As String, cps As String)
        If Not CType(Obj(Doc.Database.BlockTableId), BlockTable).Has("MRP_W_Connectionpoint") Then
            DefineBlock("MRP_W_Connectionpoint", New Line(Pt(-0.2, 0), Pt(0.2, 0)))
        End If
        Dim ents As New List(Of Entity) From {New Line(Pt(0, -2), Pt(10, 2))}
        For Each cp In cps.Split(";"c)
            Dim xy = cp.Split("@"c)(1).Split(","c)
            ents.Add(Ref("MRP_W_Connectionpoint", Val(xy(0)), Val(xy(1)), "0", "Number=" & cp.Split("@"c)(0)))
        Next
        DefineBlock(name, ents.ToArray)
    End Sub

    ''' <summary>
    ''' An element on the wiring layer; atts as for Ref.
    ''' </summary>
    Public Function Element(block As String, x As Double, y As Double, ParamArray atts As String()) As BlockReference
        Return Add(Ref(block, x, y, "MRP_W_Elem", atts))
    End Function

    ''' <summary>
    ''' The texts of the message boxes shown since the palette was opened; each is closed when it shows.
    ''' </summary>
    Public Messages As New List(Of String)
    Private WithEvents BoxCloser As New Timer With {.Interval = 50}

    Private Sub BoxCloser_Tick(sender As Object, e As EventArgs) Handles BoxCloser.Tick
        For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name.Contains("MessageBox") Then
                Messages.Add(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f))
                f.Close()
            End If
        Next
    End Sub

    Public Sub WatchMessages()
        Messages.Clear()
        BoxCloser.Start()
    End Sub

    ''' <summary>
    ''' The palette as the user sees it. Its command runs the registration check first, which refuses,
    ''' so the palette is made here behind it.
    ''' </summary>
    Public Function OpenPalette() As ucMain
        cMain.Load()
        WatchMessages()
        Dim uc As New ucMain
        Dim f As New Form With {.Width = 900, .Height = 1100}
        f.Controls.Add(uc)
        f.Show()
        System.Windows.Forms.Application.DoEvents()
        Return uc
    End Function

    ''' <summary>
    ''' Shows the button's tab, then clicks it.
    ''' </summary>
    Public Sub Click(b As Button)
        If TypeOf b.Parent Is TabPage Then CType(b.Parent.Parent, TabControl).SelectedTab = b.Parent
        System.Windows.Forms.Application.DoEvents()
        b.PerformClick()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Function Rows(grid As TORTERIO.DataVisualizer) As List(Of DataRow)
        Return CType(grid.DataSource, DataTable).Rows.Cast(Of DataRow).ToList
    End Function

    Public Function Att(br As BlockReference, tag As String) As String
        Using ta = Doc.TransactionManager.StartTransaction
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, br.AttributeCollection, tag)
        End Using
    End Function

End Module
