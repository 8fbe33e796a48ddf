' Stand-in for the host (AutoCAD): its drawing files. A drawing is plain text, one object a line:
' a kind, then "key=value" fields, all split by "|"; numbers in the invariant culture; "#" starts a
' comment line. Att and Dyn lines belong to the Insert or Block above them, Ring lines to the
' Space above, MVAtt lines to the MVBlock above; entities between "Block" and "End" belong to that
' block, all others to model space. See README.md for an example.
Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.Aec.PropertyData.DatabaseServices

Namespace Autodesk.AutoCAD.DatabaseServices

  Friend Module DrawingFile
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Private Function N(d As Double) As String
      Return d.ToString("R", Inv)
    End Function

    Private Function P(pt As Point3d) As String
      Return N(pt.X) & "," & N(pt.Y) & "," & N(pt.Z)
    End Function

    Private Function V(o As Object) As String
      Return If(TypeOf o Is Double, N(CDbl(o)), CStr(o))
    End Function

    Private Function Nums(s As String) As Double()
      Return s.Split(","c).Select(Function(x) Double.Parse(x, Inv)).ToArray
    End Function

    Private Function Pt(s As String) As Point3d
      Dim d = Nums(s)
      Return New Point3d(d(0), d(1), If(d.Length > 2, d(2), 0))
    End Function

    ''' <summary>A number where the text is one, else the text.</summary>
    Private Function Val(s As String) As Object
      Dim d As Double
      If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d
      Return s
    End Function

    Private Function Name(id As ObjectId) As String
      Return If(id.IsValid, CType(id.Obj, SymbolTableRecord).Name, "Standard")
    End Function

    Private Function Rec(Of T As {SymbolTableRecord, New})(table As SymbolTable, recordName As String) As ObjectId
      If Not table.Has(recordName) Then table.Add(New T With {.Name = recordName})
      Return table(recordName)
    End Function

    Private Function Style(Of T As {DictionaryRecord, New})(db As Database, styleName As String) As ObjectId
      Dim s As DBObject = db.Objects.OfType(Of T).FirstOrDefault(Function(x) x.Name = styleName)
      Return db.Register(If(s, New T With {.Name = styleName}))
    End Function

    Public Function Write(db As Database) As String()
      Dim out As New List(Of String)
      For Each r In db.Layers.Records.Live
        ' Only a layer's name and lock state are written and read back, so colour, linetype and
        ' on, off or frozen state are lost, unlike a DWG file, which keeps every layer property.
        out.Add("Layer | name=" & r.Name & If(CType(r, LayerTableRecord).IsLocked, " | locked=1", ""))
      Next
      For Each r In db.Styles.Records.Live
        out.Add("TextStyle | name=" & r.Name)
      Next
      Dim ms = CType(db.Blocks.Find(BlockTableRecord.ModelSpace), BlockTableRecord)
      Dim anchored = ms.Entities.OfType(Of MultiViewBlockReference).Where(Function(m) m.AnchorId.IsValid AndAlso Not m.IsErased).
        Select(Function(m) CType(m.AnchorId.Obj, AnchorExtendedTagToEntity).ReferencedEntityId.Obj).ToList
      For Each b In db.Blocks.Records.OfType(Of BlockTableRecord).Live.Where(Function(x) x IsNot ms)
        out.Add("Block | name=" & b.Name)
        For Each d In b.DynDefs
          out.Add("Dyn | name=" & d.Name & " | value=" & V(d.Value) & " | allowed=" & String.Join(";", d.Allowed.Select(AddressOf V)))
        Next
        WriteEntities(b, anchored, out)
        out.Add("End")
      Next
      WriteEntities(ms, anchored, out)
      Return out.ToArray
    End Function

    Private Sub WriteEntities(block As BlockTableRecord, anchored As List(Of DBObject), out As List(Of String))
      For Each e In block.Entities.Live
        Dim psets = PropertyDataServices.GetPropertySets(e)
        Dim line As String
        Dim subs As New List(Of String)
        Select Case True
          Case TypeOf e Is Line
            Dim l = CType(e, Line)
            line = "Line | from=" & P(l.StartPoint) & " | to=" & P(l.EndPoint)
          Case TypeOf e Is Polyline
            Dim pl = CType(e, Polyline)
            ' Each vertex is stored as x, y and bulge only, so widths are not kept, unlike a DWG
            ' polyline.
            line = "Polyline | closed=" & If(pl.Closed, 1, 0) & " | pts=" & String.Join(";", Enumerable.Range(0, pl.NumberOfVertices).
              Select(Function(i) N(pl.GetPoint3dAt(i).X) & "," & N(pl.GetPoint3dAt(i).Y) & "," & N(pl.GetBulgeAt(i))))
          Case TypeOf e Is AttributeDefinition
            Dim a = CType(e, AttributeDefinition)
            line = "AttDef | tag=" & a.Tag & " | text=" & a.TextString & " | style=" & Name(a.TextStyleId) & " | at=" & P(a.Position)
          Case TypeOf e Is DBText
            Dim t = CType(e, DBText)
            line = "Text | text=" & t.TextString & " | style=" & Name(t.TextStyleId) & " | at=" & P(t.Position)
          Case TypeOf e Is MText
            Dim t = CType(e, MText)
            line = "MText | text=" & t.Contents & " | style=" & Name(t.TextStyleId) & " | at=" & P(t.Location)
          Case TypeOf e Is BlockReference
            Dim br = CType(e, BlockReference)
            Dim s = br.ScaleFactors
            line = "Insert | block=" & Name(br.BlockTableRecord) & " | at=" & P(br.Position) & " | rot=" & N(br.Rotation) & " | scale=" & N(s.X) & "," & N(s.Y) & "," & N(s.Z)
            For Each a In br.AttributeCollection.Items.Live
              subs.Add("Att | tag=" & a.Tag & " | text=" & a.TextString & " | style=" & Name(a.TextStyleId) & " | at=" & P(a.Position))
            Next
            For Each kv In br.DynValues
              subs.Add("Dyn | name=" & kv.Key & " | value=" & V(kv.Value))
            Next
          Case TypeOf e Is Opening
            Dim o = CType(e, Opening)
            line = If(TypeOf o Is Door, "Door", "Window") & " | style=" & CType(o.StyleId.Obj, DictionaryRecord).Name & " | from=" & P(o.StartPoint) & " | to=" & P(o.EndPoint) &
              " | width=" & N(o.Width) & " | height=" & N(o.Height)
          Case TypeOf e Is Space
            Dim sp = CType(e, Space)
            line = "Space | at=" & P(sp.Position) & " | rot=" & N(sp.Angle)
            For Each r In sp.BaseProfile.Rings
              subs.Add("Ring | pts=" & String.Join(";", r.Segments.Select(Function(g) N(g.StartPoint.X) & "," & N(g.StartPoint.Y) & "," & N(g.Bulge))))
            Next
          Case TypeOf e Is MultiViewBlockReference
            Dim mv = CType(e, MultiViewBlockReference)
            line = "MVBlock | def=" & CType(mv.StyleId.Obj, DictionaryRecord).Name & " | at=" & P(mv.StartPoint) & " | rot=" & N(mv.Rotation)
            Dim target = If(mv.AnchorId.IsValid, CType(mv.AnchorId.Obj, AnchorExtendedTagToEntity).ReferencedEntityId.Obj, Nothing)
            If target IsNot Nothing AndAlso Not target.IsErased Then line &= " | anchor=" & target.Handle
            For vi = 0 To mv.ViewInstances.Count - 1
              For Each a In mv.ViewInstances(vi).AttributeReferences
                Dim s = "MVAtt | view=" & vi
                If a.MText IsNot Nothing Then s &= " | mtext=" & a.MText.Contents & " | mstyle=" & Name(a.MText.TextStyleId)
                If a.Attribute IsNot Nothing Then s &= " | att=" & a.Attribute.TextString & " | astyle=" & Name(a.Attribute.TextStyleId)
                subs.Add(s)
              Next
            Next
          ' Entities of a kind with no case here are left out of the written lines, so they are
          ' lost on a write and read, unlike a saved DWG, which keeps every object.
          Case Else
            Continue For
        End Select
        ' The handle is written only for entities that a property set or an anchor refers to, and
        ' Read uses it just as a key in ids and never sets a handle from it, unlike a DWG, which
        ' keeps each object's handle.
        If psets.Count > 0 OrElse anchored.Contains(e) Then line &= " | id=" & e.Handle
        out.Add(line & " | layer=" & Name(e.LayerId))
        out.AddRange(subs)
        For Each id In psets
          Dim ps = CType(id.Obj, PropertySet)
          out.Add("PropertySet | owner=" & e.Handle & " | set=" & ps.SetName &
                  String.Concat(ps.Names.Select(Function(k, i) " | " & k & "=" & V(ps.Values(i)))))
        Next
      Next
    End Sub

    ''' <summary>Replaces the content of db by the drawing in lines.</summary>
    Public Sub Read(db As Database, lines As IEnumerable(Of String))
      db.Clear()
      Dim ms = CType(db.Blocks.Find(BlockTableRecord.ModelSpace), BlockTableRecord)
      Dim owner = ms
      Dim last As Object = Nothing
      Dim ids As New Dictionary(Of String, DBObject)
      Dim later As New List(Of Action)
      For Each raw In lines
        Dim text = raw.Trim
        If text = "" OrElse text.StartsWith("#") Then Continue For
        Dim parts = text.Split("|"c)
        Dim kind = parts(0).Trim
        Dim f As New Dictionary(Of String, String)
        For Each part In parts.Skip(1)
          Dim k = part.IndexOf("="c)
          If k < 0 Then Throw New IO.InvalidDataException("no '=' in: " & text)
          f(part.Substring(0, k).Trim) = part.Substring(k + 1).Trim
        Next
        Dim fld = Function(key As String, dflt As String) If(f.ContainsKey(key), f(key), dflt)
        Dim styleOf = Function(key As String) Rec(Of TextStyleTableRecord)(db.Styles, fld(key, "Standard"))
        Dim e As Entity = Nothing
        Select Case kind
          Case "Layer"
            CType(Rec(Of LayerTableRecord)(db.Layers, f("name")).Obj, LayerTableRecord).IsLocked = fld("locked", "0") = "1"
          Case "TextStyle"
            Rec(Of TextStyleTableRecord)(db.Styles, f("name"))
          Case "Block"
            owner = CType(Rec(Of BlockTableRecord)(db.Blocks, f("name")).Obj, BlockTableRecord)
            last = owner
          Case "End"
            owner = ms
          Case "Dyn"
            If TypeOf last Is BlockTableRecord Then
              CType(last, BlockTableRecord).DynDefs.Add(New DynamicBlockReferenceProperty With {.Name = f("name"), .Initial = Val(f("value")),
                .Allowed = fld("allowed", "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Val).ToArray})
            Else
              CType(last, BlockReference).DynValues(f("name")) = Val(f("value"))
            End If
          Case "Line"
            e = New Line(Pt(f("from")), Pt(f("to")))
          Case "Polyline"
            Dim pl As New Polyline With {.Closed = fld("closed", "0") = "1"}
            For Each vx In f("pts").Split(";"c)
              Dim d = Nums(vx)
              pl.AddVertexAt(pl.NumberOfVertices, New Point2d(d(0), d(1)), If(d.Length > 2, d(2), 0), 0, 0)
            Next
            e = pl
          Case "Text"
            e = New DBText With {.TextString = fld("text", ""), .TextStyleId = styleOf("style"), .Position = Pt(fld("at", "0,0"))}
          Case "MText"
            e = New MText With {.Contents = fld("text", ""), .TextStyleId = styleOf("style"), .Location = Pt(fld("at", "0,0"))}
          Case "AttDef"
            e = New AttributeDefinition With {.Tag = f("tag"), .TextString = fld("text", ""), .TextStyleId = styleOf("style"), .Position = Pt(fld("at", "0,0"))}
          Case "Insert"
            Dim s = Nums(fld("scale", "1,1,1"))
            e = New BlockReference(Pt(fld("at", "0,0")), Rec(Of BlockTableRecord)(db.Blocks, f("block"))) With {
              .Rotation = Double.Parse(fld("rot", "0"), Inv), .ScaleFactors = New Scale3d(s(0), s(1), s(2))}
          Case "Att"
            CType(last, BlockReference).AttributeCollection.AppendAttribute(
              New AttributeReference With {.Tag = f("tag"), .TextString = fld("text", ""), .TextStyleId = styleOf("style"), .Position = Pt(fld("at", "0,0"))})
          Case "Door", "Window"
            Dim o As Opening = If(kind = "Door", New Door, CType(New Window, Opening))
            o.StyleId = If(kind = "Door", Style(Of DoorStyle)(db, f("style")), Style(Of WindowStyle)(db, f("style")))
            o.StartPoint = Pt(f("from"))
            o.EndPoint = Pt(f("to"))
            o.Width = Double.Parse(f("width"), Inv)
            o.Height = Double.Parse(fld("height", "0"), Inv)
            e = o
          Case "Space"
            e = New Space With {.Position = Pt(fld("at", "0,0")), .Angle = Double.Parse(fld("rot", "0"), Inv)}
          Case "Ring"
            Dim vs = f("pts").Split(";"c).Select(AddressOf Nums).ToList
            CType(last, Space).BaseProfile.Rings.Add(Aec.Geometry.Ring.FromVertices(
              vs.Select(Function(d) New Point2d(d(0), d(1))).ToList, vs.Select(Function(d) If(d.Length > 2, d(2), 0)).ToList))
          Case "MVBlock"
            Dim mv As New MultiViewBlockReference With {.StyleId = Style(Of MultiViewBlockDefinition)(db, f("def")),
              .StartPoint = Pt(fld("at", "0,0")), .Rotation = Double.Parse(fld("rot", "0"), Inv)}
            If f.ContainsKey("anchor") Then
              Dim target = f("anchor")
              later.Add(Sub() mv.AnchorId = db.Register(New AnchorExtendedTagToEntity With {.ReferencedEntityId = ids(target).Id}))
            End If
            e = mv
          Case "MVAtt"
            Dim mv = CType(last, MultiViewBlockReference)
            Dim vi = Integer.Parse(fld("view", "0"))
            While mv.ViewInstances.Count <= vi
              mv.ViewInstances.Add(New MultiViewBlockViewInstance)
            End While
            Dim a As New MultiViewBlockAttributeReference
            If f.ContainsKey("mtext") Then a.MText = New MText With {.Contents = f("mtext"), .TextStyleId = styleOf("mstyle")}
            If f.ContainsKey("att") Then a.Attribute = New AttributeReference With {.TextString = f("att"), .TextStyleId = styleOf("astyle")}
            mv.ViewInstances(vi).AttributeReferences.Add(a)
          Case "PropertySet"
            Dim ps As New PropertySet With {.SetName = fld("set", "")}
            For Each kv In f.Where(Function(x) x.Key <> "owner" AndAlso x.Key <> "set")
              ps.Names.Add(kv.Key)
              ps.Values.Add(Val(kv.Value))
            Next
            Dim target = f("owner")
            later.Add(Sub() ids(target).PropertySets.Add(db.Register(ps)))
          Case Else
            Throw New IO.InvalidDataException("unknown kind of object: " & text)
        End Select
        If e IsNot Nothing Then
          e.LayerId = Rec(Of LayerTableRecord)(db.Layers, fld("layer", "0"))
          owner.AppendEntity(e)
          If f.ContainsKey("id") Then ids(f("id")) = e
          last = e
        End If
      Next
      later.ForEach(Sub(a) a())
    End Sub
  End Module

End Namespace
