Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

''' <summary>
''' Does the CAD program's part and no more: opens a drawing in the CAD stand-in, loads RenveLio.dll's
''' commands by their CommandMethod attribute and runs each command named on the command line, as if
''' typed at the prompt, printing model space after each.
''' Usage: RenveLio.Example.exe [drawing.dwg] [COMMAND ...]
''' </summary>
Module Program

    Sub Main(args As String())
        ' The stub's Add reads no file: it returns a new, empty drawing named by the full path and
        ' makes it the active document, so plugin commands reach it as MdiActiveDocument.
        Dim doc = Application.DocumentManager.Add(Path.GetFullPath(If(args.Length > 0, args(0), "Drawing1.dwg")))
        Using ta = doc.TransactionManager.StartTransaction
            ' The drawing the user has open: lines on two wire layers and one on layer 0.
            AddLine(ta, doc.Database, "MRP_Wire_JUMPER_BU_15", 0, 0, 100, 0)
            AddLine(ta, doc.Database, "MRP_Wire_PS_RD_25", 100, 0, 100, 50)
            AddLine(ta, doc.Database, "0", 0, -20, 100, -20)
            ta.Commit()
        End Using

        ' The plugin is looked for next to this executable, not in the current directory.
        Dim plugin = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenveLio.dll"))
        ' Names match without regard to case; when two methods share a GlobalName, the one found
        ' later replaces the earlier one.
        Dim commands As New Dictionary(Of String, Reflection.MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each m In plugin.GetTypes.SelectMany(Function(t) t.GetMethods)
            Dim cmd = CType(Attribute.GetCustomAttribute(m, GetType(CommandMethodAttribute)), CommandMethodAttribute)
            If cmd IsNot Nothing Then commands(cmd.GlobalName) = m
        Next

        For Each name In args.Skip(1)
            Console.WriteLine("Command: " & name)
            If commands.ContainsKey(name) Then
                ' A null target and no arguments suit only a Shared Sub with no parameters; any
                ' other method makes Invoke throw, which ends the run.
                commands(name).Invoke(Nothing, Nothing)
            Else
                Console.WriteLine("Unknown command: " & name)
            End If
            ' Model space is printed after every name, unknown ones included.
            PrintModelSpace(doc)
        Next
    End Sub

    Private Sub AddLine(ta As Transaction, db As Database, layer As String, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForWrite)
        If Not lt.Has(layer) Then lt.Add(New LayerTableRecord With {.Name = layer})
        Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
        Dim ms As BlockTableRecord = ta.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        Dim ln As New Line(New Point3d(x1, y1, 0), New Point3d(x2, y2, 0)) With {.Layer = layer}
        ms.AppendEntity(ln)
        ta.AddNewlyCreatedDBObject(ln, True)
    End Sub

    Private Sub PrintModelSpace(doc As Document)
        Using ta = doc.TransactionManager.StartTransaction
            Dim bt As BlockTable = ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            ' Enumerating the record gives the ids of its non-erased entities.
            For Each id In CType(ta.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim ent = ta.GetObject(id, OpenMode.ForRead)
                Dim pts As New List(Of Point3d)
                ' Other entity types, such as text or block references, print with no points after
                ' the colon.
                If TypeOf ent Is Line Then
                    pts.Add(CType(ent, Line).StartPoint)
                    pts.Add(CType(ent, Line).EndPoint)
                ElseIf TypeOf ent Is Polyline Then
                    Dim pl = CType(ent, Polyline)
                    pts.AddRange(Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) pl.GetPoint3dAt(i)))
                End If
                ' For the line on layer 0 this prints "  Line on 0: (0,-20) (100,-20)".
                Console.WriteLine("  {0} on {1}: {2}", ent.GetType.Name, CType(ent, Entity).Layer, String.Join(" ", pts.Select(Function(p) $"({p.X},{p.Y})")))
            Next
        End Using
    End Sub

End Module
