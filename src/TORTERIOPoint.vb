''' <summary>
''' Holds a 2D point as public X and Y doubles, built from two coordinates, from three with Z
''' discarded, or from a Point2d.
''' </summary>
Public Class TORTERIOPoint
  Public X, Y As Double
#Region "Constructor"
  Public Sub New(ByVal tx As Double, ByVal ty As Double)
    X = tx
    Y = ty
  End Sub
  ''' <summary>
  ''' Z is dropped.
  ''' </summary>
  Public Sub New(ByVal tx As Double, ByVal ty As Double, ByVal tz As Double)
    Me.New(tx, ty)
  End Sub
  Public Sub New(ByVal pnt As Autodesk.AutoCAD.Geometry.Point2d)
    X = pnt.X
    Y = pnt.Y
  End Sub
#End Region
End Class
