Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' Base of the script items that the CBox host tool lists, sets up through their properties and
''' runs on the active drawing.
''' </summary>
<Serializable()> Public MustInherit Class CBoxBase
  Public MustOverride ReadOnly Property AcScriptItemName As String
  Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY As String
  Public MustOverride ReadOnly Property AcScriptItemDescription As String
  Public MustOverride Function AcScriptItemDescriptionsLong() As String
  Public MustOverride ReadOnly Property AcScriptItemGroupName As String
  Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
  ''' <summary>
  ''' Names the products the item needs; empty when one of them is installed.
  ''' </summary>
  Public MustOverride ReadOnly Property missingBaseSoftwareName As String
  Public MustOverride Function initAssembly(ByVal Path As String) As Boolean
  Public MustOverride Function executeFunction(ByVal AcadDoc As Document) As Boolean

  Public Overridable ReadOnly Property DateFunctionIntroduction As String
    Get
      Return ""
    End Get
  End Property
  Public Overridable ReadOnly Property DateFunctionLastUpdate As String
    Get
      Return ""
    End Get
  End Property
  Public Overridable ReadOnly Property ModuleLimitedToCompanies As String
    Get
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' The system's UI language as two upper-case letters, e.g. "DE" or "EN".
  ''' </summary>
  Public Shared ReadOnly Property LanguageCodeShort As String
    Get
      Return CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpperInvariant
    End Get
  End Property
  ''' <summary>
  ''' Index of the UI language into the per-language lists: 1 for German, 0 (English) for all others.
  ''' </summary>
  Public Shared ReadOnly Property LanguageCodeAsInt As Integer
    Get
      Return If(LanguageCodeShort.StartsWith("DE"), 1, 0)
    End Get
  End Property
End Class
