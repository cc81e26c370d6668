' Tracks the layouts of the active drawing and turns AutoCAD database and layout events into
' batched, higher-level events. AllLayoutsIntoRegister attaches document, layout-switch, database
' and per-layout handlers; eraseAllLayoutsFromRegister detaches them and sets the register to
' Nothing, the only state in which registration runs again. Low-level handlers feed
' OnLayoutChange, which queues object ids and starts a 500 ms timer. The tick raises Added,
' Modified or ObjectErased once per id, then CurrentLayoutChanged and ChangesDone. Activating
' another document, or closing the last one, tears the register down and rebuilds it.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports PELREDEX_AutoCAD.Commons1
Imports App.Resources

Public Class LayoutsChangeNotifier

#Region "Layout Change Watcher"

    ''' <summary>
    ''' While this timer is enabled a batch is open; OnLayoutChange tests Enabled to decide whether
    ''' a new batch starts.
    ''' </summary>
    Private BatchTimer As New System.Windows.Forms.Timer
    Private ChangeWasUndone As Boolean

    ''' <summary>
    ''' Pending ids for the current batch are keyed by the ObjectId string, so each layout appears
    ''' at most once per collection; OnTimerEvent replaces all three with new collections after
    ''' reporting.
    ''' </summary>
    Private AddedLayoutIds As New Collection
    Private ErasedLayoutIds As New Collection
    Private ModifiedLayoutIds As New Collection

    Public Event DocActivate(NewDoc As Document)
    Public Event CurrentLayoutChanged()
    Public Event AreChanging()
    Public Event ChangesDone()
    Public Event Modified(Layout As Layout)
    Public Event ObjectErased(LayoutID As ObjectId)
    Public Event Added(Layout As Layout)


    Private Docs As DocumentCollection = Core.Application.DocumentManager
    ''' <summary>
    ''' Doc becomes Nothing after the last document closes, which lets OnDocActivate treat any newly
    ''' activated document as a change.
    ''' </summary>
    Private Doc As Document = ThisDocument()
    Private Db As Database

    Private LayoutManager1 As LayoutManager

    ''' <summary>
    ''' A Nothing register means nothing is subscribed and AllLayoutsIntoRegister may register
    ''' again.
    ''' </summary>
    Private RegisteredLayoutsIds As Collection

    ''' <summary>
    ''' Freeze stops all watching, and because the register is Nothing afterwards, Start can resume
    ''' it.
    ''' </summary>
    Public Sub Freeze()
        If Not RegisteredLayoutsIds Is Nothing Then
            eraseAllLayoutsFromRegister()
        End If
    End Sub
    Private Sub eraseAllLayoutsFromRegister()
        If Not Doc Is Nothing AndAlso Not Doc.IsDisposed Then
            If Not RegisteredLayoutsIds Is Nothing Then
                Dim tr As Transaction = NewTrans(Db)
                ' If no transaction can be opened, the jump skips every handler removal and only
                ' discards the register.
                If tr Is Nothing Then GoTo Cmt
                Using tr
                    For Each LayoutId In RegisteredLayoutsIds
                        Dim LayoutToErase As Layout
                        Dim LayoutToErase_Id As ObjectId
                        LayoutToErase_Id = LayoutId
                        Try
                            LayoutToErase = tr.GetObject(LayoutToErase_Id, OpenMode.ForRead)
                            ' True keeps the id in the register while it is being enumerated; the
                            ' whole register is set to Nothing at the end instead.
                            eraseLayoutFromRegister(LayoutToErase, True)
                        Catch ex As Exception
                        End Try

                    Next
                    tr.Commit()
                End Using
            End If
            ' Database handlers are removed whenever the document is still open, even if the
            ' register was already Nothing.
            Try
                RemoveHandler Db.ObjectAppended, AddressOf OnObjectAppendedEvent
                RemoveHandler Db.ObjectUnappended, AddressOf OnObjectUnappendedEvent
                RemoveHandler Db.ObjectErased, AddressOf OnObjectErasedEvent

            Catch ex As Exception
            End Try
        End If
        ' Document-level and layout-switch handlers are removed whatever the document's state.
        RemoveHandler Core.Application.DocumentManager.DocumentActivated, AddressOf OnDocActivate
        RemoveHandler Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf OnDocClose
        Try
            If Not LayoutManager1 Is Nothing Then RemoveHandler LayoutManager1.LayoutSwitched, AddressOf OnCurrentLayoutChanged
        Catch ex As Exception
        End Try

Cmt:
        RegisteredLayoutsIds = Nothing
    End Sub

    Public Sub New()
        Start()
    End Sub

    Public Sub Start()
        AllLayoutsIntoRegister()
    End Sub

    ''' <summary>
    ''' This does nothing unless the register is Nothing, so a teardown must come first and handlers
    ''' are never attached twice. FreezeMode keeps only the document and layout-switch handlers and
    ''' clears Doc and Db, so a later activation can rebuild the full watch.
    ''' </summary>
    Private Sub AllLayoutsIntoRegister(Optional FreezeMode As Boolean = False)
        If RegisteredLayoutsIds Is Nothing Then

            RegisteredLayoutsIds = New Collection
            AddHandler Core.Application.DocumentManager.DocumentActivated, AddressOf OnDocActivate
            AddHandler Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf OnDocClose

            LayoutManager1 = LayoutManager.Current
            AddHandler LayoutManager1.LayoutSwitched, AddressOf OnCurrentLayoutChanged

            If FreezeMode Then
                Doc = Nothing
                Db = Nothing
            Else
                Doc = ThisDocument()
                Db = ThisDatabase()
                If Not Doc Is Nothing Then
                    ' First ensure that we are on the correct database
                    Doc = ThisDocument()
                    Db = ThisDatabase()
                    RegisteredLayoutsIds = New Collection
                    AddHandler Db.ObjectAppended, AddressOf OnObjectAppendedEvent
                    AddHandler Db.ObjectUnappended, AddressOf OnObjectUnappendedEvent
                    AddHandler Db.ObjectErased, AddressOf OnObjectErasedEvent
                    ' Populate the layouts register
                    Dim tr As Transaction = NewTrans()
                    Using tr
                        ' Every layout in the layout dictionary is read and registered, which
                        ' attaches its Modified and ModifyUndone handlers.
                        Dim LayoutDict As DBDictionary = tr.GetObject(ThisDatabase.LayoutDictionaryId, OpenMode.ForRead)
                        For Each de As DBDictionaryEntry In LayoutDict
                            Dim Id As ObjectId = de.Value
                            Dim Layout1 As Layout = tr.GetObject(Id, OpenMode.ForRead)
                            addLayoutToRegister(Layout1)
                        Next
                        tr.Commit()
                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detaches both per-layout handlers; with DoNoEraseFromHere True the id stays in the register.
    ''' Errors such as a missing key are swallowed.
    ''' </summary>
    Private Sub eraseLayoutFromRegister(Layout As Layout, Optional DoNoEraseFromHere As Boolean = False)
        Try
            If Not DoNoEraseFromHere Then RegisteredLayoutsIds.Remove(Layout.ObjectId.ToString)
            RemoveHandler Layout.Modified, AddressOf OnLayoutModified
            RemoveHandler Layout.ModifyUndone, AddressOf OnLayoutModified

        Catch ex As Exception
        End Try
    End Sub

    Private Sub addLayoutToRegister(Layout As Layout)
        Try
            ' The key check prevents a second subscription when a layout already registered is
            ' appended again.
            If Not RegisteredLayoutsIds.Contains(Layout.ObjectId.ToString) Then
                RegisteredLayoutsIds.Add(Layout.ObjectId, Layout.ObjectId.ToString)
                AddHandler Layout.Modified, AddressOf OnLayoutModified
                AddHandler Layout.ModifyUndone, AddressOf OnLayoutModified
            End If
        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "Events"


    ' Changed document
    Private Sub OnDocActivate(sender As Object, e As DocumentCollectionEventArgs)

        ' The rebuild is skipped when the watched document is already active; after the last
        ' document closed Doc is Nothing, so any activation passes.
        If Doc Is ThisDocument() Then Exit Sub
        Try
            eraseAllLayoutsFromRegister()
            ' Pending changes belong to the previous document, so they are dropped before
            ' registering against the active one.
            ClearPendingChanges()
            AllLayoutsIntoRegister()

            RaiseEvent DocActivate(Doc)

            ' Outside development mode, and only when a document is active, the license is
            ' rechecked on each document switch.
            If Not Commands.DevelopmentMode AndAlso Not Doc Is Nothing Then Commands.LicenseInfo.CheckLicenseOrTrial(False, 0, False)

        Catch ex As Exception
            MsgBox(StringTable.GetString20())
        End Try


    End Sub

    Private Sub ClearPendingChanges()
        AddedLayoutIds.Clear()
        ErasedLayoutIds.Clear()
        ModifiedLayoutIds.Clear()
    End Sub

    ' Closing a document
    Private Sub OnDocClose(sender As Object, e As DocumentCollectionEventArgs)
        ' This acts only when the last open document is being destroyed; the watcher is then
        ' rebuilt in FreezeMode and subscribers receive Nothing.
        If Docs.Count <> 1 Then Exit Sub
        Try
            eraseAllLayoutsFromRegister()
            ClearPendingChanges()
            AllLayoutsIntoRegister(True)
            RaiseEvent DocActivate(Nothing)
        Catch ex As Exception

        End Try

    End Sub
    Private Sub OnCurrentLayoutChanged(sender As Object, e As LayoutEventArgs)
        If Doc Is Nothing Then Exit Sub
        LogDebug(StringTable.GetString21() & e.Name)
        ' Called with no layouts, this only opens a batch, so the switch is reported through
        ' CurrentLayoutChanged and ChangesDone when the timer fires.
        OnLayoutChange()

    End Sub

    ' ObjectErased
    Private Sub OnObjectErasedEvent(sender As Object, e As ObjectErasedEventArgs)

        Try
            ' The conversion fails for objects that are not layouts and the exception is
            ' swallowed, so only layouts reach the queue.
            Dim Layout1 As Layout = e.DBObject
            eraseLayoutFromRegister(Layout1, False)
            LogDebug(StringTable.GetString22())
            ' With e.Erased False the layout was unerased, so it is queued as added and reported
            ' again.
            If e.Erased Then
                OnLayoutChange(Nothing, Layout1)
            Else
                OnLayoutChange(Layout1)
            End If

        Catch ex As Exception
        End Try

    End Sub
    ' ObjectAppended
    Private Sub OnObjectAppendedEvent(sender As Object, e As ObjectEventArgs)
        Try
            Dim Layout1 As Layout = e.DBObject
            ' Registering the new layout attaches its Modified handlers, so later edits to it are
            ' also batched.
            addLayoutToRegister(Layout1)
            LogDebug(StringTable.GetString23())
            OnLayoutChange(Layout1)
        Catch ex As Exception
        End Try
    End Sub

    ' ObjectUnAppended
    Private Sub OnObjectUnappendedEvent(sender As Object, e As ObjectEventArgs)
        Try
            Dim Layout1 As Layout = e.DBObject
            eraseLayoutFromRegister(Layout1)

            LogDebug(StringTable.GetString24())

            ' An unappended layout is queued as erased, like a deleted one.
            OnLayoutChange(Nothing, Layout1)


        Catch ex As Exception
        End Try

    End Sub


    Private Sub OnLayoutModified(sender As Object, e As EventArgs)
        If Doc Is Nothing Then Exit Sub
        LogDebug(StringTable.GetString25())
        ' The sender is the layout that raised Modified or ModifyUndone, queued as modified.
        OnLayoutChange(, , sender)
    End Sub

    Private Sub OnLayoutChange(Optional Layout As Layout = Nothing, Optional LayoutErased As Layout = Nothing, Optional LayoutModified As Layout = Nothing, Optional ChangeUndone As Boolean = False)

        ' Only the first change of a batch raises AreChanging and attaches the tick handler; later
        ' changes just add ids until the tick.
        If BatchTimer.Enabled Then
        Else
            RaiseEvent AreChanging()
            BatchTimer.Enabled = True
            BatchTimer.Interval = 500
            AddHandler BatchTimer.Tick, AddressOf OnTimerEvent

        End If
        ' Adding an existing key raises an error that Resume Next ignores, so three Modified
        ' events for one layout in a batch leave one entry and produce one Modified event later.
        On Error Resume Next
        If Not Layout Is Nothing Then
            AddedLayoutIds.Add(Layout.ObjectId, Layout.ObjectId.ToString)
        End If
        If Not LayoutErased Is Nothing Then
            ErasedLayoutIds.Add(LayoutErased.ObjectId, LayoutErased.ObjectId.ToString)
        End If
        If Not LayoutModified Is Nothing Then
            ModifiedLayoutIds.Add(LayoutModified.ObjectId, LayoutModified.ObjectId.ToString)
        End If
        ChangeWasUndone = ChangeUndone
        On Error GoTo 0

    End Sub

#End Region

#Region "High level events"

    ' This event acts as a buffer in order to raise only one round of events per batch of changes

    Private Sub OnTimerEvent(sender As Object, e As EventArgs)
        ' While the system variable named by the string table is nonzero, the tick returns with
        ' its handler attached and the timer running, so reporting is retried every 500 ms until
        ' it reads zero.
        If Core.Application.GetSystemVariable(StringTable.GetString26()) <> 0 Then
            Exit Sub
        End If
        RemoveHandler BatchTimer.Tick, AddressOf OnTimerEvent

        ' Unsubscribing before raising events means changes made by subscribers while handling
        ' them are not queued; registration is restored at the end.
        eraseAllLayoutsFromRegister()
        Try
            Dim Tr As Transaction = NewTrans()
            Using Tr
                ' Erased ids are reported first and removed from the other two lists, so a layout
                ' added and then erased within one batch raises only ObjectErased.
                For Each LayoutId In ErasedLayoutIds
                    Dim Layout1 As ObjectId = LayoutId
                    ' An id queued as erased but no longer erased, as after an undo, raises
                    ' nothing in this loop.
                    If Layout1.IsErased Then
                        RaiseEvent ObjectErased(Layout1)
                        If ModifiedLayoutIds.Contains(Layout1.ToString) Then
                            ModifiedLayoutIds.Remove(Layout1.ToString)
                        End If
                        If AddedLayoutIds.Contains(Layout1.ToString) Then
                            AddedLayoutIds.Remove(Layout1.ToString)
                        End If
                    End If

                Next
                ' An added layout that is erased by now is reported as erased; otherwise Added is
                ' raised and its pending modification is dropped, so one layout never raises both
                ' Added and Modified.
                For Each LayoutId In AddedLayoutIds
                    Dim Layout1 As ObjectId = LayoutId

                    If Layout1.IsErased Then
                        If ModifiedLayoutIds.Contains(Layout1.ToString) Then ModifiedLayoutIds.Remove(Layout1.ToString)
                        RaiseEvent ObjectErased(Layout1)

                    Else
                        Dim LayoutUp As Layout = Tr.GetObject(Layout1, OpenMode.ForRead)
                        RaiseEvent Added(LayoutUp)
                        If ModifiedLayoutIds.Contains(Layout1.ToString) Then ModifiedLayoutIds.Remove(Layout1.ToString)
                    End If
                Next
                ' Only modifications of layouts neither added nor erased in this batch remain.
                For Each LayoutId In ModifiedLayoutIds
                    Dim Layout1 As ObjectId = LayoutId
                    If Layout1.IsErased Then
                        RaiseEvent ObjectErased(Layout1)
                    Else
                        Dim LayoutUp As Layout = Tr.GetObject(Layout1, OpenMode.ForRead)
                        RaiseEvent Modified(LayoutUp)
                    End If
                Next
            End Using
            ' If any step above throws, these two events are skipped, but the lists are still
            ' reset, the register restored and the timer stopped.
            RaiseEvent CurrentLayoutChanged()
            RaiseEvent ChangesDone()
        Catch ex As Exception
        End Try
        AddedLayoutIds = New Collection

        ErasedLayoutIds = New Collection
        ModifiedLayoutIds = New Collection
        AllLayoutsIntoRegister()
        ' Disabling the timer closes the batch, so the next change raises AreChanging again.
        BatchTimer.Enabled = False
        LogDebug(StringTable.GetString27())

    End Sub



#End Region

    Public Sub LogDebug(EventName As String)
    End Sub


End Class
