Imports TORTERIO.TORTERIOAcadConn

Namespace Global.TORTERIO.TORTERIOTools
  ''' <summary>
  ''' Messages of the toolkit; each goes to the command line of the active drawing.
  ''' </summary>
  Public Class TORTERIOMessaging
    <Flags()> Public Enum MsgTypes
      Info = 1
      Warning = 2
      [Error] = 4
      Exception = 8
      Alert = 16
      Log = 32
      MessageBox = 64
    End Enum

    ''' <summary>
    ''' Writes the message, followed by the exception's message and addInfo where given; bOnlyLog
    ''' keeps it off the command line and sends it to the debug output only.
    ''' </summary>
    Public Shared Sub MessageAdd(ByVal message As String, ByVal source As String, ByVal ex As System.Exception, ByVal msgType As MsgTypes, ByVal bOnlyLog As Boolean, ByVal addInfo As Object)
      Dim text As String = message
      If ex IsNot Nothing Then text &= ": " & ex.Message
      If addInfo IsNot Nothing Then text &= " (" & addInfo.ToString & ")"
      TORTERIOAcConn.AcSendMessage(vbLf & text, Not bOnlyLog, True, True)
    End Sub

    Public Shared Sub MessageAdd2(ByVal message As String, ByVal ex As System.Exception, ByVal msgType As MsgTypes, ByVal bOnlyLog As Boolean, Optional ByVal addInfo As Object = Nothing)
      MessageAdd(message, "", ex, msgType, bOnlyLog, addInfo)
    End Sub
  End Class
End Namespace
