' Represents a jump block in the drawing. It holds the block's handle, object id, insertion
' position and its "RemoteID" attribute. RemoteBlk is left to be linked by other code, presumably
' to the partner block with the matching id. getWire finds the wire that ends at this block's
' position.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class cJumpBlock

    Private pBlockName As String
    Private pHandle As String
    Public Property ObjectId As ObjectId
    Private pRemoteID As String
    Private pPos As Point3d
    Private pRemoteBlk As cJumpBlock
    Public Sub New(blk As BlockReference, ta As Transaction)
        pBlockName = blk.Name
        pHandle = blk.Handle.ToString
        ObjectId = blk.ObjectId
        ' The value comes from the attribute tagged "RemoteID" and is read through the caller's
        ' transaction.
        pRemoteID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "RemoteID")
        pPos = blk.Position
    End Sub
    Public Property RemoteBlk As cJumpBlock
        Get
            Return pRemoteBlk
        End Get
        Set(value As cJumpBlock)
            pRemoteBlk = value
        End Set
    End Property
    Public Property Pos As Point3d
        Get
            Return pPos
        End Get
        Set(value As Point3d)
            pPos = value
        End Set
    End Property
    Public ReadOnly Property RemoteID As String
        Get
            Return pRemoteID
        End Get
    End Property
    Public ReadOnly Property Handle As String
        Get
            Return pHandle
        End Get
    End Property
    Public ReadOnly Property Blockname As String
        Get
            Return pBlockName
        End Get
    End Property

    ''' <summary>
    ''' Returns the first wire in list order whose first or last vertex lies within cCFG.Tol of Pos
    ''' in 2D. Inner vertices are not checked, and every wire needs at least one point.
    ''' </summary>
    Public Function getWire(wirelist As List(Of cWire)) As cWire
        For Each w In wirelist
            If GetDist2d(w.Points(0), Pos) < cCFG.Tol OrElse GetDist2d(w.Points(w.Points.Count - 1), Pos) < cCFG.Tol Then
                Return w
            End If
        Next
        Return Nothing
    End Function

End Class
