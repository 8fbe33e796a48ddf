' Stand-in for the host (AutoCAD): the drawing database, its tables, objects and transactions,
' kept in memory and read from and written to the plain text drawing files of DrawingFile.vb.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.Runtime
  Public Class Exception
    Inherits System.Exception
    Public Sub New(message As String)
      MyBase.New(message)
    End Sub
  End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

  Public Enum OpenMode
    ForRead
    ForWrite
  End Enum

  Public Enum DwgVersion
    Current
  End Enum

  Public Enum DuplicateRecordCloning
    Ignore
  End Enum

  Public Class IdMapping
  End Class

  Public Structure ObjectId
    Friend ReadOnly Obj As DBObject
    Public Shared ReadOnly Null As ObjectId
    Friend Sub New(o As DBObject)
      Obj = o
    End Sub
    Public ReadOnly Property IsValid As Boolean
      Get
        Return Obj IsNot Nothing
      End Get
    End Property
    Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
      Return a.Obj Is b.Obj
    End Operator
    Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
      Return a.Obj IsNot b.Obj
    End Operator
    Public Overrides Function Equals(o As Object) As Boolean
      Return TypeOf o Is ObjectId AndAlso CType(o, ObjectId) = Me
    End Function
    Public Overrides Function GetHashCode() As Integer
      Return If(Obj Is Nothing, 0, Obj.GetHashCode)
    End Function
  End Structure

  Public Class ObjectIdCollection
    Inherits List(Of ObjectId)
  End Class

  Public Class DBObjectCollection
    Inherits List(Of DBObject)
  End Class

  Public Class DBObject
    Friend Db As Database
    Friend Handle As Long
    Friend Writable As Boolean
    Friend PropertySets As New ObjectIdCollection
    Public ReadOnly Property Id As ObjectId
      Get
        Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
      End Get
    End Property
    Public ReadOnly Property Database As Database
      Get
        Return Db
      End Get
    End Property
    Public ReadOnly Property IsWriteEnabled As Boolean
      Get
        Return Writable
      End Get
    End Property
    Public Property IsErased As Boolean
    Public Sub [Erase]()
      ' Erases without checking that the object is open for write, unlike AutoCAD, which throws
      ' eNotOpenForWrite.
      IsErased = True
    End Sub
  End Class

  Friend Module Erasure
    ''' <summary>The objects that are not erased.</summary>
    <System.Runtime.CompilerServices.Extension()> Friend Function Live(Of T As DBObject)(items As IEnumerable(Of T)) As IEnumerable(Of T)
      Return items.Where(Function(o) Not o.IsErased)
    End Function

    ''' <summary>Their ids as they are now, so that a walk over them may append and erase.</summary>
    <System.Runtime.CompilerServices.Extension()> Friend Function LiveIds(Of T As DBObject)(items As IEnumerable(Of T)) As IEnumerator
      Return items.Live.Select(Function(o) o.Id).ToList.GetEnumerator
    End Function
  End Module

  Public MustInherit Class SymbolTable
    Inherits DBObject
    Implements IEnumerable
    Friend ReadOnly Records As New List(Of SymbolTableRecord)
    Friend Function Find(name As String) As SymbolTableRecord
      Return Records.FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
    Public Function Has(name As String) As Boolean
      Return Find(name) IsNot Nothing
    End Function
    Default Public ReadOnly Property Item(name As String) As ObjectId
      Get
        Dim r = Find(name)
        ' A name the table lacks gives ObjectId.Null in this stub, unlike AutoCAD, which throws
        ' eKeyNotFound.
        Return If(r Is Nothing, ObjectId.Null, r.Id)
      End Get
    End Property
    Public Function Add(record As SymbolTableRecord) As ObjectId
      Records.Add(record)
      Return Db.Register(record)
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return Records.LiveIds
    End Function
  End Class

  Public Class BlockTable
    Inherits SymbolTable
  End Class

  Public Class LayerTable
    Inherits SymbolTable
  End Class

  Public Class TextStyleTable
    Inherits SymbolTable
  End Class

  Public Class SymbolTableRecord
    Inherits DBObject
    Public Property Name As String
  End Class

  Public Class LayerTableRecord
    Inherits SymbolTableRecord
    Public Property IsLocked As Boolean
  End Class

  Public Class TextStyleTableRecord
    Inherits SymbolTableRecord
  End Class

  ''' <summary>Enumerates the ids of its entities that are not erased, as they were when the walk began.</summary>
  Public Class BlockTableRecord
    Inherits SymbolTableRecord
    Implements IEnumerable
    Public Const ModelSpace As String = "*Model_Space"
    Friend ReadOnly Entities As New List(Of Entity)
    Friend ReadOnly DynDefs As New List(Of DynamicBlockReferenceProperty)
    Public Function AppendEntity(entity As Entity) As ObjectId
      Entities.Add(entity)
      Db.Register(entity)
      If Not entity.LayerId.IsValid Then entity.LayerId = Db.Layers("0")
      Dim br = TryCast(entity, BlockReference)
      If br IsNot Nothing Then br.AttributeCollection.Items.ForEach(Sub(a) Db.Register(a))
      Return entity.Id
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return Entities.LiveIds
    End Function
  End Class

  Public Class Database
    Implements IDisposable
    Friend ReadOnly Objects As New List(Of DBObject)
    Friend Blocks As BlockTable, Layers As LayerTable, Styles As TextStyleTable
    Private lastHandle As Long

    ''' <summary>
    ''' Both arguments are ignored in this stub: every new database holds layer 0, text style
    ''' Standard and model space, whereas in AutoCAD an empty database is made when
    ''' buildDefaultDrawing is False.
    ''' </summary>
    Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
      Clear()
    End Sub

    ''' <summary>Empties the drawing down to layer 0, text style Standard and model space.</summary>
    Friend Sub Clear()
      Objects.Clear()
      Blocks = New BlockTable : Register(Blocks)
      Layers = New LayerTable : Register(Layers)
      Styles = New TextStyleTable : Register(Styles)
      Layers.Add(New LayerTableRecord With {.Name = "0"})
      Styles.Add(New TextStyleTableRecord With {.Name = "Standard"})
      Blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
    End Sub

    Friend Function Register(o As DBObject) As ObjectId
      If o.Db Is Nothing Then
        o.Db = Me
        lastHandle += 1
        o.Handle = lastHandle
        Objects.Add(o)
      End If
      Return o.Id
    End Function

    Public ReadOnly Property BlockTableId As ObjectId
      Get
        Return Blocks.Id
      End Get
    End Property
    Public ReadOnly Property LayerTableId As ObjectId
      Get
        Return Layers.Id
      End Get
    End Property
    Public ReadOnly Property TextStyleTableId As ObjectId
      Get
        Return Styles.Id
      End Get
    End Property
    Public Property Clayer As ObjectId
    Public ReadOnly Property TransactionManager As New TransactionManager(Me)

    Public Sub ReadDwgFile(fileName As String, mode As IO.FileShare, allowCPConversion As Boolean, password As String)
      ' Reads the plain text lines of DrawingFile instead of a DWG file; the share mode,
      ' conversion flag and password are ignored.
      DrawingFile.Read(Me, IO.File.ReadAllLines(fileName))
    End Sub

    Public Sub SaveAs(fileName As String, version As DwgVersion)
      ' Writes the plain text lines of DrawingFile instead of a DWG file, whatever version is
      ' asked for.
      IO.File.WriteAllLines(fileName, DrawingFile.Write(Me))
    End Sub

    ''' <summary>Copies the records (blocks with their entities, layers, text styles) into the database
    ''' that owns ownerId; a record of the same name there is kept.</summary>
    Public Sub WblockCloneObjects(ids As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
      For Each id In ids
        ' The IdMapping stays empty in this stub, unlike AutoCAD, which fills it with each source
        ' id and the id of its clone.
        ownerId.Obj.Db.Import(id.Obj)
      Next
    End Sub

    ''' <summary>The record of this database named as the given one, copied in from its own database when missing.</summary>
    Friend Function Import(source As DBObject) As ObjectId
      Dim rec = TryCast(source, SymbolTableRecord)
      If rec Is Nothing OrElse rec.Db Is Me Then Return If(source Is Nothing, ObjectId.Null, source.Id)
      Dim table As SymbolTable = If(TypeOf rec Is BlockTableRecord, Blocks, If(TypeOf rec Is LayerTableRecord, CType(Layers, SymbolTable), Styles))
      If table.Has(rec.Name) Then Return table(rec.Name)
      Dim copy = CType(Activator.CreateInstance(rec.GetType), SymbolTableRecord)
      copy.Name = rec.Name
      table.Add(copy)
      Dim block = TryCast(rec, BlockTableRecord)
      If block IsNot Nothing Then
        CType(copy, BlockTableRecord).DynDefs.AddRange(block.DynDefs)
        For Each e In block.Entities.Live
          Dim c = e.Copy
          c.Remap(Me)
          CType(copy, BlockTableRecord).AppendEntity(c)
        Next
      End If
      Return copy.Id
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class TransactionManager
    Private ReadOnly db As Database
    Friend Sub New(db As Database)
      Me.db = db
    End Sub
    Public Function StartTransaction() As Transaction
      Return New Transaction(db)
    End Function
  End Class

  ''' <summary>Ended without Commit, it restores the drawing as it was when it started.</summary>
  Public Class Transaction
    Implements IDisposable
    Private ReadOnly db As Database
    Private ReadOnly before As String()
    Private ended As Boolean

    Friend Sub New(db As Database)
      Me.db = db
      before = DrawingFile.Write(db)
    End Sub

    Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
      Return GetObject(id, mode, False, False)
    End Function

    Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
      If Not id.IsValid Then Throw New Runtime.Exception("eNullObjectId")
      If id.Obj.IsErased AndAlso Not openErased Then Throw New Runtime.Exception("eWasErased")
      Dim layer = If(TypeOf id.Obj Is Entity, TryCast(CType(id.Obj, Entity).LayerId.Obj, LayerTableRecord), Nothing)
      If mode = OpenMode.ForWrite AndAlso layer IsNot Nothing AndAlso layer.IsLocked AndAlso Not forceOpenOnLockedLayer Then Throw New Runtime.Exception("eOnLockedLayer")
      If mode = OpenMode.ForWrite Then id.Obj.Writable = True
      Return id.Obj
    End Function

    ''' <summary>
    ''' Does nothing in this stub, unlike AutoCAD, where the transaction takes the new object over;
    ''' here, ending without Commit undoes it only through the copy of the drawing taken when the
    ''' transaction started.
    ''' </summary>
    Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
    End Sub

    Public Sub Commit()
      ended = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If Not ended Then DrawingFile.Read(db, before)
      ended = True
      db.Objects.ForEach(Sub(o) o.Writable = False)
    End Sub
  End Class

  Public Class HostApplicationServices
    Public Shared ReadOnly Property Current As New HostApplicationServices
    Public Shared Property WorkingDatabase As Database
    Public ReadOnly Property MachineRegistryProductRootKey As String = "Software\Autodesk\AutoCAD\HostStub"
  End Class

End Namespace
