Imports Autodesk.AutoCAD.DatabaseServices
Imports AECArch = Autodesk.Aec.Arch.DatabaseServices

Public Class OpeningTests
  Private Shared Function Label(br As BlockReference) As String
    Dim d = Dyn(br)
    ' One string per reference: block name, layer, position to three decimals, its attributes as
    ' tag=value, then the dynamic properties Winkel and Umkehrstatus; indexing d throws
    ' KeyNotFoundException if the block lacks either.
    Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} ({2:0.###},{3:0.###}) {4} Winkel={5:0.###} Umkehr={6}", Named(br.BlockTableRecord), Named(br.LayerId),
      br.Position.X, br.Position.Y, String.Join(";", Atts(br).Select(Function(a) a.Key & "=" & a.Value)), d("Winkel"), d("Umkehrstatus"))
  End Function

  Private Shared Function Named(id As ObjectId) As String
    Return CType(Read(id), SymbolTableRecord).Name
  End Function

  <Fact> Sub ConvertsEveryDoorAndWindow()
    Dim doc = OpenDrawing("openings"), out As String = Nothing
    ' The captured command line output is the assert message, so a failed run shows what it
    ' reported.
    Assert.True(Run(New AcScriptObjects_CADDIV_ArchitectureOpening_To_CAD, doc, out), out)
    Dim ents = ModelSpace(doc)
    Assert.Equal(2, ents.OfType(Of AECArch.Door).Count)
    Assert.Equal(2, ents.OfType(Of AECArch.Window).Count)
    Dim polys = ents.OfType(Of Polyline).ToList
    ' Each outline is a closed rectangle 0.2 deep around its opening's span, e.g. the first spans
    ' x 0..1 at y ±0.1 and the second x 9.9..10.1 for y 0..1.
    Assert.Equal({"(0,0.1) (1,0.1) (1,-0.1) (0,-0.1)", "(9.9,0) (9.9,1) (10.1,1) (10.1,0)", "(20,0.1) (22,0.1) (22,-0.1) (20,-0.1)", "(29.9,0) (29.9,1) (30.1,1) (30.1,0)"},
                 polys.Select(AddressOf Vertices))
    Assert.True(polys.All(Function(p) p.Closed))
    ' The doors come first, as the next test shows: with the door block missing only the two AR_OF
    ' labels remain, so the AR_OT blocks and the first two layers belong to the doors.
    Assert.Equal({"AROTOEFF-G-------0-", "AROTOEFF-G-------0-", "AROFOEFF-G-------0-", "AROFOEFF-G-------0-"}, polys.Select(Function(p) Named(p.LayerId)))
    ' Winkel 4.712 is 3π/2 rounded to three decimals, the angle of the two openings that run along
    ' Y at x = 10 and x = 30; an empty attribute shows as TAG= with nothing after it.
    Assert.Equal({
      "AR_OT_TEXT-LINKS AROTEINF-B-------0-- (0.5,0) T-BKL=Holztür;DIM_BREITE=101;DIM_HOEHE=210;PRODUKT=Holz;O_STURZUNTERKANTE=226 Winkel=0 Umkehr=0",
      "AR_OT_TEXT-LINKS AROTEINF-B-------0-- (10,0.5) T-BKL=Stahltür;DIM_BREITE=90;DIM_HOEHE=200;PRODUKT=;O_STURZUNTERKANTE= Winkel=4.712 Umkehr=1",
      "AR_OF_TEXT-LINKS AROFEINF-B-------0-- (21,0) T-BKL=Fenster;DIM_BREITE=250;DIM_HOEHE=120;PRODUKT=;O_STURZUNTERKANTE=230 Winkel=0 Umkehr=1",
      "AR_OF_TEXT-LINKS AROFEINF-B-------0-- (30,0.5) T-BKL=Fenster;DIM_BREITE=100;DIM_HOEHE=150;PRODUKT=;O_STURZUNTERKANTE= Winkel=4.712 Umkehr=0"},
      ents.OfType(Of BlockReference).Select(AddressOf Label))
    ' the given line, and of each opening its span and the line of its nested block
    Assert.Equal(9, ents.OfType(Of Line).Count)
  End Sub

  <Fact> Sub DoorsKeepOutlinesWithoutLabelWhenTheirBlockIsMissing()
    Dim doc = OpenDrawing("openings"), out As String = Nothing
    ' A missing door block is reported but does not fail the run: all four outlines stay and only
    ' the two window labels are placed.
    Assert.True(Run(New AcScriptObjects_CADDIV_ArchitectureOpening_To_CAD With {.doorBlockName = "NOPE"}, doc, out), out)
    Dim ents = ModelSpace(doc)
    Assert.Contains("Block nicht gefunden: NOPE", out)
    Assert.Equal(4, ents.OfType(Of Polyline).Count)
    Assert.Equal({"AR_OF_TEXT-LINKS", "AR_OF_TEXT-LINKS"}, ents.OfType(Of BlockReference).Select(Function(b) Named(b.BlockTableRecord)))
  End Sub

  <Fact> Sub Val2AttSkipsEntriesWithoutBarAndReadsTheFirstTwoParts()
    Dim doc = OpenDrawing("openings"), out As String = Nothing
    ' By the expected string, STIL's value Holz goes to DIM_BREITE and the third part X is
    ' ignored, HOEHE's 210 goes to PRODUKT, while DIM_HOEHE, having no bar, is skipped and stays
    ' empty, as does the empty entry after the last semicolon.
    Assert.True(Run(New AcScriptObjects_CADDIV_ArchitectureOpening_To_CAD With {.doorVal2Att = "STIL|DIM_BREITE|X;DIM_HOEHE;HOEHE|PRODUKT;"}, doc, out), out)
    Dim first = ModelSpace(doc).OfType(Of BlockReference).First
    Assert.Equal("T-BKL=Holztür;DIM_BREITE=Holz;DIM_HOEHE=;PRODUKT=210;O_STURZUNTERKANTE=", String.Join(";", Atts(first).Select(Function(a) a.Key & "=" & a.Value)))
  End Sub
End Class
