' Stand-in for the host (AutoCAD): the open drawing and its command line.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

  Public Class Application
    Public Shared ReadOnly Property DocumentManager As New DocumentCollection
  End Class

  Public Class DocumentCollection
    Public ReadOnly Property MdiActiveDocument As Document

    ''' <summary>Reads the drawing file and makes it the active document.</summary>
    Public Function Open(fileName As String, forReadOnly As Boolean) As Document
      Dim db As New Database(False, True)
      db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
      HostApplicationServices.WorkingDatabase = db
      _MdiActiveDocument = New Document(db)
      Return _MdiActiveDocument
    End Function
  End Class

  Public Class Document
    Public ReadOnly Property Database As Database
    Public ReadOnly Property Editor As New EditorInput.Editor
    Friend Sub New(db As Database)
      Database = db
    End Sub
    Public ReadOnly Property TransactionManager As TransactionManager
      Get
        Return Database.TransactionManager
      End Get
    End Property
    ''' <summary>
    ''' LockDocument locks nothing in this stub and disposing the lock does nothing, unlike AutoCAD,
    ''' where the document stays locked until the lock is disposed.
    ''' </summary>
    Public Function LockDocument() As DocumentLock
      Return New DocumentLock
    End Function
  End Class

  Public Class DocumentLock
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput
  ''' <summary>The command line is standard output.</summary>
  Public Class Editor
    Public Sub WriteMessage(message As String)
      Console.Write(message)
    End Sub
  End Class
End Namespace
