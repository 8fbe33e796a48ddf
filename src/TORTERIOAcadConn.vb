Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace Global.TORTERIO.TORTERIOAcadConn
  ''' <summary>
  ''' Drawing helpers of the toolkit; all work inside the caller's transaction.
  ''' </summary>
  Public Class TORTERIOAcTools
    Public Shared Function getModelSpace(ByVal ta As Transaction, ByVal db As Database, ByVal mode As OpenMode) As BlockTableRecord
      Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
      Return ta.GetObject(bt(BlockTableRecord.ModelSpace), mode)
    End Function

    ''' <summary>
    ''' Nothing when the drawing lacks the style.
    ''' </summary>
    Public Shared Function getTextStyleDef(ByVal ta As Transaction, ByVal db As Database, ByVal styleName As String, ByVal mode As OpenMode) As TextStyleTableRecord
      Dim tst As TextStyleTable = ta.GetObject(db.TextStyleTableId, OpenMode.ForRead)
      If Not tst.Has(styleName) Then Return Nothing
      Return ta.GetObject(tst(styleName), mode)
    End Function

    ''' <summary>
    ''' Appends a reference of the named block to btr, with an attribute for each attribute
    ''' definition of the block. Gives ObjectId.Null when the drawing lacks the block, with a message
    ''' of msgType when bMessage is set.
    ''' </summary>
    Public Shared Function BlockRefInsert(ByVal ta As Transaction, ByVal btr As BlockTableRecord, ByVal blockName As String, ByVal pnt As Point3d, ByVal layerId As ObjectId,
                                          ByVal scale As Scale3d, ByVal rotation As Double, Optional ByVal bMessage As Boolean = False, Optional ByVal msgType As MsgTypes = MsgTypes.Error) As ObjectId
      Dim bt As BlockTable = ta.GetObject(btr.Database.BlockTableId, OpenMode.ForRead)
      If Not bt.Has(blockName) Then
        If bMessage Then MessageAdd("Block not found / Block nicht gefunden: " & blockName, "BlockRefInsert", Nothing, msgType, False, Nothing)
        Return ObjectId.Null
      End If
      Dim def As BlockTableRecord = ta.GetObject(bt(blockName), OpenMode.ForRead)
      Dim br As New BlockReference(pnt, def.Id) With {.LayerId = layerId, .ScaleFactors = scale, .Rotation = rotation}
      Dim brId As ObjectId = btr.AppendEntity(br)
      ta.AddNewlyCreatedDBObject(br, True)
      For Each entId As ObjectId In def
        Dim ad = TryCast(ta.GetObject(entId, OpenMode.ForRead), AttributeDefinition)
        If ad IsNot Nothing Then
          Dim ar As New AttributeReference With {.Tag = ad.Tag, .TextString = ad.TextString, .TextStyleId = ad.TextStyleId,
                                                 .LayerId = layerId, .Position = ad.Position.TransformBy(br.BlockTransform)}
          br.AttributeCollection.AppendAttribute(ar)
          ta.AddNewlyCreatedDBObject(ar, True)
        End If
      Next
      Return brId
    End Function

    ''' <summary>
    ''' Sets the text of the first attribute with that tag; False (and a message where bMessage is
    ''' set) when there is none.
    ''' </summary>
    Public Shared Function BlockRefSetAttValue(ByVal ta As Transaction, ByVal atts As AttributeCollection, ByVal tag As String, ByVal value As String,
                                               ByVal bCaseSensitive As Boolean, Optional ByVal bMessage As Boolean = False) As Boolean
      For Each attId As ObjectId In atts
        Dim ar As AttributeReference = ta.GetObject(attId, OpenMode.ForWrite)
        If String.Equals(ar.Tag, tag, If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) Then
          ar.TextString = value
          Return True
        End If
      Next
      If bMessage Then MessageAdd("Attribute not found / Attribut nicht gefunden: " & tag, "BlockRefSetAttValue", Nothing, MsgTypes.Warning, False, Nothing)
      Return False
    End Function
  End Class

  Public Class TORTERIOAcConn
    ''' <summary>
    ''' Writes the message to the command line of the active drawing (bCommandLine) and to the debug
    ''' output (bDebug), with a line break after it where bNewLine is set.
    ''' </summary>
    Public Shared Sub AcSendMessage(ByVal message As String, ByVal bCommandLine As Boolean, ByVal bDebug As Boolean, ByVal bNewLine As Boolean)
      Dim doc As Document = Application.DocumentManager.MdiActiveDocument
      If bCommandLine AndAlso doc IsNot Nothing Then doc.Editor.WriteMessage(message & If(bNewLine, vbLf, ""))
      If bDebug Then Debug.Print(message)
    End Sub
  End Class
End Namespace
