' Stand-in for the CAD program (BricsCAD .NET API: Bricscad.ApplicationServices, Bricscad.EditorInput,
' Bricscad.Windows): documents held in memory, an editor with a pick-first selection, and a palette
' set that shows nothing.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
        ''' <summary>
        ''' A new, empty drawing with the given file name; it becomes the active document.
        ''' </summary>
        Public Function Add(fileName As String) As Document
            MdiActiveDocument = New Document(fileName)
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Editor As EditorInput.Editor
        ''' <summary>
        ''' The document's COM object (BricscadApp.AcadDocument).
        ''' </summary>
        Public ReadOnly Property AcadDocument As Object = New BricscadApp.AcadDocument
        Friend Sub New(fileName As String)
            Name = fileName
            Editor = New EditorInput.Editor(Me)
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Class Editor
        Public ReadOnly Property Document As ApplicationServices.Document
        Private pImplied As ObjectId() = {}
        Friend Sub New(doc As ApplicationServices.Document)
            Document = doc
        End Sub
        ''' <summary>
        ''' The pick-first selection; its Value is Nothing when nothing is picked.
        ''' </summary>
        Public Function SelectImplied() As PromptSelectionResult
            Return New PromptSelectionResult(If(pImplied.Length > 0, SelectionSet.FromObjectIds(pImplied), Nothing))
        End Function
        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            pImplied = selectedObjects
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly pIds As ObjectId()
        Private Sub New(ids As ObjectId())
            pIds = ids
        End Sub
        Public Shared Function FromObjectIds(ids As ObjectId()) As SelectionSet
            Return New SelectionSet(ids)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return pIds
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(value As SelectionSet)
            Me.Value = value
        End Sub
    End Class

End Namespace

Namespace Bricscad.Windows

    ''' <summary>
    ''' A dockable palette of the host; the stand-in shows nothing.
    ''' </summary>
    Public Class PaletteSet
        Public Property MinimumSize As System.Drawing.Size
        Public Property Visible As Boolean
        Public Sub New(name As String, toolId As Guid)
        End Sub
        Public Sub Add(name As String, control As System.Windows.Forms.Control)
        End Sub
    End Class

End Namespace
