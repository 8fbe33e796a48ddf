Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.CBox

''' <summary>
''' Does the hosts' part for one script item: opens DRAWING as the active document, creates the item
''' ITEMCLASS, sets each Property=Value as the property grid would, prints how the item presents
''' itself, runs initAssembly and executeFunction, and saves the drawing back to DRAWING.
''' </summary>
Module RunScriptItem
  Function Main(args As String()) As Integer
    If args.Length < 2 Then
      Console.WriteLine("usage: RunScriptItem.exe DRAWING ITEMCLASS [Property=Value ...]")
      Return 2
    End If
    Console.OutputEncoding = New Text.UTF8Encoding(False)
    Dim doc As Document = Application.DocumentManager.Open(args(0), False)
    Dim item = CType(Activator.CreateInstance(GetType(CBoxBase).Assembly.GetType("TORTERIO.CBox." & args(1), True)), CBoxBase)
    For Each setting In args.Skip(2)
      Dim k = setting.IndexOf("="c)
      Dim prop = TypeDescriptor.GetProperties(item).Find(setting.Substring(0, Math.Max(k, 0)), True)
      If k < 0 OrElse prop Is Nothing Then
        Console.WriteLine("no such property: " & setting)
        Return 2
      End If
      prop.SetValue(item, prop.Converter.ConvertFromInvariantString(setting.Substring(k + 1)))
    Next
    Console.WriteLine("Group: " & item.AcScriptItemGroupName)
    Console.WriteLine("Item: " & item.AcScriptItemName_DISPLAY & " (" & item.AcScriptItemName & ")")
    Console.WriteLine("Description: " & item.AcScriptItemDescription)
    Console.WriteLine("Long description: " & item.AcScriptItemDescriptionsLong)
    Console.WriteLine("Missing base software: " & item.missingBaseSoftwareName)
    Dim ok = item.initAssembly(IO.Path.GetDirectoryName(GetType(CBoxBase).Assembly.Location)) AndAlso item.executeFunction(doc)
    Console.WriteLine()
    Console.WriteLine("executeFunction: " & ok)
    doc.Database.SaveAs(args(0), Autodesk.AutoCAD.DatabaseServices.DwgVersion.Current)
    Console.WriteLine("saved: " & args(0))
    Return If(ok, 0, 1)
  End Function
End Module
