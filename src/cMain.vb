' Adds two commands to the CAD host. One shows a docked palette that holds a ucMain control. The
' other replaces each line in model space whose layer starts with MRP_WIRE by a two-vertex
' polyline on the same layer. The conversion runs in one transaction under a document lock, so its
' edits are applied together or not at all.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn


Public Class cMain
    ''' <summary>
    ''' Shared so the palette outlives the command call; each run of the load command replaces it
    ''' with a new instance.
    ''' </summary>
    Private Shared WithEvents pVertPalette As PaletteSet
    Private Shared pucMain As ucMain

    <CommandMethod("TORTERIO_VertLoad")>
    Public Shared Sub Load()
        Try
            Dim fi As New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location)
            ' The palette is built only when this check returns True; the assembly's last write
            ' date, formatted as yyyyMMdd, is passed in.
            If TORTERIO.RegUpdate.Registration.Registration.TORTERIO_isregistered("RenveLio", "58", "1", fi.LastWriteTime.ToString("yyyyMMdd"), False, False, "", False) = True Then
                pVertPalette = New PaletteSet("RenveLio", New Guid("7B2C1B89-DD2D-4948-9A07-183680FDA1D3"))
                pVertPalette.MinimumSize = New Size(250, 400)
                pucMain = New ucMain
                pVertPalette.Add("Main", pucMain)
                pVertPalette.Visible = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    <CommandMethod("TORTERIO_Line2Poly")>
    Public Shared Sub TORTERIO_Line2Poly()
        Dim mydbtrans As Teigha.DatabaseServices.Transaction = Nothing
        Dim mydoclock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim myMspc As BlockTableRecord

        Try

            ' -- document handling -- '
            Dim mydoc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            mydbtrans = mydoc.Database.TransactionManager.StartTransaction()
            mydoclock = mydoc.LockDocument()
            Dim mydb As Teigha.DatabaseServices.Database = mydoc.Database

            ' -- get modelspace -- '
            myMspc = getModelSpace(mydbtrans, mydb, Teigha.DatabaseServices.OpenMode.ForWrite)

            Dim objid As Teigha.DatabaseServices.ObjectId
            For Each objid In myMspc
                Dim oEnt As Teigha.DatabaseServices.Entity = mydbtrans.GetObject(objid, Teigha.DatabaseServices.OpenMode.ForWrite)
                ' Upper-casing before Like makes the prefix match case-insensitive, so a line on
                ' layer mrp_wire_2 is converted.
                If TypeOf oEnt Is Teigha.DatabaseServices.Line AndAlso oEnt.Layer.ToUpper Like "MRP_WIRE*" Then
                    Dim actLine As Teigha.DatabaseServices.Line = oEnt
                    Dim newpoly As New Teigha.DatabaseServices.Polyline
                    ' Only X and Y are copied, so the line's Z is dropped; zero bulge and widths
                    ' give a straight segment with no width.
                    newpoly.AddVertexAt(0, New Teigha.Geometry.Point2d(actLine.StartPoint.X, actLine.StartPoint.Y), 0, 0, 0)
                    newpoly.AddVertexAt(1, New Teigha.Geometry.Point2d(actLine.EndPoint.X, actLine.EndPoint.Y), 0, 0, 0)
                    newpoly.Layer = actLine.Layer
                    myMspc.AppendEntity(newpoly)
                    mydbtrans.AddNewlyCreatedDBObject(newpoly, True)
                    actLine.Erase()
                End If
            Next

            ' Without this commit, the disposal in Finally discards both the new polylines and the
            ' erasures.
            mydbtrans.Commit()

        Catch ex As Exception
            MsgBox("Fehler beim Konvertieren von Linien " & ex.Message)
        Finally
            If Not mydbtrans Is Nothing Then mydbtrans.Dispose()
            If Not mydoclock Is Nothing Then mydoclock.Dispose()
        End Try

    End Sub

End Class
