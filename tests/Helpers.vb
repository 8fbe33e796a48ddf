Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens the test drawings as the host does and reads back what a run left.</summary>
Module Helpers
  ''' <summary>A copy of tests/data/NAME.dwt, opened as the active document; texts and numbers in English.</summary>
  Function OpenDrawing(name As String) As Document
    Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-US")
    Globalization.CultureInfo.CurrentUICulture = Globalization.CultureInfo.CurrentCulture
    ' The test works on a temp copy so a run never changes the file under data; overwrite must be
    ' True because GetTempFileName has already created the empty file.
    Dim copy = IO.Path.GetTempFileName
    IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name & ".dwt"), copy, True)
    Return Application.DocumentManager.Open(copy, False)
  End Function

  ''' <summary>Runs the item on the document; gives its result and what reached the command line.</summary>
  Function Run(item As CBoxBase, doc As Document, ByRef output As String) As Boolean
    ' Console.Out is swapped to catch what the run prints; the Finally puts the old writer back
    ' even when executeFunction throws, so later output does not land in this buffer.
    Dim w As New IO.StringWriter, old = Console.Out
    Console.SetOut(w)
    Try
      Run = item.executeFunction(doc)
    Finally
      Console.SetOut(old)
    End Try
    ' Reached only after a normal return; if executeFunction throws, the exception passes on and
    ' output stays unassigned.
    output = w.ToString
  End Function

  Function ModelSpace(doc As Document) As List(Of Entity)
    Using ta = doc.Database.TransactionManager.StartTransaction
      ' Opens the block table, then its model space record, both for read; enumerating that record
      ' gives the entity ids.
      Dim ms As BlockTableRecord = ta.GetObject(CType(ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace), OpenMode.ForRead)
      ModelSpace = (From id As ObjectId In ms Select CType(ta.GetObject(id, OpenMode.ForRead), Entity)).ToList
      ta.Commit()
    End Using
  End Function

  Function Read(id As ObjectId) As Object
    ' Uses MdiActiveDocument, so it reads from the document OpenDrawing opened last.
    Using ta = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
      Read = ta.GetObject(id, OpenMode.ForRead)
      ta.Commit()
    End Using
  End Function

  Function Atts(br As BlockReference) As Dictionary(Of String, String)
    ' ToDictionary throws on a repeated tag, so a reference with two attributes of one tag fails
    ' the calling test here.
    Return (From id As ObjectId In br.AttributeCollection Select CType(Read(id), AttributeReference)).ToDictionary(Function(a) a.Tag, Function(a) a.TextString)
  End Function

  Function Dyn(br As BlockReference) As Dictionary(Of String, Object)
    Return br.DynamicBlockReferencePropertyCollection.Cast(Of DynamicBlockReferenceProperty).ToDictionary(Function(p) p.PropertyName, Function(p) p.Value)
  End Function

  Function Vertices(pl As Polyline) As String
    ' Adding 0 after rounding turns -0 into 0, so a Y of -0.0001 prints as (x,0) and not (x,-0).
    Return String.Join(" ", Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.###},{1:0.###})",
      Math.Round(pl.GetPoint3dAt(i).X, 3) + 0, Math.Round(pl.GetPoint3dAt(i).Y, 3) + 0)))
  End Function
End Module
