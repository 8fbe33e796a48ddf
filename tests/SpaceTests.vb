Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Aec.DatabaseServices

Public Class SpaceTests
  Private Shared Function Item(Optional gen As Boolean = True, Optional block As String = "AR_RA_RAUMBLOCK") As AcScriptObjects_CADDIV_ArchitectureSpace_To_CAD
    ' Val2Att pairs a space property with an attribute tag by "|" and separates the pairs by ";".
    Return New AcScriptObjects_CADDIV_ArchitectureSpace_To_CAD With {.Val2Att = "Name|R-NAME;Area|R-FLAECHE;Perimeter|R-UMFANG", .GenBlockFromMVBlock = gen, .BlockName = block}
  End Function

  Private Shared Function Label(br As BlockReference) As String
    ' The invariant culture keeps "." as the decimal separator; the position is rounded to three
    ' decimals and the rotation to two.
    Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} ({1:0.###},{2:0.###}) {3:0.##} {4}", CType(Read(br.LayerId), SymbolTableRecord).Name,
      br.Position.X, br.Position.Y, br.Rotation, String.Join(";", Atts(br).Select(Function(a) a.Key & "=" & a.Value)))
  End Function

  ''' <summary>Each ring as a closed polyline in world coordinates: a vertex at each segment start with
  ''' the bulge of that segment.</summary>
  Private Shared Sub AssertRingPolylines(doc As Autodesk.AutoCAD.ApplicationServices.Document)
    Dim polys = ModelSpace(doc).OfType(Of Polyline).ToList
    ' The second ring has six vertices, so its bulges are read at indices 0 to 5 below.
    Assert.Equal({"(10,20) (10,25) (6,25) (6,20)", "(30,0) (40,0) (40,2) (32,2) (32,10) (30,10)"}, polys.Select(AddressOf Vertices))
    ' Only index 1 is an arc: the segment from (40,0) to (40,2) has bulge 0.5.
    Assert.Equal({0, 0.5, 0, 0, 0, 0}, Enumerable.Range(0, 6).Select(Function(i) polys(1).GetBulgeAt(i)))
    Assert.True(polys.All(Function(p) p.Closed AndAlso CType(Read(p.LayerId), SymbolTableRecord).Name = "ARRARAID-G-------0--"))
  End Sub

  <Fact> Sub ReplacesRaumTagsByTheRoomLabel()
    Dim doc = OpenDrawing("rooms"), out As String = Nothing
    ' On failure, the run's output is shown as the assertion message.
    Assert.True(Run(Item(), doc, out), out)
    AssertRingPolylines(doc)
    Dim labels = ModelSpace(doc).OfType(Of BlockReference).ToList
    ' With block generation on, each label takes the position and rotation of the replaced tag,
    ' and its values are formatted with units (23.456 becomes 23.46m2). The Flur has no area, so
    ' its area value stays empty.
    Assert.Equal({"ARRAEINF-B-------0-- (8,22) 0.25 R-NAME=Büro;R-FLAECHE=23.46m2;R-UMFANG=20.20m", "ARRAEINF-B-------0-- (31,1) 0 R-NAME=Flur;R-FLAECHE=;R-UMFANG=40.00m"},
                 labels.Select(AddressOf Label))
    Dim d = Dyn(labels(0))
    ' The first label's dynamic offset, Position2, is set from the tag.
    Assert.Equal({-0.4, -0.16}, {d("Position2 X"), d("Position2 Y")})
    ' The visibility property must hold the third allowed value of the last dynamic property.
    Assert.Equal(labels(0).DynamicBlockReferencePropertyCollection.Cast(Of DynamicBlockReferenceProperty).Last.GetAllowedValues()(2), d("Sichtbarkeit"))
    ' the tag of another definition and the one anchored to nothing are left
    Assert.Equal({"TUERNUMMER", "RAUM"}, ModelSpace(doc).OfType(Of MultiViewBlockReference).Select(Function(m) CType(Read(m.StyleId), MultiViewBlockDefinition).Name))
  End Sub

  <Fact> Sub LabelsEachSpaceInsideItWithoutTags()
    Dim doc = OpenDrawing("rooms"), out As String = Nothing
    Assert.True(Run(Item(gen:=False), doc, out), out)
    AssertRingPolylines(doc)
    ' Without block generation, all four tags are kept.
    Assert.Equal(4, ModelSpace(doc).OfType(Of MultiViewBlockReference).Count)
    Dim labels = ModelSpace(doc).OfType(Of BlockReference).ToList
    ' Here the labels sit inside each space at rotation 0 and carry raw, unformatted values:
    ' 23.456 and 20.2.
    Assert.Equal({"ARRAEINF-B-------0-- (8,22.5) 0 R-NAME=Büro;R-FLAECHE=23.456;R-UMFANG=20.2", "ARRAEINF-B-------0-- (35,1) 0 R-NAME=Flur;R-FLAECHE=;R-UMFANG=40"},
                 labels.Select(AddressOf Label))
  End Sub

  <Fact> Sub MissingLabelBlockKeepsRaumTags()
    Dim doc = OpenDrawing("rooms"), out As String = Nothing
    Assert.True(Run(Item(block:="NOPE"), doc, out), out)
    AssertRingPolylines(doc)
    ' When the block definition is missing, the rings are still drawn, a message names the block,
    ' no label is inserted and the tags stay.
    Assert.Contains("Blockdefinition nicht verfügbar(NOPE)", out)
    Assert.Empty(ModelSpace(doc).OfType(Of BlockReference))
    Assert.Equal(4, ModelSpace(doc).OfType(Of MultiViewBlockReference).Count)
  End Sub
End Class
