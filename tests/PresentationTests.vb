Imports System.Globalization
Imports Microsoft.Win32

Public Class PresentationTests
  ''' <summary>
  ''' The three items under test are shared by every test in this class, so each test reads from
  ''' these same instances.
  ''' </summary>
  Private Shared ReadOnly Items As CBoxBase() = {New AcScriptObjects_CADDIV_ArchitectureOpening_To_CAD, New AcScriptObjects_CADDIV_ArchitectureSpace_To_CAD, New AcScriptObjects_ChangeTextstyle_ACA}

  Private Shared Function Texts(culture As String) As String()
    ' The texts are read while the swapped UI culture is active, and the culture is put back in
    ' Finally so that later tests do not inherit it, even if a getter throws.
    Dim old = CultureInfo.CurrentUICulture
    CultureInfo.CurrentUICulture = New CultureInfo(culture)
    Try
      ' Each item becomes one string of five fields joined by "|": group name, name, display name,
      ' description and long description.
      Return Items.Select(Function(i) String.Join("|", i.AcScriptItemGroupName, i.AcScriptItemName, i.AcScriptItemName_DISPLAY, i.AcScriptItemDescription, i.AcScriptItemDescriptionsLong)).ToArray
    Finally
      CultureInfo.CurrentUICulture = old
    End Try
  End Function

  <Fact> Sub TextsFollowTheUiLanguage()
    Dim de = Texts("de-DE"), en = Texts("en-US")
    ' Only the first two fields, group name and item name, are compared here.
    Assert.Equal({"CAD-Division Architektur|Architecture Öffnung auf CAD", "CAD-Division Architektur|Architecture Raum auf CAD", "CAD-Division Architektur|Textstil tauschen mit ADT Objekten"},
                 de.Select(Function(t) String.Join("|", t.Split("|"c).Take(2))))
    Assert.Equal({"CAD-Division Architecture|Architecture Opening to CAD", "CAD-Division Architecture|Architecture Room to CAD", "CAD-Division Architecture|Replace Textstyle with ADT elements"},
                 en.Select(Function(t) String.Join("|", t.Split("|"c).Take(2))))
    ' In both languages, field 3 (the display name) must start with the group name followed by ":
    ' ".
    Assert.All(de.Concat(en), Sub(t) Assert.StartsWith(t.Split("|"c)(0) & ": ", t.Split("|"c)(3)))
    ' French has no texts of its own, so the result must equal the English one.
    Assert.Equal(Texts("fr-FR"), en)
    ' No item yields the same full text string in German and English.
    Assert.Empty(de.Intersect(en))
  End Sub

  <Fact> Sub BaseSoftwareIsMissingUnlessTheRegistryNamesArchitectureOrMep()
    Dim key = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
    ' A lambda is used so that each call reads the registry anew; Distinct.Single fails unless all
    ' three items report the same value.
    Dim missing = Function() Items.Select(Function(i) i.missingBaseSoftwareName).Distinct.Single
    Assert.Equal("AutoCAD Architecture, AutoCAD MEP", missing())
    Try
      For Each product In {"AutoCAD Architecture 2020", "AutoCAD MEP 2020", "AutoCAD 2020", "AutoCAD Mechanical 2020"}
        ' Product names containing "Arch" or "MEP" clear the missing name; plain AutoCAD and
        ' Mechanical leave it in place.
        Registry.LocalMachine.CreateSubKey(key).SetValue("ProductName", product)
        Assert.Equal(If(product.Contains("Arch") OrElse product.Contains("MEP"), "", "AutoCAD Architecture, AutoCAD MEP"), missing())
      Next
    Finally
      ' Passing False keeps the delete from throwing when the key is absent; the check after the
      ' loop then confirms that the initial state returns.
      Registry.LocalMachine.DeleteSubKeyTree(key, False)
    End Try
    Assert.Equal("AutoCAD Architecture, AutoCAD MEP", missing())
  End Sub
End Class
