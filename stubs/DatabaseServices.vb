' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices, not AutoCAD: a drawing's database
' held in memory, with only the members the plug-in calls. An ObjectId points at its object, a
' transaction opens it, and changes apply as they are made.
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Not IsNull AndAlso Target.IsErased
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(Target.DxfName)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "(" & If(IsNull, 0, Target.Handle) & ")"
        End Function

        Public Shared Operator =(id1 As ObjectId, id2 As ObjectId) As Boolean
            Return id1.Target Is id2.Target
        End Operator

        Public Shared Operator <>(id1 As ObjectId, id2 As ObjectId) As Boolean
            Return id1.Target IsNot id2.Target
        End Operator
    End Structure

    Public MustInherit Class DBObject
        Friend ReadOnly DxfName As String
        Friend Handle As Long
        Friend Erased As Boolean
        Public Event Modified(sender As Object, e As EventArgs)
        Public Event ModifyUndone(sender As Object, e As EventArgs)

        Protected Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Erased
            End Get
        End Property

        ''' <summary>Objects are always open for write here.</summary>
        Public Sub UpgradeOpen()
        End Sub

        Protected Sub NotifyModified()
            RaiseEvent Modified(Me, EventArgs.Empty)
        End Sub

        Public Shared Operator =(object1 As DBObject, object2 As DBObject) As Boolean
            Return object1 Is object2
        End Operator

        Public Shared Operator <>(object1 As DBObject, object2 As DBObject) As Boolean
            Return object1 IsNot object2
        End Operator
    End Class

    Public Class Layout
        Inherits DBObject
        Friend ReadOnly Block As BlockTableRecord
        Private mLayoutName As String
        Private mTabOrder As Integer

        Friend Sub New(name As String, tabOrder As Integer, block As BlockTableRecord)
            MyBase.New("LAYOUT")
            mLayoutName = name
            mTabOrder = tabOrder
            Me.Block = block
        End Sub

        Public Property LayoutName As String
            Get
                Return mLayoutName
            End Get
            Friend Set(value As String)
                ' The setter is Friend, so plug-in code can rename only through
                ' LayoutManager.RenameLayout here, whereas AutoCAD's Layout.LayoutName can be set
                ' on a layout opened for write.
                mLayoutName = value
                NotifyModified()
            End Set
        End Property

        Public Property TabOrder As Integer
            Get
                Return mTabOrder
            End Get
            Set(value As Integer)
                mTabOrder = value
                NotifyModified()
            End Set
        End Property

        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return Block.ObjectId
            End Get
        End Property
    End Class

    ''' <summary>A layout's block: the ids of the entities drawn on it.</summary>
    Public Class BlockTableRecord
        Inherits DBObject
        Friend ReadOnly Entities As New List(Of ObjectId)

        Friend Sub New()
            MyBase.New("BLOCK_RECORD")
        End Sub

        Public Function GetEnumerator() As BlockTableRecordEnumerator
            Return New BlockTableRecordEnumerator(Entities)
        End Function
    End Class

    Public Class Table
        Inherits DBObject
        Friend ReadOnly Values(,) As Object

        Friend Sub New(values(,) As Object)
            MyBase.New("ACAD_TABLE")
            Me.Values = values
        End Sub

        Public ReadOnly Property Cells As CellRange
            Get
                Return New CellRange(Values)
            End Get
        End Property
    End Class

    Public Class CellRange
        Private ReadOnly Values(,) As Object

        Friend Sub New(values(,) As Object)
            Me.Values = values
        End Sub

        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
            Get
                Return New Cell With {.Value = Values(row, column)}
            End Get
        End Property
    End Class

    Public Class Cell
        Public Property Value As Object
    End Class

    ''' <summary>The layout dictionary: names, compared as AutoCAD does without case, to ids.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Friend ReadOnly Entries As New SortedDictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New()
            MyBase.New("DICTIONARY")
        End Sub

        Public Function GetEnumerator() As DbDictionaryEnumerator
            Return New DbDictionaryEnumerator(Entries.Select(Function(entry) New DBDictionaryEntry(entry.Key, entry.Value)))
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Friend Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>Walks a copy of an object's items, so the object may change meanwhile.</summary>
    Public MustInherit Class ItemEnumerator(Of T)
        Implements IDisposable
        Private ReadOnly Items As IEnumerator(Of T)

        Protected Sub New(items As IEnumerable(Of T))
            Me.Items = items.ToList().GetEnumerator()
        End Sub

        Public Function MoveNext() As Boolean
            Return Items.MoveNext()
        End Function

        Public ReadOnly Property Current As T
            Get
                Return Items.Current
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DbDictionaryEnumerator
        Inherits ItemEnumerator(Of DBDictionaryEntry)

        Friend Sub New(items As IEnumerable(Of DBDictionaryEntry))
            MyBase.New(items)
        End Sub
    End Class

    Public Class BlockTableRecordEnumerator
        Inherits ItemEnumerator(Of ObjectId)

        Friend Sub New(items As IEnumerable(Of ObjectId))
            MyBase.New(items)
        End Sub
    End Class

    Public Class ObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property DBObject As DBObject

        Friend Sub New(changed As DBObject)
            DBObject = changed
        End Sub
    End Class

    Public Class ObjectErasedEventArgs
        Inherits ObjectEventArgs
        Public ReadOnly Property Erased As Boolean

        Friend Sub New(changed As DBObject, erased As Boolean)
            MyBase.New(changed)
            Me.Erased = erased
        End Sub
    End Class

    Public Class LayoutEventArgs
        Inherits EventArgs
        Public ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A drawing's database: a new one holds Model and two paper layouts, Model current.</summary>
    Public Class Database
        Private Shared LastHandle As Long
        Friend ReadOnly Layouts As New DBDictionary
        Friend CurrentLayout As Layout
        Public Event ObjectAppended(sender As Object, e As ObjectEventArgs)
        Public Event ObjectUnappended(sender As Object, e As ObjectEventArgs)
        Public Event ObjectErased(sender As Object, e As ObjectErasedEventArgs)

        Friend Sub New()
            Append(Layouts)
            CurrentLayout = AddLayout("Model", 0)
            AddLayout("Layout1", 1)
            AddLayout("Layout2", 2)
        End Sub

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return Layouts.ObjectId
            End Get
        End Property

        Public ReadOnly Property TransactionManager As New TransactionManager

        Friend Function Append(newObject As DBObject) As ObjectId
            ' LastHandle is Shared, so handles are numbered across every database in the process
            ' and no two drawings here ever share one, while AutoCAD gives each drawing its own
            ' handle sequence, where the same handle can recur in two drawings.
            LastHandle += 1
            newObject.Handle = LastHandle
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(newObject))
            Return newObject.ObjectId
        End Function

        Friend Function AddLayout(name As String, tabOrder As Integer) As Layout
            Dim block As New BlockTableRecord
            Append(block)
            Dim newLayout As New Layout(name, tabOrder, block)
            Layouts.Entries.Add(name, Append(newLayout))
            Return newLayout
        End Function

        Friend Sub EraseObject(erasedObject As DBObject)
            erasedObject.Erased = True
            RaiseEvent ObjectErased(Me, New ObjectErasedEventArgs(erasedObject, True))
        End Sub

        Friend Function LayoutsInTabOrder() As List(Of Layout)
            Return Layouts.Entries.Values.Select(Function(id) CType(id.Target, Layout)).OrderBy(Function(item) item.TabOrder).ToList()
        End Function
    End Class

    Public NotInheritable Class HostApplicationServices
        ''' <summary>The database that commands act on; the host sets it to the active drawing's.</summary>
        Public Shared Property WorkingDatabase As Database
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        ''' <summary>Opens the object an id points at; as in AutoCAD, a null or erased id fails.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            ' The mode is ignored, so an object opened ForRead can still be changed here, whereas
            ' AutoCAD throws when code modifies an object it opened only for read.
            If id.IsNull OrElse id.IsErased Then Throw New InvalidOperationException("No object to open at " & id.ToString() & ".")
            Return id.Target
        End Function

        ''' <summary>Changes apply as they are made: there is nothing to commit or to roll back.</summary>
        Public Sub Commit()
        End Sub

        ''' <summary>
        ''' Disposing does nothing, so changes made without Commit stay, whereas AutoCAD aborts an
        ''' uncommitted transaction on Dispose and rolls its changes back.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Acts on the working database, that is on the active drawing.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager
        Public Event LayoutSwitched(sender As Object, e As LayoutEventArgs)

        Private Shared ReadOnly Property Db As Database
            Get
                Return HostApplicationServices.WorkingDatabase
            End Get
        End Property

        Public Property CurrentLayout As String
            Get
                Return Db.CurrentLayout.LayoutName
            End Get
            Set(value As String)
                Db.CurrentLayout = Find(value)
                RaiseEvent LayoutSwitched(Me, New LayoutEventArgs(Db.CurrentLayout.LayoutName))
            End Set
        End Property

        Public ReadOnly Property LayoutCount As Integer
            Get
                Return Db.Layouts.Entries.Count
            End Get
        End Property

        ''' <summary>The null id when no layout has that name.</summary>
        Public Function GetLayoutId(name As String) As ObjectId
            Dim id As New ObjectId
            Db.Layouts.Entries.TryGetValue(name, id)
            Return id
        End Function

        Public Function CreateLayout(name As String) As ObjectId
            CheckNewName(name, Nothing)
            Return Db.AddLayout(name, Db.LayoutsInTabOrder().Last().TabOrder + 1).ObjectId
        End Function

        Public Sub CloneLayout(sourceName As String, newName As String, tabOrder As Integer)
            Dim source = Find(sourceName)
            CheckNewName(newName, Nothing)
            Dim copy = Db.AddLayout(newName, tabOrder)
            ' Tables are the only entities the stand-in holds.
            For Each id In source.Block.Entities
                copy.Block.Entities.Add(Db.Append(New Table(CType(id.Target, Table).Values)))
            Next
        End Sub

        Public Sub RenameLayout(oldName As String, newName As String)
            Dim renamed = Find(oldName)
            If renamed.TabOrder = 0 Then Throw New InvalidOperationException("The model layout keeps its name.")
            CheckNewName(newName, renamed)
            Db.Layouts.Entries.Remove(oldName)
            Db.Layouts.Entries.Add(newName, renamed.ObjectId)
            renamed.LayoutName = newName
        End Sub

        ''' <summary>When the current layout goes, the first one left after Model becomes current.</summary>
        Public Sub DeleteLayout(name As String)
            Dim deleted = Find(name)
            If deleted.TabOrder = 0 Then Throw New InvalidOperationException("The model layout can't be deleted.")
            Db.Layouts.Entries.Remove(name)
            If Db.CurrentLayout Is deleted Then
                Dim left = Db.LayoutsInTabOrder()
                CurrentLayout = left(Math.Min(1, left.Count - 1)).LayoutName
            End If
            Db.EraseObject(deleted)
        End Sub

        Private Function Find(name As String) As Layout
            Dim id = GetLayoutId(name)
            ' This and the other checks throw ArgumentException or InvalidOperationException,
            ' whereas AutoCAD reports such failures with its own
            ' Autodesk.AutoCAD.Runtime.Exception carrying an error status, so handlers written for
            ' these types do not match AutoCAD.
            If id.IsNull Then Throw New ArgumentException("No layout is named " & name & ".")
            Return CType(id.Target, Layout)
        End Function

        Private Sub CheckNewName(name As String, renamed As Layout)
            If String.IsNullOrWhiteSpace(name) OrElse name.Length > 255 OrElse name.IndexOfAny("<>/\"":;?*|,=`".ToCharArray()) >= 0 Then
                Throw New ArgumentException("Invalid layout name: " & name)
            End If
            Dim taken = GetLayoutId(name)
            If Not taken.IsNull AndAlso taken.Target IsNot renamed Then Throw New ArgumentException("A layout is named " & name & " already.")
        End Sub
    End Class
End Namespace
