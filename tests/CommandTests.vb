Imports RenveLio
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

''' <summary>
''' The commands, run by their names as the CAD program runs them.
''' </summary>
Public Class CommandTests

    ''' <summary>
    ''' Looks for exactly one public method of cMain with a CommandMethod attribute whose global
    ''' name matches, then invokes it with no instance and no arguments. The command must therefore
    ''' be shared and take no parameters. Single throws when no method, or more than one, carries
    ''' the name.
    ''' </summary>
    Private Sub RunCommand(name As String)
        GetType(cMain).GetMethods.Single(Function(m) m.GetCustomAttributes(GetType(CommandMethodAttribute), False).Cast(Of CommandMethodAttribute).Any(Function(a) a.GlobalName = name)).Invoke(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub Line2Poly_ConvertsTheWireLines_VertLoad_IsRefused()
        NewDrawing()
        AddLine("MRP_Wire_JUMPER_BU_15", 0, 0, 10, 5)
        AddLine("mrp_wire_x", 1, 1, 2, 2)
        AddLine("0", 0, 0, 10, 0)
        ' The assertions expect both wire layers, one in upper case and one in lower case, to
        ' become polylines in drawing order. The first polyline keeps its two points in order, and
        ' the line on layer 0 stays a Line.
        RunCommand("TORTERIO_Line2Poly")
        Dim polys = Entities(Of Polyline)()
        Assert.Equal({"MRP_Wire_JUMPER_BU_15", "mrp_wire_x"}, polys.Select(Function(p) p.Layer))
        Assert.Equal({Pt(0, 0), Pt(10, 5)}, Enumerable.Range(0, polys(0).NumberOfVertices).Select(Function(i) polys(0).GetPoint3dAt(i)))
        Assert.Equal({"0"}, Entities(Of Line)().Select(Function(l) l.Layer))

        ' Without an active document, the conversion is expected to show one error box rather than
        ' throw.
        Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument = Nothing
        WatchMessages()
        RunCommand("TORTERIO_Line2Poly")
        Assert.StartsWith("Fehler beim Konvertieren von Linien", Messages.Single)

        ' The refused load is seen through the private shared pVertPalette, which must stay
        ' Nothing.
        RunCommand("TORTERIO_VertLoad")
        Assert.Null(GetType(cMain).GetProperty("pVertPalette", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
    End Sub

End Class
