Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Public Class TemplateTests
  <Fact> Sub TakesWhatTheDrawingLacksFromTheTemplate()
    ' Console.Out is redirected to capture the messages written by the import calls, and it is
    ' restored before the asserts run.
    Dim doc = OpenDrawing("textstyles"), out As New IO.StringWriter, old = Console.Out
    Console.SetOut(out)
    Using ta = doc.Database.TransactionManager.StartTransaction
      ' The block is loaded into the drawing and must then be found in the block table under the
      ' same name, with its three attribute tags in order.
      Dim blockId = CBoxToolsCAD.getBlockDefByBlockName("AR_RA_RAUMBLOCK", True, True, doc.Database, ta)
      Dim styleId = CBoxToolsCAD.importSymbTableFromTemplate("CBox-Arial", "TextStyleTableID", doc.Database, ta, MsgTypes.Error)
      ' A name absent from the template gives ObjectId.Null, and the name is written to the
      ' captured output.
      Dim noneId = CBoxToolsCAD.importSymbTableFromTemplate("Nowhere", "TextStyleTableID", doc.Database, ta, MsgTypes.Error)
      ta.Commit()
      Console.SetOut(old)
      Dim block As BlockTableRecord = Read(blockId)
      Assert.Equal(blockId, CType(Read(doc.Database.BlockTableId), BlockTable)("AR_RA_RAUMBLOCK"))
      Assert.Equal({"R-NAME", "R-FLAECHE", "R-UMFANG"}, From id As ObjectId In block Let a = TryCast(Read(id), AttributeDefinition) Where a IsNot Nothing Select a.Tag)
      Assert.Equal("CBox-Arial", CType(Read(styleId), TextStyleTableRecord).Name)
      Assert.Equal(ObjectId.Null, noneId)
      Assert.Contains("Nowhere", out.ToString)
    End Using
  End Sub
End Class
