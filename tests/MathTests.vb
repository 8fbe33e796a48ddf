Imports Autodesk.AutoCAD.Geometry

Public Class MathTests
  Private Shared Function Ring(ParamArray xy As Double()) As Point3dCollection
    Dim c As New Point3dCollection
    For i = 0 To xy.Length - 1 Step 2
      c.Add(New Point3d(xy(i), xy(i + 1), 0))
    Next
    Return c
  End Function

  <Fact> Sub CombinePolysRunsTheHoleAgainstTheOuterRingWhenBridgeDirectionsStraddleTheXAxis()
    ' at the bridge, the outer ring heads on at 0.02 rad, the hole at -0.01 rad (2π - 0.01)
    Dim combined = CombinePolys(Ring(0, 0, 10, 0.2, 10, 10, 0, 10), Ring(1, 1, 3, 0.98, 3, 3, 1.2, 2.99))
    Assert.Equal("0,0 1,1 1.2,2.99 3,3 3,0.98 1,1 0,0 10,0.2 10,10 0,10",
                 String.Join(" ", combined.Select(Function(p) String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1}", p.X, p.Y))))
  End Sub
End Class
