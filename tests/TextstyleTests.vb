Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Aec.DatabaseServices

Public Class TextstyleTests
  ''' <summary>The style of every text object of the drawing, in drawing order.</summary>
  Private Shared Function Styles(doc As Autodesk.AutoCAD.ApplicationServices.Document) As String
    Dim ids As New List(Of ObjectId)
    ' Collection starts with the texts inside the "TAG" block definition; each of its entities is
    ' cast to DBText.
    Dim block As BlockTableRecord = Read(CType(Read(doc.Database.BlockTableId), BlockTable)("TAG"))
    ids.AddRange(From id As ObjectId In block Select CType(Read(id), DBText).TextStyleId)
    For Each e In ModelSpace(doc)
      If TypeOf e Is DBText Then ids.Add(CType(e, DBText).TextStyleId)
      If TypeOf e Is MText Then ids.Add(CType(e, MText).TextStyleId)
      ' Attribute references are read through DBText, the type they derive from.
      If TypeOf e Is BlockReference Then ids.AddRange(From id As ObjectId In CType(e, BlockReference).AttributeCollection Select CType(Read(id), DBText).TextStyleId)
      If TypeOf e Is MultiViewBlockReference Then
        ' Only the first view instance is read; a multiline attribute contributes its MText style,
        ' any other contributes its attribute style.
        For Each a In CType(e, MultiViewBlockReference).ViewInstances(0).AttributeReferences
          ids.Add(If(a.MText IsNot Nothing, a.MText.TextStyleId, a.Attribute.TextStyleId))
        Next
      End If
    Next
    Return String.Join(" ", ids.Select(Function(id) CType(Read(id), SymbolTableRecord).Name))
  End Function

  ''' <summary>
  ''' The baseline has seven texts: six in Standard and one in Second.
  ''' </summary>
  Private Const Before As String = "Standard Standard Standard Standard Standard Standard Second"

  <Fact> Sub ReplacesTheOldStyleEverywhereByOneFromTheTemplate()
    Dim doc = OpenDrawing("textstyles"), out As String = Nothing
    Assert.Equal(Before, Styles(doc))
    ' Every Standard text becomes CBox-ISO, which the drawing does not contain beforehand. Texts
    ' in Second are left alone.
    Assert.True(Run(New AcScriptObjects_ChangeTextstyle_ACA With {.TextstyleNameOLD = "Standard", .TextstyleNameNEW = "CBox-ISO"}, doc, out), out)
    Assert.Equal("CBox-ISO CBox-ISO CBox-ISO CBox-ISO CBox-ISO CBox-ISO Second", Styles(doc))
  End Sub

  <Theory>
  <InlineData("", "CBox-ISO")>
  <InlineData("Standard", "   ")>
  Sub EmptyNameCancels(oldName As String, newName As String)
    Dim doc = OpenDrawing("textstyles"), out As String = Nothing
    ' An empty old name or a whitespace-only new name makes the run return False.
    Assert.False(Run(New AcScriptObjects_ChangeTextstyle_ACA With {.TextstyleNameOLD = oldName, .TextstyleNameNEW = newName}, doc, out))
    Assert.Contains("No textstyle-name defined, function cancelled.", out)
    Assert.Equal(Before, Styles(doc))
    ' A cancelled run does not import the new style from the template either.
    Assert.False(CType(Read(doc.Database.TextStyleTableId), TextStyleTable).Has("CBox-ISO"))
  End Sub

  <Theory>
  <InlineData("Missing", "CBox-ISO")>
  <InlineData("Standard", "Missing")>
  Sub MissingStyleChangesNothing(oldName As String, newName As String)
    Dim doc = OpenDrawing("textstyles"), out As String = Nothing
    ' An unknown old or new style name still lets the run succeed, but no text changes its style.
    Assert.True(Run(New AcScriptObjects_ChangeTextstyle_ACA With {.TextstyleNameOLD = oldName, .TextstyleNameNEW = newName}, doc, out), out)
    Assert.Equal(Before, Styles(doc))
  End Sub
End Class
