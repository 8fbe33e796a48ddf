Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Aec
Imports Autodesk.AutoCAD.Colors
''' <summary>
''' Plane geometry helpers; distances and angles use only X and Y, and returned points have Z set to
''' 0.
''' </summary>
Module mMath

  ''' <summary>
  ''' Shared tolerance in drawing units for CmpVal, CmpBE and CmpPoint, and through them
  ''' PointOnArea; changing it affects every caller.
  ''' </summary>
  Public MathTolerance As Double = 0.01
  Const PI2 As Double = Math.PI * 2 ' 360°
  Const PINeg As Double = -Math.PI
  Const PI2Neg As Double = Math.PI * -2 'PI add and sub => -360°

#Region "Math"

  ''' <summary>
  ''' Averages X and Y over all values; keys are ignored. An empty dictionary gives 0/0, so both
  ''' coordinates become NaN.
  ''' </summary>
  Public Function getMidPoint(ByVal pnts As Generic.Dictionary(Of String, Point3d)) As Point3d
    ' Return the average of the points
    Dim tX As Double = 0
    Dim tY As Double = 0
    For Each kvpPnt As KeyValuePair(Of String, Point3d) In pnts
      tX += kvpPnt.Value.X
      tY += kvpPnt.Value.Y
    Next
    Return New Point3d(tX / pnts.Count, tY / pnts.Count, 0)
  End Function

  ''' <summary>
  ''' Same average for a collection: (0,0), (4,0), (4,2) give (2.667, 0.667, 0). An empty collection
  ''' also yields NaN.
  ''' </summary>
  Public Function getMidPoint(ByVal pnts As Point3dCollection) As Point3d
    ' Return the average of the points
    Dim tX As Double = 0
    Dim tY As Double = 0
    For Each tPnt As Point3d In pnts
      tX += tPnt.X
      tY += tPnt.Y
    Next
    Return New Point3d(tX / pnts.Count, tY / pnts.Count, 0)
  End Function

  Public Function GetDist2d(ByVal P1 As Point3d, ByVal P2 As Point3d) As Double
    ' Return the distance between two points in 2d
    Return Math.Sqrt((P2.X - P1.X) * (P2.X - P1.X) + (P2.Y - P1.Y) * (P2.Y - P1.Y))
  End Function


  ''' <summary>
  ''' Angle from p1 to p2, counterclockwise, from 0 up to under 2π: towards (-1,-1) gives π/4 + π =
  ''' 5π/4, towards (1,-1) gives -π/4 + 2π = 7π/4. When p2 lies straight right of p1 or equals it,
  ''' no branch matches and 0 is returned.
  ''' </summary>
  Public Function AngleFromXAxis(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
    ' Return the angle in radian
    Dim angleA As Double = p2.X - p1.X
    Dim angleO As Double = p2.Y - p1.Y
    Dim Angle As Double
    If Not angleA = 0 Then Angle = Math.Atan(angleO / angleA)

    If angleA < 0 AndAlso angleO > 0 Then
      Return Angle + Math.PI
    ElseIf angleA < 0 AndAlso angleO < 0 Then
      Return Angle + Math.PI
    ElseIf angleA > 0 AndAlso angleO < 0 Then
      Return Angle + PI2
    ElseIf angleA > 0 AndAlso angleO > 0 Then
      Return Angle
    ElseIf angleA = 0 AndAlso angleO > 0 Then
      Return Math.PI / 2
    ElseIf angleA = 0 AndAlso angleO < 0 Then
      Return Math.PI + Math.PI / 2
    ElseIf angleO = 0 AndAlso angleA < 0 Then
      Return Math.PI
    End If
  End Function

  ''' <summary>
  ''' Intersection of line g11-g12 with line g21-g22. Ext1/Ext2 True allow the point beyond that
  ''' segment; False demands it within, with 0.01 slack in length. Otherwise a point of
  ''' Double.MaxValue in X, Y and Z comes back. Example: (0,0)-(2,0) and (1,-1)-(1,1) give s = t =
  ''' 0.5 and (1,0).
  ''' </summary>
  Public Function IntersectionVector(ByVal g11 As Point3d, ByVal g12 As Point3d, ByVal g21 As Point3d, ByVal g22 As Point3d, Optional ByVal Ext1 As Boolean = True, Optional ByVal Ext2 As Boolean = False, Optional ByVal GetEndpoints As Boolean = True) As Point3d


    ' 2 Berechnungsgleichungen:  xS = x11 + t * (x12 - x11)
    '                            xS = x21 + s * (x22 - x21)  t,s = Anteile des 1
    ' xS = x11 + t * (x12 - x11) = x21 + s * (x22 - x21)
    '
    ' yS = y11 + t * (y12 - y11) = y21 + s * (y22 - y21)
    ' 
    ' zS = z11 + t * (z12 - z11) = z21 + s * (z22 - z21)
    ' daher : t (y12 - y11) = - s*(y22 - y21)
    '
    '         t * (x12 - x11)   = (y21 - y11+s*(y22-y21)) * (x12-x11)/(y12-y11)
    '         t * (x12 - x11)   = y21 - y11 + s*(y22-y21) * (x12-x11)/(y12-y11)
    '         s * [(x22-x21) - (y22-y21) * (x12-x11) / (y12 - y11)        ] = y21 - y11 + (y12-y11) * (x12-x11)/(y12-y11) 
    '         s =  (y21-y11 + (y12 - y11) * (x12 - x11) / (y12 - y11)) / ((x22 - x21) - (y22 - y21) * (x12 - x11) / (y12 - y11))
    '         s = (y21-y11 + x12-x11) / (x22-x21-y22-y21)
    Dim RVec As Point3d = New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue)
    Dim t, s, sa, ta As Double
    Dim uys As Boolean = False, uxs As Boolean = False
    ' Solving through X needs a first line that is not near-vertical; otherwise uxs switches to
    ' solving through Y.
    If Math.Abs(g12.X - g11.X) > 0.001 Then
      sa = g22.Y - g21.Y - (g12.Y - g11.Y) * ((g22.X - g21.X) / (g12.X - g11.X))
      If sa <> 0 Then
        ta = g11.Y - g21.Y + (g12.Y - g11.Y) * ((g21.X - g11.X) / (g12.X - g11.X))
        s = ta / sa
        t = (g21.X - g11.X) / (g12.X - g11.X) + (g22.X - g21.X) * s / (g12.X - g11.X)
      Else
        uxs = True
      End If
    Else
      uxs = True
    End If
    ' uys marks parallel lines or a first segment with no extent; the result then stays at
    ' Double.MaxValue.
    If uxs AndAlso g12.Y - g11.Y <> 0 Then
      sa = g22.X - g21.X - (g12.X - g11.X) * ((g22.Y - g21.Y) / (g12.Y - g11.Y))
      If sa <> 0 Then
        ta = g11.X - g21.X + (g12.X - g11.X) * ((g21.Y - g11.Y) / (g12.Y - g11.Y))
        s = ta / sa
        t = (g21.Y - g11.Y) / (g12.Y - g11.Y) + (g22.Y - g21.Y) * s / (g12.Y - g11.Y)
      Else
        uys = True
      End If
    ElseIf uxs AndAlso g12.Y - g11.Y = 0 Then
      uys = True
    End If

    Dim xS, yS As Double
    Dim distc1, distc2 As Double
    Dim distatc1, distatc2 As Double
    distc1 = GetDist2d(g12, g11)
    ' t and s are fractions along each segment, so times the length they give the distance from
    ' g11 or g21 for the range test.
    distatc1 = t * distc1
    distc2 = GetDist2d(g22, g21)
    distatc2 = s * distc2
    If ((distatc1 >= -0.01 AndAlso distatc1 <= distc1 + 0.01) OrElse Ext1) AndAlso ((distatc2 >= -0.01 AndAlso distatc2 <= distc2 + 0.01) OrElse Ext2) AndAlso Not uys Then
      '-------------------------------
      '-----Schnittpunkt berechnen----
      xS = g11.X + (g12.X - g11.X) * t
      yS = g11.Y + (g12.Y - g11.Y) * t
      RVec = New Point3d(xS, yS, 0)
    End If
    Return RVec
  End Function

  ''' <summary>
  ''' Joins a hole into its outer ring by a bridge between the closest vertices. Both bridge
  ''' vertices appear twice, so 4 outer and 3 inner points give 9. An empty InnerPoly returns the
  ''' same OuterPoly instance.
  ''' </summary>
  Public Function CombinePolys(ByVal OuterPoly As Point3dCollection, ByVal InnerPoly As Point3dCollection) As Point3dCollection
    Dim Dist, MinDist As Double
    MinDist = Double.MaxValue
    Dim MinA, MinI As Integer
    MinA = -1 : MinI = -1
    If InnerPoly.Count > 0 Then
      For a As Integer = 0 To OuterPoly.Count - 1
        For i As Integer = 0 To InnerPoly.Count - 1
          Dist = GetDist2d(OuterPoly(a), InnerPoly(i))
          If Dist < MinDist Then
            MinDist = Dist
            MinA = a
            MinI = i
          End If
        Next
      Next
      Dim Angle1, Angle2, Angle3, Angle4, Angx, Angy, Angx2, Angy2 As Double
      Angle1 = AngleFromXAxis(OuterPoly(MinA), OuterPoly(CountDown(MinA, OuterPoly.Count)))
      Angle2 = AngleFromXAxis(OuterPoly(MinA), OuterPoly(CountUp(MinA, OuterPoly.Count)))
      Angle3 = AngleFromXAxis(InnerPoly(MinI), InnerPoly(CountDown(MinI, InnerPoly.Count)))
      Angle4 = AngleFromXAxis(InnerPoly(MinI), InnerPoly(CountUp(MinI, InnerPoly.Count)))
      Angx = Math.PI - Math.Abs(Math.PI - Math.Abs(Angle1 - Angle3))
      Angy = Math.PI - Math.Abs(Math.PI - Math.Abs(Angle2 - Angle4))
      Angx2 = Math.PI - Math.Abs(Math.PI - Math.Abs(Angle1 - Angle4))
      Angy2 = Math.PI - Math.Abs(Math.PI - Math.Abs(Angle2 - Angle3))
      ' Each difference is taken the short way round, so 0.01 and 2π - 0.01 lie 0.02 apart. When
      ' the neighbour directions match more closely unswapped, the inner ring is reversed and
      ' MinI remapped: 0 of 3 becomes 2, 1 stays 1.
      If Angx + Angy < Angx2 + Angy2 Then
        Dim tpc As Point3dCollection
        tpc = New Point3dCollection
        For i As Integer = InnerPoly.Count - 1 To 0 Step -1
          tpc.Add(InnerPoly(i))
        Next
        MinI = InnerPoly.Count - 1 - MinI
        InnerPoly = tpc
      End If
      Dim NewPoly As Point3dCollection = New Point3dCollection
      For i As Integer = 0 To MinA
        NewPoly.Add(OuterPoly(i))
      Next
      For i As Integer = MinI To InnerPoly.Count - 1
        NewPoly.Add(InnerPoly(i))
      Next
      For i As Integer = 0 To MinI
        NewPoly.Add(InnerPoly(i))
      Next
      For i As Integer = MinA To OuterPoly.Count - 1
        NewPoly.Add(OuterPoly(i))
      Next
      Return NewPoly
    Else
      Return OuterPoly
    End If
  End Function


  Public Function PointInOnArea(ByVal tPoint As Point3d, ByVal Vertizes As Point3dCollection) As Boolean
    ' prüft ob Punkt innerhalb oder auf der Umrandung liegt
    Return PointInArea(tPoint, Vertizes) OrElse PointOnArea(Vertizes, tPoint)
  End Function

  ''' <summary>
  ''' A vertex on the border counts as outside. The last entry is skipped, as in a list closed by
  ''' repeating its first vertex.
  ''' </summary>
  Public Function IsCompInArea(ByVal OuterArea As Point3dCollection, ByVal InnerArea As Point3dCollection) As Boolean
    ' Checks If all Points of an Room are inside the Area of an other Room and not on its border
    Dim isCmpIn As Boolean = True
    For i As Integer = 0 To InnerArea.Count - 2
      '----
      '----prüfen, ob Punkt im Raum und nicht auf den Raumbegrenzungslinien liegt----
      '---------------------------------------------------------------------------
      If PointInArea(InnerArea(i), OuterArea) AndAlso Not PointOnArea(OuterArea, InnerArea(i)) Then
      Else
        isCmpIn = False
        Exit For
      End If
      '-------------------------------------------------------------------------------
    Next
    Return isCmpIn
  End Function


  ''' <summary>
  ''' Sums the angle steps seen from tPoint to each vertex, including back to the first; each step
  ''' is brought into -π &lt; step ≤ π.
  ''' </summary>
  Public Function PointInArea(ByVal tPoint As Point3d, ByVal Vertizes As Point3dCollection) As Boolean
    ' Prüfen ob Punkt innerhalb Polygon (Raum) liegt
    ' 1. vorbereitung, beschreiben punkt und erzeugen winkel zu room punkt
    If Vertizes Is Nothing OrElse Vertizes.Count < 3 Then Return False
    Dim vasum As Double = 0 'die summe der Winkel zu den Raum punkten
    Dim va, vb, vc As Double ' in va sind die winkel vom raum punkten.
    va = AngleFromXAxis(tPoint, Vertizes(0)) 'Winkel zu den Punkten, kann pos und neg sein 
    vb = va                                  ' kann eigentl fallen gelassen werden
    Dim v1 As Double
    For i As Integer = 0 To Vertizes.Count - 2                              ' nun die Polywinkel abfragen
      v1 = vb                                                               'letzter punkt
      vb = AngleFromXAxis(tPoint, Vertizes(i + 1))                          'winkel zum aktuellen punkte
      vc = vb - v1 ' Winkel Dif!                                            'filtern >180°
      If vc <= PINeg Then 'fuer die negativen :)
        vc += PI2
      ElseIf vc > Math.PI Then ' fuer die positiven :) 
        vc += PI2Neg
      End If
      'vc = differenz von v1 - vb
      vasum += vc
    Next
    vc = va - vb  ' erster Wink - letzter = letztes Polygonesegment 
    'filtern >180°
    If vc <= PINeg Then 'fuer die negativen :)
      vc += PI2
    ElseIf vc > Math.PI Then ' fuer die positiven :) 
      vc -= PI2
    End If
    vasum += vc  ' vasum ist die summe der winkel
    ' After dividing by π, an inside point sums to 2 or -2 and an outside one to 0; zero must be
    ' caught first, since 0 Mod 2 would pass the inside test.
    vasum /= Math.PI

    ' PointInArea Tolarenz
    If Math.Abs(vasum) < 0.0001 Then
      ' punkt liegt auf linie
      Return False
    ElseIf Math.Abs(Math.Round(vasum, 6)) Mod 2.0 < 0.0001 Then
      ' innerhalb polygon
      Return True
    Else
      ' außerhalb polygon
      Return False
    End If
  End Function

  ''' <summary>
  ''' Only edges between consecutive entries are tested; the closing edge counts only if the list
  ''' repeats its first vertex at the end.
  ''' </summary>
  Public Function PointOnArea(ByRef tArea As Point3dCollection, ByRef tPnt As Point3d) As Boolean
    'Prüft ob sich ein Punkt auf den Umrandungslinien eines Raumes liegt
    Dim tSPnt, tEPnt As Point3d
    Dim IsOn As Boolean = False
    For a As Integer = 0 To tArea.Count - 2
      tSPnt = tArea(a)
      tEPnt = tArea(a + 1)
      If CmpVal(NormalDist(tSPnt, tEPnt, tPnt, New Point3d), 0.0) Then
        IsOn = True
        Exit For
      End If
    Next
    Return IsOn
  End Function

  ''' <summary>
  ''' Distance from Pnt to its perpendicular foot on segment gp1-gp2, given back in vPoint. Returns
  ''' -1 when the foot lies outside the segment; vPoint is then the origin.
  ''' </summary>
  Public Function NormalDist(ByRef gp1 As Point3d, ByRef gp2 As Point3d, ByRef Pnt As Point3d, ByRef vPoint As Point3d) As Double
    Dim w As Double = AngleFromXAxis(gp1, gp2) + (Math.PI / 2)
    Dim p2 As Point3d = Polarpoint(Pnt, w, 1)
    vPoint = IntersectionVector(Pnt, p2, gp1, gp2, True, False, False)
    If PointOnLine(gp1, gp2, vPoint) Then
      Return GetDist2d(Pnt, vPoint)
    Else
      vPoint = Nothing
      Return -1
    End If
  End Function

  ''' <summary>
  ''' Point at distance d from P in direction w radians: (0,0), w 0, d 1 gives (1,0).
  ''' </summary>
  Public Function Polarpoint(ByVal P As Point3d, ByVal w As Double, ByVal d As Double) As Point3d
    Return New Point3d(P.X + (Math.Cos(w) * d), P.Y + (Math.Sin(w) * d), 0)
  End Function

  ''' <summary>
  ''' Inside the segment's XY box widened by MathTolerance, slopes equal within MathTolerance count
  ''' as on the line: (0,0)-(10,5) has 0.5, and (4, 2.003) has 0.50075.
  ''' </summary>
  Public Function PointOnLine(ByVal g1 As Point3d, ByVal g2 As Point3d, ByVal Pnt As Point3d) As Boolean
    ' überprüfung ob Punkt auf linie liegt
    ' Einschränkung auf X und Y bereich der Geraden
    Dim IsOn As Boolean = False
    If CmpBE(g1.X, g2.X, Pnt.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
      'vergleich der ermittelten Geradensteigungen(Differenzial)
      Dim D1_Y As Double = (g2.Y - g1.Y) / (g2.X - g1.X)
      Dim D2_Y As Double = (Pnt.Y - g1.Y) / (Pnt.X - g1.X)
      ' A vertical segment divides by zero; both slopes infinite counts as a match.
      If CmpVal(D1_Y, D2_Y) OrElse (Double.IsInfinity(D1_Y) AndAlso Double.IsInfinity(D2_Y)) Then
        IsOn = True
      ElseIf CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
        IsOn = True
      ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
        IsOn = True
      Else
        IsOn = CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt)
      End If
    End If
    Return IsOn
  End Function


  ''' <summary>
  ''' Strict open interval: with MathTolerance 0.01, 1.005 matches 1.0, 1.02 does not.
  ''' </summary>
  Public Function CmpVal(ByVal Val1 As Double, ByVal Val2 As Double) As Boolean
    ' vergleich mit tolleranzwerbereich
    Return (Val1 > Val2 - MathTolerance AndAlso Val1 < Val2 + MathTolerance)
  End Function


  ''' <summary>
  ''' Bounds may come in either order; both ends are widened by MathTolerance and compared strictly.
  ''' </summary>
  Public Function CmpBE(ByVal Val1 As Double, ByVal Val2 As Double, ByVal CheckVal As Double) As Boolean
    ' prüft ob Zahl größer oder gleich Val1 und kleiner oder gleich Val2 ist
    Dim IsIn As Boolean = False
    If Val1 < Val2 Then
      If CheckVal > Val1 - MathTolerance AndAlso CheckVal < Val2 + MathTolerance Then
        IsIn = True
      End If
    Else
      If CheckVal < Val1 + MathTolerance AndAlso CheckVal > Val2 - MathTolerance Then
        IsIn = True
      End If
    End If
    Return IsIn
  End Function

  ''' <summary>
  ''' Compares only X and Y; Z is ignored.
  ''' </summary>
  Public Function CmpPoint(ByVal Pnt1 As Point3d, ByVal Pnt2 As Point3d) As Boolean
    Return GetDist2d(Pnt1, Pnt2) < MathTolerance
  End Function

  ''' <summary>
  ''' Wraps an index around a closed ring: CountUp(3, 4) = 0, CountDown(0, 4) = 3.
  ''' </summary>
  Public Function CountUp(ByVal val As Integer, ByVal colCnt As Integer) As Integer
    val += 1
    If val >= colCnt Then val = 0
    Return val
  End Function

  Public Function CountDown(ByVal val As Integer, ByVal colCnt As Integer) As Integer
    val -= 1
    If val <= -1 Then val = colCnt - 1
    Return val
  End Function


  ''' <summary>
  ''' Rotates Varpoint counterclockwise by Angle radians about FixPoint; FixPoint (1,1), Varpoint
  ''' (2,1), π/2 give (1,2).
  ''' </summary>
  Public Function RotateVector(ByVal FixPoint As Point3d, ByVal Varpoint As Point3d, ByVal Angle As Double) As Point3d
    Dim RVec As Point3d
    Dim tv As Point3d = New Point3d(Varpoint.X - FixPoint.X, Varpoint.Y - FixPoint.Y, 0)
    Try
      Dim x As Double = tv.X
      Dim y As Double = tv.Y
      Dim tx As Double = (x * Math.Cos(Angle)) - (y * Math.Sin(Angle))
      Dim ty As Double = (x * Math.Sin(Angle)) + (y * Math.Cos(Angle))
      tx += FixPoint.X
      ty += FixPoint.Y
      RVec = New Point3d(tx, ty, 0)
    Catch ex As System.Exception

    End Try
    Return RVec
  End Function
#End Region


End Module
