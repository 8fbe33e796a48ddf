Imports TORTERIO.GeomKernel

Public Class GeomKernelTests
  ''' <summary>
  ''' Reads the arguments as x,y pairs in order, so (0,0, 4,0) gives the points (0,0) and (4,0); a
  ''' closing point that repeats the first is kept as given.
  ''' </summary>
  Private Shared Function Poly(ParamArray xy As Double()) As TORTERIOPolygon
    Dim p As New TORTERIOPolygon
    For i = 0 To xy.Length - 1 Step 2
      p.Points.Add(New TORTERIOPoint(xy(i), xy(i + 1)))
    Next
    Return p
  End Function

  <Fact> Sub RectangleGivesItsCentre()
    ' The rectangle spans 0..4 by 0..2 and is listed closed, so its centre is (4/2, 2/2) = (2, 1).
    Dim a = Poly(0, 0, 4, 0, 4, 2, 0, 2, 0, 0).GetAnnPnt
    Assert.Equal({2.0, 1.0}, {a.X, a.Y})
  End Sub

  <Fact> Sub LShapeGivesAPointInsideTheL()
    ' its centroid, (2.78, 2.78), lies outside
    Dim a = TORTERIOMath.GetPolygonAnnpoint(Poly(0, 0, 10, 0, 10, 2, 2, 2, 2, 10, 0, 10), Nothing)
    Assert.True((a.X > 0 AndAlso a.X < 10 AndAlso a.Y > 0 AndAlso a.Y < 2) OrElse (a.X > 0 AndAlso a.X < 2 AndAlso a.Y > 0 AndAlso a.Y < 10), a.X & "," & a.Y)
  End Sub

  <Theory>
  <InlineData(New Double() {0, 0, 1, 1})>
  <InlineData(New Double() {0, 0, 1, 1, 0, 0})>
  <InlineData(New Double() {0, 0, 1, 1, 2, 2})>
  Sub DegenerateListGivesNothing(xy As Double())
    ' None of the three inputs encloses an area: two points, a path there and back, and three
    ' points on one line.
    Assert.Null(Poly(xy).GetAnnPnt)
  End Sub
End Class
