Imports Autodesk.AutoCAD.DatabaseServices
Imports PELREDEX_AutoCAD

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One host for every test, as a user has it: the host stand-in loads the plug-in once, outside
''' development mode, and each step runs on its window thread.
''' </summary>
Public Module Session
    Public ReadOnly Output As New StringWriter
    Private Loaded As Boolean

    Public Sub Load()
        If Loaded Then Exit Sub
        Loaded = True
        LayoutPalette.My.MySettings.Default.NameFilters = ""
        Console.SetOut(TextWriter.Synchronized(Output))
        Host.Start(GetType(LayoutPalette.Commands).Assembly.Location)
    End Sub

    ''' <summary>
    ''' A new drawing, the typed host commands run on it, and the palette open on it in tab order
    ''' with every row shown. The test's own call sets development mode: it starts behind the
    ''' licence.
    ''' </summary>
    Public Function Open(ParamArray typed() As String) As LayoutPalette.ucLayouts
        Load()
        LayoutPalette.Commands.DevelopmentMode = True
        Host.Run("NEW")
        For Each line In typed
            Host.Run(line)
        Next
        If Not PaletteShown() Then Host.Run("LAYOUTPALETTE")
        Dim palette = LayoutPalette.Commands.LayoutControl
        Press(palette.LayoutGridView, Keys.Escape)
        Click(palette, App.Resources.StringTable.GetString52())
        Click(palette, 1)
        Settle()
        Return palette
    End Function

    Public Function PaletteShown() As Boolean
        Dim shown As Boolean
        Ui(Sub() shown = LayoutPalette.Commands.Palette IsNot Nothing AndAlso LayoutPalette.Commands.Palette.Visible)
        Return shown
    End Function

    Public Sub Ui(action As Action)
        Host.OnWindowThread(action)
    End Sub

    ''' <summary>Lets the notifier's batch (500 ms) close.</summary>
    Public Sub Settle()
        Threading.Thread.Sleep(800)
        Ui(Sub()
           End Sub)
    End Sub

    ''' <summary>Raises a control's protected event method, as the input it stands for does.</summary>
    Public Sub Raise(target As Object, method As String, args As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(target, {args})
    End Sub

    Public Sub Press(target As Control, key As Keys)
        Ui(Sub() Raise(target, "OnKeyDown", New KeyEventArgs(key)))
    End Sub

    ''' <summary>Types a name into a row's cell in edit mode (F2) and commits it.</summary>
    Public Sub Rename(grid As DataGridView, row As Integer, name As String)
        Ui(Sub()
               grid.CurrentCell = grid.Rows(row).Cells(0)
               Raise(grid, "OnKeyDown", New KeyEventArgs(Keys.F2))
               grid.EditingControl.Text = name
               grid.EndEdit()
           End Sub)
    End Sub

    ''' <summary>Clicks the context menu's item with that tag, or the saved filter with that text.</summary>
    Public Sub Click(palette As LayoutPalette.ucLayouts, item As Object)
        Ui(Sub() Raise(palette.mnuFilter, "OnItemClicked", New ToolStripItemClickedEventArgs(palette.mnuFilter.Items.Cast(Of ToolStripItem).First(Function(entry) If(entry.Tag, entry.Text).Equals(item)))))
    End Sub

    ''' <summary>
    ''' Runs a step that opens a dialog, types the answer into it when one is given, accepts it,
    ''' and returns its caption (Nothing when no dialog opened).
    ''' </summary>
    Public Function Answering([step] As Action, Optional answer As String = Nothing) As String
        Dim caption As String = Nothing
        Ui(Sub()
               Dim watcher As New Timer With {.Interval = 50}
               AddHandler watcher.Tick, Sub()
                                            Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(form) form.Modal)
                                            If dialog Is Nothing Then Exit Sub
                                            watcher.Stop()
                                            caption = dialog.Text
                                            If answer IsNot Nothing Then dialog.Controls.OfType(Of TextBox).First().Text = answer
                                            dialog.AcceptButton.PerformClick()
                                        End Sub
               watcher.Start()
               [step]()
               watcher.Dispose()
           End Sub)
        Return caption
    End Function

    ''' <summary>The visible rows' names, top down.</summary>
    Public Function Rows(palette As LayoutPalette.ucLayouts) As String()
        Dim names As String() = Nothing
        Ui(Sub() names = palette.LayoutGridView.Rows.Cast(Of DataGridViewRow).Where(Function(row) row.Visible).Select(Function(row) CStr(row.Cells(0).Value)).ToArray())
        Return names
    End Function

    ''' <summary>The active drawing's layout names in tab order.</summary>
    Public Function Drawing() As String()
        Dim names As String() = Nothing
        Ui(Sub()
               Using trans = Commons1.NewTrans()
                   Dim layouts = New AcadDrawing(Commons1.ThisDatabase(), trans).Layouts(OpenMode.ForRead).Values.Cast(Of ObjectId).Select(Function(id) CType(trans.GetObject(id, OpenMode.ForRead), Layout))
                   names = layouts.OrderBy(Function(layout) layout.TabOrder).Select(Function(layout) layout.LayoutName).ToArray()
               End Using
           End Sub)
        Return names
    End Function

    Public Function CurrentLayout() As String
        Dim name As String = Nothing
        Ui(Sub() name = LayoutManager.Current.CurrentLayout)
        Return name
    End Function
End Module
