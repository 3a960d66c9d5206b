' Replacement of the maker's TORTERIO helper library (TORTERIO.TORTERIOAcadConn), written from its callers
' in RenveLio and working on the CAD program's stand-in. Arguments whose meaning the callers do not show
' are taken as they pass them and not used.
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcTools

        ''' <summary>
        ''' The attribute's text, or "" when the block has no attribute with this tag (any case).
        ''' </summary>
        Public Function BlockRefGetAttValue(ta As Transaction, attributes As AttributeCollection, tag As String) As String
            Dim att = FindAttribute(ta, attributes, tag)
            Return If(att Is Nothing, "", att.TextString)
        End Function

        ''' <summary>
        ''' Sets the text of the attribute with this tag (any case); False when there is none.
        ''' </summary>
        Public Function BlockRefSetAttValue(ta As Transaction, attributes As AttributeCollection, tag As String, value As String, option1 As Boolean, option2 As Boolean) As Boolean
            Dim att = FindAttribute(ta, attributes, tag)
            If att Is Nothing Then Return False
            att.TextString = value
            Return True
        End Function

        Private Function FindAttribute(ta As Transaction, attributes As AttributeCollection, tag As String) As AttributeReference
            For Each attId As ObjectId In attributes
                Dim att As AttributeReference = ta.GetObject(attId, OpenMode.ForRead)
                If String.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase) Then Return att
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Model-space entities on the layers that match the filter, or Nothing when none.
        ''' </summary>
        Public Function getSelectionSet(ed As Editor, layerFilter As String, option1 As Boolean, option2 As Boolean, option3 As String) As SelectionSet
            Return SelectWhere(ed, Function(ent) MatchesFilter(ent.Layer, layerFilter))
        End Function

        ''' <summary>
        ''' Model-space block references whose name and layer match the filters, or Nothing when none.
        ''' </summary>
        Public Function getSelectionSet_ByBlockNames(ed As Editor, blockFilter As String, layerFilter As String, option1 As Boolean, option2 As Boolean, option3 As String) As SelectionSet
            Return SelectWhere(ed, Function(ent) TypeOf ent Is BlockReference AndAlso MatchesFilter(CType(ent, BlockReference).Name, blockFilter) AndAlso MatchesFilter(ent.Layer, layerFilter))
        End Function

        ''' <summary>
        ''' Model-space entities of the object type (compared with the entity's class name, so "LINE"
        ''' finds lines) on the layers that match the filter, or Nothing when none.
        ''' </summary>
        Public Function getSelectionSet_ByObjectType(ed As Editor, objectType As String, layerFilter As String, option1 As Boolean, option2 As Boolean, option3 As String) As SelectionSet
            Return SelectWhere(ed, Function(ent) MatchesFilter(ent.GetType.Name, objectType) AndAlso MatchesFilter(ent.Layer, layerFilter))
        End Function

        Private Function SelectWhere(ed As Editor, test As Func(Of Entity, Boolean)) As SelectionSet
            Dim ids As New List(Of ObjectId)
            Using ta = ed.Document.Database.TransactionManager.StartTransaction
                For Each id As ObjectId In getModelSpace(ta, ed.Document.Database, OpenMode.ForRead)
                    If test(ta.GetObject(id, OpenMode.ForRead)) Then ids.Add(id)
                Next
            End Using
            Return If(ids.Count > 0, SelectionSet.FromObjectIds(ids.ToArray), Nothing)
        End Function

        ''' <summary>
        ''' The CAD program's wildcards: comma-separated patterns with * and ?, compared without regard to case.
        ''' </summary>
        Private Function MatchesFilter(value As String, filter As String) As Boolean
            Return filter.Split(","c).Any(Function(f) value.ToUpper Like f.Trim.ToUpper)
        End Function

        Public Function SelectionSet_to_DBObjectCollection(ss As SelectionSet, ta As Transaction, mode As OpenMode) As DBObjectCollection
            Dim coll As New DBObjectCollection
            For Each id In ss.GetObjectIds
                coll.Add(ta.GetObject(id, mode))
            Next
            Return coll
        End Function

        Public Function getModelSpace(ta As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = ta.GetObject(db.BlockTableId, mode)
            Return ta.GetObject(bt(BlockTableRecord.ModelSpace), mode)
        End Function

        Public Function getObjectByHandle(ta As Transaction, db As Database, hexHandle As String, mode As OpenMode) As DBObject
            Return ta.GetObject(db.GetObjectId(False, New Handle(Convert.ToInt64(hexHandle, 16)), 0), mode)
        End Function

        ''' <summary>
        ''' The layer's id; the layer is made when it is missing.
        ''' </summary>
        Public Function createLayer(ta As Transaction, db As Database, layerName As String, colorIndex As Short, option1 As Integer, option2 As Integer, option3 As String, option4 As Boolean, option5 As Boolean, option6 As Integer) As ObjectId
            Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForWrite)
            If lt.Has(layerName) Then Return lt(layerName)
            Dim ltr As New LayerTableRecord With {.Name = layerName}
            lt.Add(ltr)
            ta.AddNewlyCreatedDBObject(ltr, True)
            Return ltr.ObjectId
        End Function

        ''' <summary>
        ''' Inserts a reference to the named block with an attribute for each of its attribute
        ''' definitions, holding the definition's text. A null id when no such block is defined.
        ''' </summary>
        Public Function BlockRefInsert(ta As Transaction, space As BlockTableRecord, blockName As String, position As Point3d, layerId As ObjectId, scale As Scale3d, rotation As Double, option1 As Boolean, messages As MsgTypes) As ObjectId
            Dim bt As BlockTable = ta.GetObject(space.Database.BlockTableId, OpenMode.ForRead)
            If Not bt.Has(blockName) Then Return Nothing
            Dim def As BlockTableRecord = ta.GetObject(bt(blockName), OpenMode.ForRead)
            Dim br As New BlockReference(position, def.ObjectId) With {.LayerId = layerId, .ScaleFactors = scale, .Rotation = rotation}
            space.AppendEntity(br)
            ta.AddNewlyCreatedDBObject(br, True)
            For Each id As ObjectId In def
                Dim attDef = TryCast(ta.GetObject(id, OpenMode.ForRead), AttributeDefinition)
                If attDef IsNot Nothing Then
                    br.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = attDef.Tag, .TextString = attDef.TextString})
                End If
            Next
            Return br.ObjectId
        End Function

        ''' <summary>
        ''' Explodes the reference and adds the pieces to model space, so they have ids; the caller erases them.
        ''' </summary>
        Public Function BlockRefExplode(ta As Transaction, db As Database, br As BlockReference) As DBObjectCollection
            Dim coll As New DBObjectCollection
            br.Explode(coll)
            Dim ms = getModelSpace(ta, db, OpenMode.ForWrite)
            For Each ent As Entity In coll
                ms.AppendEntity(ent)
                ta.AddNewlyCreatedDBObject(ent, True)
            Next
            Return coll
        End Function

        Public Sub setObjectHighlight(ta As Transaction, id As ObjectId, highlight As Boolean)
            Dim ent As Entity = ta.GetObject(id, OpenMode.ForRead)
            If highlight Then ent.Highlight() Else ent.Unhighlight()
        End Sub

    End Module

    Public Class TORTERIOAcConn
        Public Shared ReadOnly Property AcadDocument_Current As Bricscad.ApplicationServices.Document
            Get
                Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            End Get
        End Property
        ''' <summary>
        ''' Hands the focus back to the CAD window; the stand-in has no window.
        ''' </summary>
        Public Shared Sub AcSetFocus()
        End Sub
    End Class

    Public Class AcadVersionSpecific
        ''' <summary>
        ''' The document's COM object.
        ''' </summary>
        Public Shared Function getAcadDocCOM(doc As Bricscad.ApplicationServices.Document, option1 As Boolean) As Object
            Return doc.AcadDocument
        End Function
    End Class

    ''' <summary>
    ''' Plain stand-in for the block preview renderer: a renderer is not rebuilt, so the image is white.
    ''' </summary>
    Public Class TORTERIOAcBlockPreview
        Public Shared Function getImage(doc As Bricscad.ApplicationServices.Document, spaceId As ObjectId, min As Point3d, max As Point3d, size As Size, option1 As Boolean, option2 As Object) As Bitmap
            Dim bmp As New Bitmap(size.Width, size.Height)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            Return bmp
        End Function
    End Class

End Namespace
