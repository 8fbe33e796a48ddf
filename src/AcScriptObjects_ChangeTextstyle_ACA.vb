' Replaces one text style with another across a drawing, including text held in AutoCAD
' Architecture multi-view blocks. executeFunction rejects empty names, locks the document and
' starts one transaction. It resolves the old style in the drawing and the new one through
' importSymbTableFromTemplate, then passes model space and each block table record to
' ChangeElementsByBTR. That method rewrites matching style ids inside the caller's transaction,
' which is committed once at the end. The other members supply localized names and descriptions
' and report whether a required host product is missing.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports CBoxToolsCAD
Imports TORTERIO.TORTERIOAcadConn.TORTERIOExtEnts
Imports AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports Autodesk.Aec.DatabaseServices

''' <summary>
''' Serializable, with the two style names as read/write properties; every other property is
''' read-only and recomputed on each read.
''' </summary>
<Serializable()> Public Class AcScriptObjects_ChangeTextstyle_ACA
  Inherits CBoxBase

#Region "Constructor/Properties"

  Public Sub New()
  End Sub
  Public Overrides ReadOnly Property AcScriptItemName() As String
    Get
      ' German text is used when the short language code begins with DE in any letter case,
      ' English otherwise; each localized member here uses this same test.
      If LanguageCodeShort.ToUpper.StartsWith("DE") Then
        'TextStil ersätzen in ADT Objekten kann indirekt nützlich sein
        Return "Textstil tauschen mit ADT Objekten"
      Else
        'change a Textstyle
        Return "Replace Textstyle with ADT elements"
      End If
    End Get
  End Property
  Public Overrides ReadOnly Property AcScriptItemDescription As String
    Get
      If LanguageCodeShort.ToUpper.StartsWith("DE") Then
        'TextStil ersätzen in ADT Objekten kann indirekt nützlich sein
        Return AcScriptItemGroupName & ": " & vbCrLf & "Bei allen Elementen, die den alten Textstil verwenden, wir der neue Textstil gesetzt"
      Else
        'change a Textstyle
        Return AcScriptItemGroupName & ": " & vbCrLf & "The new textstyle will be set on all elements using the old textstyle"
      End If
    End Get
  End Property
  <System.ComponentModel.Browsable(True), System.ComponentModel.ReadOnly(False)>
  <System.Xml.Serialization.XmlIgnore()> <System.ComponentModel.Category("Global")>
  Public Overrides ReadOnly Property missingBaseSoftwareName As String
    Get
      ' Starts as the list of required products and is cleared only when the registry shows one
      ' installed, so any failure leaves the item reported as missing its base software.
      Dim strRetVal As String = "AutoCAD Architecture, AutoCAD MEP"
      Try
        'MEP or Arch installiert => das ACA Script sollte gehen
        Dim sRootKeyACad As String = HostApplicationServices.Current.MachineRegistryProductRootKey
        ' If the key is absent, GetValue returns Nothing and ToString throws, which the Catch
        ' turns into the default list.
        Dim strProductName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & sRootKeyACad, "ProductName", "").ToString
        ' The test runs on the uppercased name, so "AutoCAD Architecture" matches through " ARCH"
        ' and clears the requirement, while plain "AutoCAD" matches neither pattern.
        If strProductName.ToUpper.Contains(" MEP ") OrElse strProductName.ToUpper.Contains(" ARCH") Then
          'MEP oder Arch installiert
          strRetVal = "" ' no acs neccessary
        End If
      Catch ex As System.Exception

      End Try
      Return strRetVal
    End Get
  End Property
  Public Overrides ReadOnly Property AcScriptItemGroupName As String
    Get
      ' The group name is picked by the numeric language code and also prefixes both description
      ' texts.
      Return CBoxConstants.CBoxGroupName_ARCHDIV(LanguageCodeAsInt)
    End Get
  End Property
  Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
    Get
      'the script is enabled 
      Return True
    End Get
  End Property
  Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
    Get
      If LanguageCodeShort.ToUpper.StartsWith("DE") Then
        'TextStil ersätzen in ADT Objekten kann indirekt nützlich sein
        Return "Textstil tauschen mit ADT Objekten"
      Else
        'change a Textstyle
        Return "Replace Textstyle with ADT elements"
      End If
    End Get
  End Property
  Public Overrides Function AcScriptItemDescriptionsLong() As String
    Dim strRetVal As String = ""
    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
      strRetVal = AcScriptItemGroupName & ": " & vbCrLf & "Bei allen Elementen, die den alten Textstil verwenden, wir der neue Textstil gesetzt"
    Else
      strRetVal = AcScriptItemGroupName & ": " & vbCrLf & "The new textstyle will be set on all elements using the old textstyle"
    End If
    Return strRetVal
  End Function
#End Region
#Region "Functions"
  ''' <summary>
  ''' Reports success without loading anything, so no setup is needed before executeFunction.
  ''' </summary>
  Public Overrides Function initAssembly(ByVal Path As String) As Boolean
    Dim bRetVal As Boolean = False
    Try
      ' Nothing to initiate
      bRetVal = True  ' Do not initiate assembly before execution
    Catch ex As System.Exception
      Debug.Print("")
    End Try
    Return bRetVal
  End Function
  Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
    Dim bRetVal As Boolean = True
    If bRetVal Then
      'Textstyle-Name prüfen
      If pTextstyleNameOld = String.Empty OrElse pTextstyleNameNew = String.Empty Then
        ' VB string equality treats Nothing as equal to an empty string, and the setters trim
        ' input, so an unset or whitespace-only name stops the run here with False.
        bRetVal = False
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
          'Kein Name für den zu erstzenden Textstil angegeben, daher kann nichts gemacht werden
          TORTERIOAcConn.AcSendMessage(vbCrLf & "Kein Textstilname angegeben, Funktion abgebrochen.", True, False, True)
        Else
          TORTERIOAcConn.AcSendMessage(vbCrLf & "No textstyle-name defined, function cancelled.", True, False, True)
        End If
      End If
    End If

    If bRetVal Then
      'Fire the main function now, 
      'has to be based on Ground-command (65), because if Save is triggerd within a Transaction (calculations), Autocad will crash
      Dim addDocLock As DocumentLock = Nothing
      Dim ttrAct As Transaction = Nothing
      Try
        ' The lock is taken before the transaction, and Finally disposes the transaction before
        ' the lock, so all database work happens while the document is locked.
        addDocLock = AcadDoc.LockDocument() 'lock the active doc
        ttrAct = AcadDoc.Database.TransactionManager.StartTransaction()
        '-----------------------------------------------------
        ' now do the work !!! 
        Dim tTextStyleOLD As TextStyleTableRecord = TORTERIOAcTools.getTextStyleDef(ttrAct, AcadDoc.Database, pTextstyleNameOld, OpenMode.ForRead)
        ' The old style is only looked up and opened for read, while the new style's id comes from
        ' importSymbTableFromTemplate using the text style table selector.
        Dim tObjIDNEW As ObjectId = importSymbTableFromTemplate( _
                                  pTextstyleNameNew, "TextStyleTableID", AcadDoc.Database, ttrAct, MsgTypes.Error + MsgTypes.Warning + MsgTypes.Info)
        '------------------------------------------
        ' Bearbeiten, Textsyles
        If Not tTextStyleOLD Is Nothing AndAlso tObjIDNEW.IsValid Then
          ' If the old style is not found or the new id is invalid, no entity is touched, yet the
          ' transaction is still committed and True returned.
          Dim tModelSpaceBlock As BlockTableRecord = TORTERIOAcTools.getModelSpace(ttrAct, AcadDoc.Database, OpenMode.ForRead)
          ChangeElementsByBTR(tModelSpaceBlock, ttrAct, tTextStyleOLD.Id, tObjIDNEW)

          '--- alle Blöcke prüfen
          Dim tBlkTable As BlockTable = ttrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)
          ' The block table also holds the model space and paper space records, so layouts are
          ' covered and model space is walked a second time, when no old ids remain to match.
          For Each tBlkTRsecId As ObjectId In tBlkTable
            Dim tBlkTblRec As BlockTableRecord = ttrAct.GetObject(tBlkTRsecId, OpenMode.ForRead)
            ChangeElementsByBTR(tBlkTblRec, ttrAct, tTextStyleOLD.Id, tObjIDNEW)
          Next
        End If
        '---------------------
        '-----------------------------------------------------
        If Not ttrAct Is Nothing Then ttrAct.Commit()
        bRetVal = True
      Catch ex As System.Exception
        ' The transaction is disposed without Commit, so no partial style change stays in the
        ' drawing; the message names both styles.
        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error changing textstyle: / Fehler beim tauschen eines Textstils: " & vbCrLf & pTextstyleNameOld & "-->" & pTextstyleNameNew, Nothing, MsgTypes.Exception, False, Nothing)
        bRetVal = False
      Finally
        If Not ttrAct Is Nothing Then
          ttrAct.Dispose()
          ttrAct = Nothing
        End If
        If Not addDocLock Is Nothing Then
          addDocLock.Dispose()
          addDocLock = Nothing
        End If
      End Try
    End If
    Return bRetVal
  End Function
  ''' <summary>
  ''' Compares the style id of each entity owned by one block table record with oldTextStyleID and
  ''' sets newTextStyleID where they match; it never commits, relying on the caller's open
  ''' transaction.
  ''' </summary>
  Public Sub ChangeElementsByBTR(ByVal btr As BlockTableRecord, ByVal ttrAct As Transaction, ByVal oldTextStyleID As ObjectId, ByVal newTextStyleID As ObjectId)
    For Each entId As ObjectId In btr
      ' Erased objects are skipped, and the open is forced on locked layers so entities there are
      ' changed too.
      Dim ent As Entity = ttrAct.GetObject(entId, OpenMode.ForWrite, False, True)
      If TypeOf ent Is DBText Then
        ' DbText-Objekte nur Textobjekte
        Dim DBTextElem As DBText = ent
        'kann zwar mehrfachzuweisung sein, aber egal
        If DBTextElem.TextStyleId = oldTextStyleID Then DBTextElem.TextStyleId = newTextStyleID
      ElseIf TypeOf ent Is AttributeDefinition Then
        ' Attribute definition of Blocks ... e.g. HTYMLINK, ...TypeOf ent 
        Dim DBAttDef As AttributeDefinition = ent
        'kann zwar mehrfachzuweisung sein, aber egal
        If DBAttDef.TextStyleId = oldTextStyleID Then DBAttDef.TextStyleId = newTextStyleID
      ElseIf TypeOf ent Is AttributeReference Then
        ' Attribute references of Blocks ... e.g. HTYMLINK, ...
        Dim DBAttRef As AttributeReference = ent
        'kann zwar mehrfachzuweisung sein, aber egal
        If DBAttRef.TextStyleId = oldTextStyleID Then DBAttRef.TextStyleId = newTextStyleID
      ElseIf TypeOf ent Is MText Then
        ' AutoCAD Mtext
        Dim MR As MText = ent
        If MR.TextStyleId = oldTextStyleID Then MR.TextStyleId = newTextStyleID
      ElseIf TypeOf ent Is BlockReference Then
        ' BlockReference: Wir müssen die Attribut-MTexte beachten
        Dim BR As BlockReference = ent
        ' Attribute references are owned by the block reference, not by the record being walked,
        ' so they are reached through its AttributeCollection and opened one by one.
        If Not BR.AttributeCollection Is Nothing AndAlso BR.AttributeCollection.Count > 0 Then
          For Each tAttRefId As ObjectId In BR.AttributeCollection
            Dim tAttRef As AttributeReference = ttrAct.GetObject(tAttRefId, OpenMode.ForWrite, False, True)
            'kann zwar mehrfachzuweisung sein, aber egal
            If tAttRef.TextStyleId = oldTextStyleID Then tAttRef.TextStyleId = newTextStyleID
          Next
        End If
        '--------------------
      ElseIf TypeOf ent Is Autodesk.Aec.DatabaseServices.MultiViewBlockReference Then
        ' Each view instance can carry attribute references holding an MText and an Attribute;
        ' both are checked independently, skipping whichever is Nothing.
        Dim mvBlkRef As MultiViewBlockReference = ent
        If Not mvBlkRef.ViewInstances Is Nothing AndAlso mvBlkRef.ViewInstances.Count > 0 Then
          For Each tViewInst As MultiViewBlockViewInstance In mvBlkRef.ViewInstances
            If Not tViewInst Is Nothing AndAlso Not tViewInst.AttributeReferences Is Nothing AndAlso tViewInst.AttributeReferences.Count > 0 Then
              For Each tMVBAttRef As MultiViewBlockAttributeReference In tViewInst.AttributeReferences
                If Not tMVBAttRef.MText Is Nothing AndAlso tMVBAttRef.MText.TextStyleId = oldTextStyleID Then tMVBAttRef.MText.TextStyleId = newTextStyleID
                If Not tMVBAttRef.Attribute Is Nothing AndAlso tMVBAttRef.Attribute.TextStyleId = oldTextStyleID Then tMVBAttRef.Attribute.TextStyleId = newTextStyleID
              Next
            End If
          Next
        End If
      End If
    Next
  End Sub
#End Region
#Region "Properties"
  '------------------------------------------------------------------------------
  <System.ComponentModel.Browsable(True)> <System.ComponentModel.DefaultValue("")>
  <System.ComponentModel.DisplayName("Textstyle-Name-ALT")>
  <System.ComponentModel.Description("Name of the textstyle to be changed / Name des zu ersetzenden Textstils.")>
  <System.ComponentModel.Category("Function-Details")> Public Property TextstyleNameOLD As String
    Get
      Return pTextstyleNameOld
    End Get
    Set(value As String)
      ' Trimming keeps surrounding spaces out of the style lookup and turns a blank entry into an
      ' empty string, which executeFunction rejects.
      pTextstyleNameOld = value.Trim
    End Set
  End Property
  ''' <summary>
  ''' Both names start as "TextStyle1", so an unconfigured instance passes the empty-name check.
  ''' </summary>
  Private pTextstyleNameOld As String = "TextStyle1"
  '------------------------------------------------------------------------------
  <System.ComponentModel.Browsable(True)> <System.ComponentModel.DefaultValue("")>
  <System.ComponentModel.DisplayName("Textstyle-Name-NEU")>
  <System.ComponentModel.Description("Name of the textstyle to be set / Name des zu setzenden Textstils.")>
  <System.ComponentModel.Category("Function-Details")> Public Property TextstyleNameNEW As String
    Get
      Return pTextstyleNameNew
    End Get
    Set(value As String)
      ' The trimmed value is what executeFunction passes to importSymbTableFromTemplate.
      pTextstyleNameNew = value.Trim
    End Set
  End Property
  Private pTextstyleNameNew As String = "TextStyle1"
#End Region

End Class
