' Stand-in for the host (AutoCAD Architecture): doors, windows, spaces, multi-view blocks and
' property sets, only what the plug-in and its start use.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.Aec.DatabaseServices

  Public Class DictionaryRecord
    Inherits DBObject
    Public Property Name As String
  End Class

  Public Class MultiViewBlockDefinition
    Inherits DictionaryRecord
  End Class

  Public Class MultiViewBlockReference
    Inherits Entity
    Public Property StyleId As ObjectId
    Public Property AnchorId As ObjectId
    Public Property StartPoint As Point3d
    Public Property Rotation As Double
    Public ReadOnly Property ViewInstances As New List(Of MultiViewBlockViewInstance)
  End Class

  Public Class MultiViewBlockViewInstance
    Public ReadOnly Property AttributeReferences As New List(Of MultiViewBlockAttributeReference)
  End Class

  ''' <summary>Either text may be Nothing.</summary>
  Public Class MultiViewBlockAttributeReference
    Public Property MText As MText
    Public Property Attribute As AttributeReference
  End Class

End Namespace

Namespace Autodesk.Aec.Geometry

  Public Class Segment2d
    Public Property StartPoint As Point2d
    Public Property EndPoint As Point2d
    Public Property Bulge As Double
  End Class

  ''' <summary>A closed chain of segments: each one ends where the next starts.</summary>
  Public Class Ring
    Public ReadOnly Property Segments As New List(Of Segment2d)
    Public ReadOnly Property SegmentCount As Integer
      Get
        Return Segments.Count
      End Get
    End Property
    Friend Shared Function FromVertices(pts As List(Of Point2d), bulges As List(Of Double)) As Ring
      Dim r As New Ring
      For i = 0 To pts.Count - 1
        r.Segments.Add(New Segment2d With {.StartPoint = pts(i), .EndPoint = pts((i + 1) Mod pts.Count), .Bulge = bulges(i)})
      Next
      Return r
    End Function
  End Class

  Public Class Profile
    Public ReadOnly Property Rings As New List(Of Ring)
  End Class

End Namespace

Namespace Autodesk.Aec.Arch.DatabaseServices

  Public Class DoorStyle
    Inherits Aec.DatabaseServices.DictionaryRecord
  End Class

  Public Class WindowStyle
    Inherits Aec.DatabaseServices.DictionaryRecord
  End Class

  Public MustInherit Class Opening
    Inherits Entity
    Public Property StartPoint As Point3d
    Public Property EndPoint As Point3d
    Public Property Width As Double
    Public Property Height As Double
    Public Property StyleId As ObjectId

    ''' <summary>A reference at StartPoint, turned towards EndPoint, to a new block holding one line
    ''' across the opening; and the line from StartPoint to EndPoint.</summary>
    Public Overrides Sub Explode(entitySet As DBObjectCollection)
      Dim angle = Math.Atan2(EndPoint.Y - StartPoint.Y, EndPoint.X - StartPoint.X)
      If angle < 0 Then angle += 2 * Math.PI
      Dim leaf As New BlockTableRecord With {.Name = "*U" & Db.Blocks.Records.Count}
      Db.Blocks.Add(leaf)
      leaf.AppendEntity(New Line(New Point3d(0, 0, 0), New Point3d(Width, 0, 0)))
      entitySet.Add(New BlockReference(StartPoint, leaf.Id) With {.Rotation = angle, .LayerId = LayerId})
      entitySet.Add(New Line(StartPoint, EndPoint) With {.LayerId = LayerId})
    End Sub
  End Class

  Public Class Door
    Inherits Opening
  End Class

  Public Class Window
    Inherits Opening
  End Class

  ''' <summary>Its rings lie in its own coordinates, placed in the drawing by Ecs.</summary>
  Public Class Space
    Inherits Entity
    Friend Position As Point3d, Angle As Double
    Public ReadOnly Property BaseProfile As New Aec.Geometry.Profile

    Public ReadOnly Property Ecs As Matrix3d
      Get
        Return Matrix3d.Place(Angle, 1, 1, Position.X, Position.Y)
      End Get
    End Property

    ''' <summary>The outer ring as a new closed polyline in world coordinates.</summary>
    Public ReadOnly Property BaseCurve As Polyline
      Get
        Dim pl As New Polyline With {.Closed = True}
        For Each s In BaseProfile.Rings(0).Segments
          pl.AddVertexAt(pl.NumberOfVertices, s.StartPoint, s.Bulge, 0, 0)
        Next
        pl.TransformBy(Ecs)
        Return pl
      End Get
    End Property
  End Class

End Namespace

Namespace Autodesk.Aec.PropertyData.DatabaseServices

  Public Class PropertyDataServices
    Public Shared Function GetPropertySets(obj As DBObject) As ObjectIdCollection
      Dim ids As New ObjectIdCollection
      ids.AddRange(obj.PropertySets.Where(Function(i) Not i.Obj.IsErased))
      Return ids
    End Function
  End Class

  Public Class PropertySet
    Inherits DBObject
    Friend SetName As String
    Friend ReadOnly Names As New List(Of String), Values As New List(Of Object)
    Public Function PropertyNameToId(name As String) As Integer
      Dim i = Names.IndexOf(name)
      If i < 0 Then Throw New Autodesk.AutoCAD.Runtime.Exception("eKeyNotFound: " & name)
      Return i
    End Function
    Public Function GetAt(id As Integer) As Object
      Return Values(id)
    End Function
  End Class

  Public Class AnchorExtendedTagToEntity
    Inherits DBObject
    Public Property ReferencedEntityId As ObjectId
  End Class

End Namespace
