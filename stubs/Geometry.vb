' Stand-in for the host (AutoCAD): plane geometry types, only what the plug-in and its start use.
Namespace Autodesk.AutoCAD.Geometry

  Public Structure Point2d
    Public ReadOnly X, Y As Double
    Public Sub New(x As Double, y As Double)
      Me.X = x : Me.Y = y
    End Sub
  End Structure

  Public Structure Point3d
    Public ReadOnly X, Y, Z As Double
    Public Sub New(x As Double, y As Double, z As Double)
      Me.X = x : Me.Y = y : Me.Z = z
    End Sub
    Public Function TransformBy(m As Matrix3d) As Point3d
      ' Only the plane part applies and Z passes through unchanged, unlike AutoCAD, whose Matrix3d
      ' is a full 4×4 transform.
      Return New Point3d(m.A * X + m.B * Y + m.TX, m.C * X + m.D * Y + m.TY, Z)
    End Function
  End Structure

  Public Class Point3dCollection
    Inherits List(Of Point3d)
  End Class

  Public Structure Scale3d
    Public ReadOnly X, Y, Z As Double
    Public Sub New(x As Double, y As Double, z As Double)
      Me.X = x : Me.Y = y : Me.Z = z
    End Sub
  End Structure

  ''' <summary>A plane placement: scale, a turn about Z, then a move.</summary>
  Public Structure Matrix3d
    Friend A, B, C, D, TX, TY As Double
    Friend Shared Function Place(angle As Double, sx As Double, sy As Double, dx As Double, dy As Double) As Matrix3d
      Dim m As New Matrix3d
      m.A = Math.Cos(angle) * sx : m.B = -Math.Sin(angle) * sy
      m.C = Math.Sin(angle) * sx : m.D = Math.Cos(angle) * sy
      m.TX = dx : m.TY = dy
      Return m
    End Function
    Friend ReadOnly Property Angle As Double
      Get
        Return Math.Atan2(C, A)
      End Get
    End Property
  End Structure

End Namespace
