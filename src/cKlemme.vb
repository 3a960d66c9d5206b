''' <summary>
''' Holds up to three connection points (left, right and bridge) plus the block name, display name,
''' handle and element of one item. Read-only properties turn these into text for display. The cabin
''' name is read from the left point once, in the constructor. Instances sort by Name through
''' CompareTo.
''' </summary>
Public Class cKlemme
    Implements IComparable

    Public ReadOnly Property Element As cElement
    Private pCPLeft As cConnectionpoint
    Private pCPRight As cConnectionpoint
    Private pCPBridge As cConnectionpoint

    Private pBlockName As String
    Private pHandle As String
    Private pName As String

    Private pCabinname As String

    Public Sub New(tCPLeft As cConnectionpoint, tCPRight As cConnectionpoint, tCPBridge As cConnectionpoint, tBlockname As String, tname As String, thandle As String, telement As cElement)
        pCPLeft = tCPLeft
        pCPRight = tCPRight
        pCPBridge = tCPBridge
        pBlockName = tBlockname
        pHandle = thandle
        pName = tname
        ' The cabin name is read once here; a missing left point gives "" and not Nothing.
        pCabinname = If(tCPLeft IsNot Nothing, tCPLeft.Cabinname, "")
        Element = telement
    End Sub


    Public ReadOnly Property Handle() As String
        Get
            Return pHandle
        End Get
    End Property

    Public ReadOnly Property NameLeft() As String
        Get
            Return If(pCPLeft IsNot Nothing, pCPLeft.Number, "")
        End Get
    End Property

    Public ReadOnly Property NameRight() As String
        Get
            ' Unlike NameLeft, a missing right point returns Nothing rather than "", because the
            ' property's implicit return value stays unset; the RemoteID properties behave the
            ' same way.
            If pCPRight IsNot Nothing Then NameRight = pCPRight.Number
        End Get
    End Property

    Public ReadOnly Property RemoteIDLeft() As String
        Get
            If pCPLeft IsNot Nothing Then RemoteIDLeft = pCPLeft.RemoteID
        End Get
    End Property

    Public ReadOnly Property RemoteIDRight() As String
        Get
            If pCPRight IsNot Nothing Then RemoteIDRight = pCPRight.RemoteID
        End Get
    End Property

    Public ReadOnly Property BridgeSymb() As String
        Get
            ' In VB a Nothing RemoteID equals String.Empty, so a bridge point without a remote ID
            ' also yields "".
            If pCPBridge IsNot Nothing AndAlso pCPBridge.RemoteID <> String.Empty Then
                Return "X"
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Name = pName
        End Get
    End Property

    Public ReadOnly Property Blockname() As String
        Get
            Blockname = pBlockName
        End Get
    End Property

    Public ReadOnly Property Cabinname() As String
        Get
            Return pCabinname
        End Get
    End Property

    Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' obj.Name is resolved late-bound at run time, so the argument must expose a Name
        ' property; the order follows culture-sensitive string comparison of the names.
        Return Name.CompareTo(obj.Name)
    End Function

End Class
