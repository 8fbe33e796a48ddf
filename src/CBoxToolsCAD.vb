Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace Global
  ''' <summary>
  ''' CAD helpers of the CBox tool: group names, layers, and the blocks and table records that a
  ''' drawing lacks, taken from the CBox template drawing beside this assembly.
  ''' </summary>
  Public Class CBoxToolsCAD
    Public Const TemplateFileName As String = "CBoxTemplate.dwt"

    Public Class CBoxConstants
      ''' <summary>
      ''' Group name of the architecture items per language, indexed by CBoxBase.LanguageCodeAsInt.
      ''' </summary>
      Public Shared ReadOnly CBoxGroupName_ARCHDIV As New List(Of String) From {"CAD-Division Architecture", "CAD-Division Architektur"}
    End Class

    ''' <summary>
    ''' The layer's id; the layer is made when the drawing lacks it.
    ''' </summary>
    Public Shared Function createLayer(ByVal ta As Transaction, ByVal db As Database, ByVal layerName As String, ByVal bSetCurrent As Boolean) As ObjectId
      Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForWrite)
      If Not lt.Has(layerName) Then
        Dim ltr As New LayerTableRecord With {.Name = layerName}
        lt.Add(ltr)
        ta.AddNewlyCreatedDBObject(ltr, True)
      End If
      If bSetCurrent Then db.Clayer = lt(layerName)
      Return lt(layerName)
    End Function

    ''' <summary>
    ''' The block definition from the drawing, or else (bFromTemplate) from the template;
    ''' ObjectId.Null where neither holds it, with a message where bMessage is set.
    ''' </summary>
    Public Shared Function getBlockDefByBlockName(ByVal blockName As String, ByVal bFromTemplate As Boolean, ByVal bMessage As Boolean, ByVal db As Database, ByVal ta As Transaction) As ObjectId
      Return GetRecord(blockName, Function(d) d.BlockTableId, bFromTemplate, If(bMessage, MsgTypes.Error, 0), db, ta)
    End Function

    ''' <summary>
    ''' The record of the table that tableName names (a Database property such as
    ''' "TextStyleTableID") from the drawing, or else from the template; ObjectId.Null where
    ''' neither holds it, with a message of msgType.
    ''' </summary>
    Public Shared Function importSymbTableFromTemplate(ByVal recordName As String, ByVal tableName As String, ByVal db As Database, ByVal ta As Transaction, ByVal msgType As MsgTypes) As ObjectId
      Return GetRecord(recordName, Function(d) CType(CallByName(d, tableName, CallType.Get), ObjectId), True, msgType, db, ta)
    End Function

    Private Shared Function GetRecord(ByVal recordName As String, ByVal tableOf As Func(Of Database, ObjectId), ByVal bFromTemplate As Boolean, ByVal msgType As MsgTypes,
                                      ByVal db As Database, ByVal ta As Transaction) As ObjectId
      Dim table As SymbolTable = ta.GetObject(tableOf(db), OpenMode.ForRead)
      If Not table.Has(recordName) AndAlso bFromTemplate Then
        Dim templatePath As String = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(CBoxToolsCAD).Assembly.CodeBase).LocalPath), TemplateFileName)
        Using templateDb As New Database(False, True)
          templateDb.ReadDwgFile(templatePath, IO.FileShare.Read, True, "")
          Using templateTa As Transaction = templateDb.TransactionManager.StartTransaction
            Dim templateTable As SymbolTable = templateTa.GetObject(tableOf(templateDb), OpenMode.ForRead)
            If templateTable.Has(recordName) Then
              templateDb.WblockCloneObjects(New ObjectIdCollection From {templateTable(recordName)}, table.Id, New IdMapping, DuplicateRecordCloning.Ignore, False)
            End If
            templateTa.Commit()
          End Using
        End Using
      End If
      If table.Has(recordName) Then Return table(recordName)
      If msgType <> 0 Then
        MessageAdd("Not in the drawing nor in the CBox template / Weder in der Zeichnung noch in der CBox-Vorlage: " & recordName, "CBoxToolsCAD", Nothing, msgType, False, Nothing)
      End If
      Return ObjectId.Null
    End Function
  End Class
End Namespace
