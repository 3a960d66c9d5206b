' Stand-in for the CAD program's COM API (BricscadApp, BricscadDb): a document's layout and a zoomable
' view window, kept as numbers.
Namespace BricscadDb

    Public Enum AcZoomScaleType
        acZoomScaledRelative = 1
    End Enum

    Public Interface IAcadLayout
        ReadOnly Property ModelType As Boolean
    End Interface

    Public Class AcadLayout
        Implements IAcadLayout
        ''' <summary>
        ''' True in model space, False in a paper layout.
        ''' </summary>
        Public Property ModelType As Boolean = True Implements IAcadLayout.ModelType
    End Class

End Namespace

Namespace BricscadApp

    Public Interface IAcadApplication
        Sub ZoomWindow(LowerLeft As Object, UpperRight As Object)
        Sub ZoomScaled(scale As Double, ScaleType As BricscadDb.AcZoomScaleType)
    End Interface

    ''' <summary>
    ''' Keeps the current view as its lower-left and upper-right corners.
    ''' </summary>
    Public Class AcadApplication
        Implements IAcadApplication
        Public Property ViewLowerLeft As Double() = {0, 0, 0}
        Public Property ViewUpperRight As Double() = {0, 0, 0}
        Public Sub ZoomWindow(LowerLeft As Object, UpperRight As Object) Implements IAcadApplication.ZoomWindow
            ViewLowerLeft = LowerLeft
            ViewUpperRight = UpperRight
        End Sub
        ''' <summary>
        ''' Relative to the current view: a scale of 0.5 shows twice the width and height about the same centre.
        ''' </summary>
        Public Sub ZoomScaled(scale As Double, ScaleType As BricscadDb.AcZoomScaleType) Implements IAcadApplication.ZoomScaled
            Dim ll = ViewLowerLeft, ur = ViewUpperRight
            ViewLowerLeft = Enumerable.Range(0, 3).Select(Function(i) (ll(i) + ur(i)) / 2 - (ur(i) - ll(i)) / 2 / scale).ToArray
            ViewUpperRight = Enumerable.Range(0, 3).Select(Function(i) (ll(i) + ur(i)) / 2 + (ur(i) - ll(i)) / 2 / scale).ToArray
        End Sub
    End Class

    Public Class AcadDocument
        Public ReadOnly Property ActiveLayout As New BricscadDb.AcadLayout
        Public ReadOnly Property Application As New AcadApplication
    End Class

End Namespace
