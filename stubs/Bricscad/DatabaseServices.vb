' Stand-in for the CAD program (BricsCAD .NET API, Teigha.DatabaseServices): an in-memory drawing
' database with just the objects and members RenveLio, the TORTERIO replacement and the tests use.
' Changes take effect at once; a transaction only hands out the objects.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        ''' <summary>
        ''' Hexadecimal, with no prefix.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
    End Structure

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min
            MaxPoint = max
        End Sub
    End Structure

    Public Class Database
        Private pNextHandle As Long = 1
        Private ReadOnly pObjects As New Dictionary(Of Long, DBObject)
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property ViewTableId As ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager

        ''' <summary>
        ''' Only model space and layer 0 are created here; a real new drawing also has paper space
        ''' and more standard records, so lookups of those throw KeyNotFoundException in this stub.
        ''' </summary>
        Public Sub New()
            BlockTableId = Add(New BlockTable)
            LayerTableId = Add(New LayerTable)
            ViewTableId = Add(New ViewTable)
            CType(BlockTableId.Obj, BlockTable).Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            CType(LayerTableId.Obj, LayerTable).Add(New LayerTableRecord With {.Name = "0"})
        End Sub

        ''' <summary>
        ''' Gives the object a handle of this database, once.
        ''' </summary>
        Friend Function Add(obj As DBObject) As ObjectId
            If obj.Database Is Nothing Then
                obj.Database = Me
                obj.Handle = New Handle(pNextHandle)
                pObjects.Add(pNextHandle, obj)
                pNextHandle += 1
            End If
            Return obj.ObjectId
        End Function

        ''' <summary>
        ''' A null id when no object has the handle.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim obj As DBObject = Nothing
            pObjects.TryGetValue(objHandle.Value, obj)
            Return New ObjectId(obj)
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function
        ''' <summary>
        ''' The mode and forceOpenOnLockedLayers are ignored, so every object comes back writable;
        ''' the real API throws eNotOpenForWrite when an object opened ForRead is changed.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayers As Boolean) As DBObject
            If id.IsNull Then Throw New ArgumentException("eNullObjectId")
            If id.Obj.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            Return id.Obj
        End Function
        ''' <summary>
        ''' Does nothing here, because AppendEntity has already given the entity its handle; the
        ''' real call hands the new object to the transaction, which removes it again on abort.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        ''' <summary>
        ''' Commit and Dispose do nothing, so nothing is ever rolled back; a real transaction
        ''' disposed without Commit is aborted and its changes are undone.
        ''' </summary>
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable
        Public Property Database As Database
            Get
                Return pDatabase
            End Get
            Friend Set(value As Database)
                pDatabase = value
            End Set
        End Property
        Public Property Handle As Handle
            Get
                Return pHandle
            End Get
            Friend Set(value As Handle)
                pHandle = value
            End Set
        End Property
        Private pDatabase As Database
        Private pHandle As Handle
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property
        Private pErased As Boolean
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public Sub [Erase]()
            pErased = True
        End Sub
        ''' <summary>
        ''' Nothing to release: the stand-in holds no native memory.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
        ''' <summary>
        ''' A copy that belongs to no database yet.
        ''' </summary>
        Friend Function CopyOutsideDatabase() As DBObject
            Dim c = CType(MemberwiseClone(), DBObject)
            c.pDatabase = Nothing
            c.pHandle = Nothing
            c.pErased = False
            Return c
        End Function
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property Transparency As Transparency = New Transparency(255)
        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                Return pHyperlinks
            End Get
        End Property
        Private pHyperlinks As New HyperLinkCollection
        Public ReadOnly Property IsHighlighted As Boolean
            Get
                Return pHighlighted
            End Get
        End Property
        Private pHighlighted As Boolean

        Public Property LayerId As ObjectId
            Get
                Return CType(Database.LayerTableId.Obj, LayerTable)(Layer)
            End Get
            Set(value As ObjectId)
                Layer = CType(value.Obj, LayerTableRecord).Name
            End Set
        End Property
        Public Sub Highlight()
            pHighlighted = True
        End Sub
        Public Sub Unhighlight()
            pHighlighted = False
        End Sub

        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts = GetPoints()
                If pts.Count = 0 Then Throw New InvalidOperationException("eNullExtents")
                Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                     New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
            End Get
        End Property

        ''' <summary>
        ''' The points that bound the entity.
        ''' </summary>
        Friend MustOverride Function GetPoints() As List(Of Point3d)
        ''' <summary>
        ''' A copy outside the database, placed as the block reference places its definition's entities.
        ''' </summary>
        Friend Function PlacedBy(ref As BlockReference) As Entity
            Dim c = CType(CopyOutsideDatabase(), Entity)
            c.pHyperlinks = New HyperLinkCollection
            c.pHighlighted = False
            c.ApplyPlacement(ref)
            Return c
        End Function
        Protected MustOverride Sub ApplyPlacement(ref As BlockReference)
    End Class

    Public MustInherit Class Curve
        Inherits Entity
    End Class

    Public Class Line
        Inherits Curve
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d
        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub
        Friend Overrides Function GetPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {StartPoint, EndPoint}
        End Function
        Protected Overrides Sub ApplyPlacement(ref As BlockReference)
            StartPoint = ref.Place(StartPoint)
            EndPoint = ref.Place(EndPoint)
        End Sub
    End Class

    ''' <summary>
    ''' Lightweight polyline; its vertices lie at Z 0.
    ''' </summary>
    Public Class Polyline
        Inherits Curve
        Private pVertices As New List(Of Point3d)
        ''' <summary>
        ''' Bulge and widths are dropped, so arc segments become straight ones here, unlike the real
        ''' Polyline, which keeps them.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            pVertices.Insert(index, New Point3d(pt.X, pt.Y, 0))
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return pVertices.Count
            End Get
        End Property
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return pVertices(index)
        End Function
        Friend Overrides Function GetPoints() As List(Of Point3d)
            Return New List(Of Point3d)(pVertices)
        End Function
        Protected Overrides Sub ApplyPlacement(ref As BlockReference)
            pVertices = pVertices.Select(Function(p) ref.Place(p)).ToList
        End Sub
    End Class

    ''' <summary>
    ''' 2D polyline: enumerates the ids of its Vertex2d objects.
    ''' </summary>
    Public Class Polyline2d
        Inherits Curve
        Implements IEnumerable
        Private pVertices As New List(Of Vertex2d)
        Public Sub New(vertices As Point3dCollection)
            For Each p In vertices
                pVertices.Add(New Vertex2d(p))
            Next
        End Sub
        ''' <summary>
        ''' The Vertex2d ids never get a database or handle here, whereas real vertices become
        ''' database objects when the polyline is appended.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pVertices.Select(Function(v) v.ObjectId).GetEnumerator
        End Function
        Friend Overrides Function GetPoints() As List(Of Point3d)
            Return pVertices.Select(Function(v) v.Position).ToList
        End Function
        Protected Overrides Sub ApplyPlacement(ref As BlockReference)
            pVertices = pVertices.Select(Function(v) New Vertex2d(ref.Place(v.Position))).ToList
        End Sub
    End Class

    Public Class Vertex2d
        Inherits DBObject
        Public ReadOnly Property Position As Point3d
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property Height As Double
        Friend Overrides Function GetPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {Position}
        End Function
        Protected Overrides Sub ApplyPlacement(ref As BlockReference)
            Position = ref.Place(Position)
            Rotation += ref.Rotation
            Height *= ref.ScaleFactors.Y
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
    End Class

    Public Class AttributeCollection
        Inherits List(Of ObjectId)
        ''' <summary>
        ''' Only the id is recorded; the attribute gets no database or handle, unlike the real call,
        ''' which makes it a database object owned by the block reference.
        ''' </summary>
        Public Function AppendAttribute(attributeToAppend As AttributeReference) As ObjectId
            Add(attributeToAppend.ObjectId)
            Return attributeToAppend.ObjectId
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Private pDefinition As BlockTableRecord
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return pAttributes
            End Get
        End Property
        Private pAttributes As New AttributeCollection

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            pDefinition = blockTableRecord.Obj
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return pDefinition.Name
            End Get
        End Property

        ''' <summary>
        ''' A point of the definition, scaled, turned by Rotation and moved to Position.
        ''' </summary>
        Friend Function Place(p As Point3d) As Point3d
            Dim x = p.X * ScaleFactors.X
            Dim y = p.Y * ScaleFactors.Y
            Return New Point3d(Position.X + x * Math.Cos(Rotation) - y * Math.Sin(Rotation),
                               Position.Y + x * Math.Sin(Rotation) + y * Math.Cos(Rotation),
                               Position.Z + p.Z * ScaleFactors.Z)
        End Function

        ''' <summary>
        ''' Adds placed copies of the definition's entities, not yet in the database.
        ''' </summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            For Each ent In pDefinition.LiveEntities
                entitySet.Add(ent.PlacedBy(Me))
            Next
        End Sub

        Friend Overrides Function GetPoints() As List(Of Point3d)
            Dim pts As New List(Of Point3d)
            For Each ent In pDefinition.LiveEntities
                pts.AddRange(ent.PlacedBy(Me).GetPoints())
            Next
            Return pts
        End Function
        Protected Overrides Sub ApplyPlacement(ref As BlockReference)
            Dim atts = pAttributes
            Position = ref.Place(Position)
            Rotation += ref.Rotation
            ScaleFactors = New Scale3d(ScaleFactors.X * ref.ScaleFactors.X, ScaleFactors.Y * ref.ScaleFactors.Y, ScaleFactors.Z * ref.ScaleFactors.Z)
            pAttributes = New AttributeCollection
            For Each attId In atts
                pAttributes.AppendAttribute(CType(CType(attId.Obj, AttributeReference).PlacedBy(ref), AttributeReference))
            Next
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public Class HyperLink
        Public Property Name As String
        Public Property Description As String
        Public Property SubLocation As String
    End Class

    Public Class HyperLinkCollection
        Inherits List(Of HyperLink)
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Records looked up by name without regard to case; erased records are left out.
    ''' </summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Private ReadOnly pRecords As New List(Of SymbolTableRecord)
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = Find(name)
                If r Is Nothing Then Throw New KeyNotFoundException(name)
                Return r.ObjectId
            End Get
        End Property
        ''' <summary>
        ''' A name already in the table is added again instead of being refused with
        ''' eDuplicateRecordName as in the real API; lookups then find the first live record of that
        ''' name.
        ''' </summary>
        Public Function Add(value As SymbolTableRecord) As ObjectId
            pRecords.Add(value)
            Return Database.Add(value)
        End Function
        Private Function Find(name As String) As SymbolTableRecord
            Return pRecords.FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class ViewTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class ViewTableRecord
        Inherits SymbolTableRecord
        Public Property CenterPoint As Point2d
        Public Property Width As Double
        Public Property Height As Double
    End Class

    ''' <summary>
    ''' A space or block definition. Enumerates the ids of its live entities; entities appended while
    ''' it is being enumerated are reached too.
    ''' </summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Private ReadOnly pEntities As New List(Of Entity)

        Public Function AppendEntity(entity As Entity) As ObjectId
            pEntities.Add(entity)
            If Database IsNot Nothing Then Database.Add(entity)
            Return entity.ObjectId
        End Function
        Friend Iterator Function LiveEntities() As IEnumerable(Of Entity)
            Dim i = 0
            While i < pEntities.Count
                If Not pEntities(i).IsErased Then Yield pEntities(i)
                i += 1
            End While
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return LiveEntities.Select(Function(e) e.ObjectId).GetEnumerator
        End Function
        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
