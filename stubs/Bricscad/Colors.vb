' Stand-in for the CAD program (BricsCAD .NET API, Teigha.Colors and Teigha.Runtime).
Namespace Teigha.Colors

    Public Enum ColorMethod
        ByLayer
        ByAci
    End Enum

    Public Class Color
        Public ReadOnly Property ColorIndex As Short
        Private Sub New(index As Short)
            ColorIndex = index
        End Sub
        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Return New Color(colorIndex)
        End Function
    End Class

    ''' <summary>
    ''' Alpha 255 is opaque, 0 fully transparent.
    ''' </summary>
    Public Structure Transparency
        Public ReadOnly Property Alpha As Byte
        Public Sub New(alpha As Byte)
            Me.Alpha = alpha
        End Sub
    End Structure

End Namespace

Namespace Teigha.Runtime

    ''' <summary>
    ''' Marks a Shared Sub as a command that the host runs when its name is typed at the prompt.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace
