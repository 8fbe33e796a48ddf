' Stand-in for the host (AutoCAD): the drawing's entities, only what the plug-in and its start use.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

  Public Class Entity
    Inherits DBObject
    Public Property LayerId As ObjectId

    Public Overridable Sub Explode(entitySet As DBObjectCollection)
      Throw New Runtime.Exception("eNotApplicable")
    End Sub

    ''' <summary>
    ''' The base body does nothing, so an entity kind without its own override stays in place when
    ''' transformed, unlike AutoCAD, where TransformBy moves the geometry of every entity.
    ''' </summary>
    Public Overridable Sub TransformBy(transform As Matrix3d)
    End Sub

    Friend Overridable Function Copy() As Entity
      Dim e = CType(MemberwiseClone(), Entity)
      e.Db = Nothing
      e.Writable = False
      e.PropertySets = New ObjectIdCollection
      Return e
    End Function

    ''' <summary>Points the copy's layer, style and block at the records of the same name in target.</summary>
    Friend Overridable Sub Remap(target As Database)
      LayerId = target.Import(LayerId.Obj)
    End Sub
  End Class

  Public Class Line
    Inherits Entity
    Public Property StartPoint As Point3d
    Public Property EndPoint As Point3d
    Public Sub New()
    End Sub
    Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
      StartPoint = pointer1
      EndPoint = pointer2
    End Sub
    Public Overrides Sub TransformBy(transform As Matrix3d)
      StartPoint = StartPoint.TransformBy(transform)
      EndPoint = EndPoint.TransformBy(transform)
    End Sub
  End Class

  Public Class Polyline
    Inherits Entity
    Private pts As New List(Of Point2d), bulges As New List(Of Double)
    Public Property Closed As Boolean
    ''' <summary>
    ''' Here startWidth and endWidth are ignored and no widths are stored, unlike AutoCAD, which
    ''' keeps a start and end width for each vertex.
    ''' </summary>
    Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
      pts.Insert(index, pt)
      bulges.Insert(index, bulge)
    End Sub
    Public ReadOnly Property NumberOfVertices As Integer
      Get
        Return pts.Count
      End Get
    End Property
    Public Function GetPoint3dAt(index As Integer) As Point3d
      Return New Point3d(pts(index).X, pts(index).Y, 0)
    End Function
    Public Function GetBulgeAt(index As Integer) As Double
      Return bulges(index)
    End Function
    Public Overrides Sub TransformBy(transform As Matrix3d)
      For i = 0 To pts.Count - 1
        Dim p = GetPoint3dAt(i).TransformBy(transform)
        pts(i) = New Point2d(p.X, p.Y)
      Next
    End Sub
    Friend Overrides Function Copy() As Entity
      Dim e = CType(MyBase.Copy(), Polyline)
      e.pts = New List(Of Point2d)(pts)
      e.bulges = New List(Of Double)(bulges)
      Return e
    End Function
  End Class

  Public Class DBText
    Inherits Entity
    Public Property Position As Point3d
    Public Property TextString As String = ""
    Public Property TextStyleId As ObjectId
    Public Overrides Sub TransformBy(transform As Matrix3d)
      Position = Position.TransformBy(transform)
    End Sub
    Friend Overrides Sub Remap(target As Database)
      MyBase.Remap(target)
      TextStyleId = target.Import(TextStyleId.Obj)
    End Sub
  End Class

  Public Class AttributeDefinition
    Inherits DBText
    Public Property Tag As String
  End Class

  Public Class AttributeReference
    Inherits DBText
    Public Property Tag As String
  End Class

  Public Class MText
    Inherits Entity
    Public Property Location As Point3d
    Public Property Contents As String = ""
    Public Property TextStyleId As ObjectId
    Public Overrides Sub TransformBy(transform As Matrix3d)
      Location = Location.TransformBy(transform)
    End Sub
    Friend Overrides Sub Remap(target As Database)
      MyBase.Remap(target)
      TextStyleId = target.Import(TextStyleId.Obj)
    End Sub
  End Class

  Public Class AttributeCollection
    Implements IEnumerable
    Private ReadOnly owner As BlockReference
    Friend Items As New List(Of AttributeReference)
    Friend Sub New(owner As BlockReference)
      Me.owner = owner
    End Sub
    Public ReadOnly Property Count As Integer
      Get
        Return Items.Count
      End Get
    End Property
    Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
      Items.Add(attribute)
      If owner.Db IsNot Nothing Then owner.Db.Register(attribute)
      Return attribute.Id
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return Items.LiveIds
    End Function
  End Class

  Public Class BlockReference
    Inherits Entity
    Friend DynValues As New Dictionary(Of String, Object)
    Public Property Position As Point3d
    Public Property Rotation As Double
    Public Property ScaleFactors As New Scale3d(1, 1, 1)
    Public Property BlockTableRecord As ObjectId
    Public ReadOnly Property AttributeCollection As AttributeCollection

    Public Sub New(position As Point3d, blockTableRecord As ObjectId)
      Me.Position = position
      Me.BlockTableRecord = blockTableRecord
      AttributeCollection = New AttributeCollection(Me)
    End Sub

    Private ReadOnly Property Block As BlockTableRecord
      Get
        Return CType(BlockTableRecord.Obj, BlockTableRecord)
      End Get
    End Property

    Public ReadOnly Property IsDynamicBlock As Boolean
      Get
        Return Block.DynDefs.Count > 0
      End Get
    End Property

    ''' <summary>The block's dynamic properties with this reference's values.</summary>
    Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
      Get
        Dim c As New DynamicBlockReferencePropertyCollection
        For Each d In Block.DynDefs
          c.Add(New DynamicBlockReferenceProperty With {.Owner = Me, .Name = d.Name, .Allowed = d.Allowed, .Initial = d.Initial})
        Next
        Return c
      End Get
    End Property

    ''' <summary>Scale, turn and move from the block's coordinates into the drawing.</summary>
    Public ReadOnly Property BlockTransform As Matrix3d
      Get
        Return Matrix3d.Place(Rotation, ScaleFactors.X, ScaleFactors.Y, Position.X, Position.Y)
      End Get
    End Property

    ''' <summary>The block's entities, placed as this reference places them.</summary>
    Public Overrides Sub Explode(entitySet As DBObjectCollection)
      Dim m = BlockTransform
      For Each e In Block.Entities.Live
        Dim c = e.Copy
        c.TransformBy(m)
        entitySet.Add(c)
      Next
    End Sub

    ''' <summary>
    ''' Only the insertion point moves and the angle turns; the scale factors stay and the attribute
    ''' references are not moved, unlike AutoCAD, where a scaling transform changes the scale
    ''' factors and the attributes move with the reference.
    ''' </summary>
    Public Overrides Sub TransformBy(transform As Matrix3d)
      Position = Position.TransformBy(transform)
      Rotation += transform.Angle
    End Sub

    Friend Overrides Function Copy() As Entity
      Dim e = CType(MyBase.Copy(), BlockReference)
      e.DynValues = New Dictionary(Of String, Object)(DynValues)
      e._AttributeCollection = New AttributeCollection(e)
      e.AttributeCollection.Items = Items.Select(Function(a) CType(a.Copy, AttributeReference)).ToList
      Return e
    End Function

    Private ReadOnly Property Items As List(Of AttributeReference)
      Get
        Return AttributeCollection.Items
      End Get
    End Property

    Friend Overrides Sub Remap(target As Database)
      MyBase.Remap(target)
      BlockTableRecord = target.Import(BlockTableRecord.Obj)
      Items.ForEach(Sub(a) a.Remap(target))
    End Sub
  End Class

  ''' <summary>A dynamic property of a block definition (Owner Nothing) or of one reference to it.</summary>
  Public Class DynamicBlockReferenceProperty
    Friend Owner As BlockReference
    Friend Name As String
    Friend Allowed As Object() = {}
    Friend Initial As Object
    Public ReadOnly Property PropertyName As String
      Get
        Return Name
      End Get
    End Property
    Public Property Value As Object
      Get
        Dim v As Object = Nothing
        If Owner IsNot Nothing AndAlso Owner.DynValues.TryGetValue(Name, v) Then Return v
        Return Initial
      End Get
      Set(value As Object)
        If Owner Is Nothing Then Initial = value Else Owner.DynValues(Name) = value
      End Set
    End Property
    Public Function GetAllowedValues() As Object()
      Return Allowed
    End Function
  End Class

  Public Class DynamicBlockReferencePropertyCollection
    Inherits List(Of DynamicBlockReferenceProperty)
  End Class

End Namespace
