Imports TORTERIO.CBox

Namespace Global.TORTERIO.GeomKernel
  ''' <summary>
  ''' A plane polygon; the list may repeat its first point at the end.
  ''' </summary>
  Public Class TORTERIOPolygon
    Public Points As New List(Of TORTERIOPoint)

    Public Function GetAnnPnt() As TORTERIOPoint
      Return TORTERIOMath.GetPolygonAnnpoint(Me, Nothing)
    End Function
  End Class

  Public Class TORTERIOMath
    ''' <summary>
    ''' Points closer than this count as one; an area under its square counts as none.
    ''' </summary>
    Public Shared Tolerance As Double = 0.01

    ''' <summary>
    ''' A point for a label inside the polygon and outside the holes (Nothing for none): the
    ''' centroid where it lies inside, else the middle of the widest inside stretch of a few
    ''' horizontal lines, centred across. Nothing for fewer than 3 points or no area.
    ''' </summary>
    Public Shared Function GetPolygonAnnpoint(ByVal polygon As TORTERIOPolygon, ByVal holes As List(Of TORTERIOPolygon)) As TORTERIOPoint
      Dim rings As New List(Of List(Of TORTERIOPoint))
      For Each pg In {polygon}.Concat(If(holes, New List(Of TORTERIOPolygon)))
        Dim pts = pg.Points.ToList
        If pts.Count > 1 AndAlso Math.Abs(pts(0).X - pts(pts.Count - 1).X) < Tolerance AndAlso Math.Abs(pts(0).Y - pts(pts.Count - 1).Y) < Tolerance Then pts.RemoveAt(pts.Count - 1)
        rings.Add(pts)
      Next
      Dim outer = rings(0)
      If outer.Count < 3 Then Return Nothing
      Dim area, cx, cy As Double
      For i = 0 To outer.Count - 1
        Dim p = outer(i), q = outer((i + 1) Mod outer.Count)
        Dim c = p.X * q.Y - q.X * p.Y
        area += c
        cx += (p.X + q.X) * c
        cy += (p.Y + q.Y) * c
      Next
      If Math.Abs(area / 2) < Tolerance * Tolerance Then Return Nothing
      Dim centre As New TORTERIOPoint(cx / (3 * area), cy / (3 * area))
      If Crossings(rings, centre.Y, False).Where(Function(x) x < centre.X).Count Mod 2 = 1 Then Return centre

      Dim minY = outer.Min(Function(p) p.Y), maxY = outer.Max(Function(p) p.Y)
      Dim best As TORTERIOPoint = Nothing, bestWidth As Double = 0
      For k = 1 To 15
        Dim y = minY + (maxY - minY) * k / 16
        Dim xs = Crossings(rings, y, False)
        For j = 0 To xs.Count - 2 Step 2
          If xs(j + 1) - xs(j) > bestWidth Then
            bestWidth = xs(j + 1) - xs(j)
            best = New TORTERIOPoint((xs(j) + xs(j + 1)) / 2, y)
          End If
        Next
      Next
      If best Is Nothing Then Return Nothing
      Dim ys = Crossings(rings, best.X, True)
      For j = 0 To ys.Count - 2 Step 2
        If ys(j) <= best.Y AndAlso best.Y <= ys(j + 1) Then best.Y = (ys(j) + ys(j + 1)) / 2
      Next
      Return best
    End Function

    ''' <summary>
    ''' Sorted places where the rings' edges cross the line Y = v (vertical: X = v), measured along
    ''' that line; between the 1st and 2nd, 3rd and 4th, ... the line runs inside.
    ''' </summary>
    Private Shared Function Crossings(ByVal rings As List(Of List(Of TORTERIOPoint)), ByVal v As Double, ByVal vertical As Boolean) As List(Of Double)
      Dim result As New List(Of Double)
      For Each r In rings
        For i = 0 To r.Count - 1
          Dim p = r(i), q = r((i + 1) Mod r.Count)
          Dim pa = If(vertical, p.X, p.Y), qa = If(vertical, q.X, q.Y)
          Dim pb = If(vertical, p.Y, p.X), qb = If(vertical, q.Y, q.X)
          If (pa <= v) <> (qa <= v) Then result.Add(pb + (v - pa) * (qb - pb) / (qa - pa))
        Next
      Next
      result.Sort()
      Return result
    End Function
  End Class
End Namespace
