' Palette control that lists the drawing's layouts in a grid, with the TabOrder 0 layout as row 0,
' frozen at the top and skipped by most row loops. It tracks the drawing through
' LayoutsChangeNotifier events and palette show and hide. User actions become layout operations:
' selecting activates, editing a cell renames, Add clones with a numbered name, Delete removes,
' and drag-and-drop reorders rows and writes grid positions back as TabOrder. A Freeze counter,
' raised around changes made by code, keeps SelectionChanged and notifier callbacks from echoing
' them back. Filter patterns, row height and palette width persist in My.Settings.
Option Explicit On
Imports App.Resources
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports PELREDEX_AutoCAD.Commons1
Imports Layout = Autodesk.AutoCAD.DatabaseServices.Layout

Partial Public Class ucLayouts
	Public Sub ClearVariables()
		mFreeze = 0
	End Sub

	''' <summary>
	''' A counter behind a Boolean. True raises it and freezes the notifier; False lowers it, never
	''' below 0, and restarts the notifier when the count was positive. Reading gives True while the
	''' count is above zero, e.g. True, True, False leaves 1 and Freeze still True.
	''' </summary>
	Public Property Freeze() As Boolean
		Get
			Return (mFreeze > 0)
		End Get
		Set(value As Boolean)
			If value Then
				DoFreeze(True)
			Else
				If mFreeze > 0 Then DoFreeze(False)
			End If
			mFreeze += IIf(value, +1, -1)
			If mFreeze < 0 Then mFreeze = 0
		End Set
	End Property
	''' <summary>
	''' Starts at 1, so a new control ignores events until ClearVariables or a palette Show lowers
	''' it.
	''' </summary>
	Private mFreeze As Integer = 1
	''' <summary>
	''' Win32 call used by RefreshLayoutTabs: a window handle stops that window from painting, and
	''' IntPtr.Zero releases the lock.
	''' </summary>
	Public Declare Function LockWindowUpdate Lib "user32.dll" (ByVal hWndLock As IntPtr) As Boolean

	Private WithEvents mNotifier As LayoutsChangeNotifier = New LayoutsChangeNotifier
	''' <summary>
	''' Read from Commands.Palette when this control is constructed; its StateChanged event and
	''' KeepFocus property are used below.
	''' </summary>
	Private WithEvents mParent As Autodesk.AutoCAD.Windows.PaletteSet = Commands.Palette
	''' <summary>
	''' 有變更是否反應於ActiveSpace的ACAD.SDI
	''' </summary>
	Private mRefreshingLayoutTabs As Boolean
	''' <summary>
	''' Stops LayoutGridView_RowHeightChanged from treating heights set by code as a user resize
	''' that rescales the font.
	''' </summary>
	Private _suppressRowHeightChanged As Boolean
	Private DelayRefreshTimer As New Timer
	Private GridStyleH_Edit As DataGridViewCellStyle
	Private GridStyleH_Readonly As DataGridViewCellStyle

	''' <summary>
	''' Holds the show-all value (GetString52), the title-block value (GetString92) or
	''' comma-separated wildcard patterns; FilterRow and CreateMenuFilter read it.
	''' </summary>
	Private _FilterString As String = StringTable.GetString52()
	''' <summary>
	''' 0 sorts by tab order, 1 by name ascending and 2 by name descending; menu tags 1 to 3 select
	''' these.
	''' </summary>
	Private _SortMode As Byte = 0
	''' <summary>
	''' The row that carries the 7-pixel drag-handle divider; Nothing when no row below row 0 is
	''' selected.
	''' </summary>
	Private _MouseDownRowCache As DataGridViewRow = Nothing
	''' <summary>
	''' Set from the first MouseMove of a drag until the drop or mouse-up. Its Y tells DragDrop
	''' whether a drop outside any row lies above or below the start.
	''' </summary>
	Private _MouseDownEventArgs As MouseEventArgs
	''' <summary>
	''' Armed by a left click on the drag handle; the next MouseMove starts the drag.
	''' </summary>
	Private _DragPending As Boolean
	''' <summary>
	''' Selected visible rows under the handle, collected by MouseMove and moved as one block by
	''' DragDrop.
	''' </summary>
	Private _MoveLayouts As New Collection

	Private Sub DoFreeze(ByVal value As Boolean)
		If value Then
			mNotifier.Freeze()
			Exit Sub
		End If
		mNotifier.Start()
	End Sub

	''' <summary>
	''' Freeze 為 True 表示不更新LayoutList, Freeze False 一切如常.
	''' </summary>
	Private Sub mParent_StateChanged(sender As Object, e As Autodesk.AutoCAD.Windows.PaletteSetStateEventArgs) Handles mParent.StateChanged
		' Palette state events raised while RefreshLayoutTabs runs are ignored. Showing reloads
		' the grid before lowering the freeze count; hiding raises it, so a hidden palette does
		' not follow the drawing.
		If mRefreshingLayoutTabs Then Exit Sub
		Dim VisibleNow As Boolean = (e.NewState = Autodesk.AutoCAD.Windows.StateEventIndex.Show)
		If VisibleNow Then
			ReLoad(Nothing, Nothing)
			Freeze = False
		Else
			Freeze = True
		End If
	End Sub
#Region "Notifier傳來的訊息"
	Private Sub mNotifier_CurrentLayoutChanged() Handles mNotifier.CurrentLayoutChanged
		' A layout change made elsewhere ends any rename in progress without activating the
		' current row, even while frozen.
		If LayoutGridView_EditMode Then LayoutGridView_Mode(ActivateOnLeave:=False)
		If Freeze Then Exit Sub
		Using trans = NewTrans
			' The current layout is looked up by name and its row reselected; SelectLayout freezes
			' itself, so the selection does not activate the layout again.
			Dim objId = LayoutHelpers.GetCurrentLayoutId()
			Dim objLayout = CType(trans.GetObject(objId, OpenMode.ForRead), Layout)
			FindLayoutRow(objLayout)
			SelectLayout()
		End Using
	End Sub

	Private Sub mNotifier_AreChanging() Handles mNotifier.AreChanging
	End Sub

	Private Sub DelayRefreshDone()
		Me.Enabled = True
		DelayRefreshTimer.Enabled = False
		Me.Focus()
	End Sub

	''' <summary>
	''' Re-enables the control and re-sorts, except during editing, so rows are not reordered under
	''' an open cell editor.
	''' </summary>
	Private Sub mNotifier_ChangesDone() Handles mNotifier.ChangesDone
		Me.Enabled = True
		If Not LayoutGridView_EditMode Then
			SortGrid()
			Me.Focus()
		End If
	End Sub
	''' <summary>
	''' 改變開啟的ACAD.SDI時才會執行激發
	''' </summary>
	''' <remarks></remarks>
	Private Sub mNotifier_DocActivate(ByVal doc As Document) Handles mNotifier.DocActivate
		' With no active document the control is hidden; any other document gets a full reload of
		' its layouts.
		If doc Is Nothing Then
			Me.Visible = False
		Else
			Me.Visible = True
			ReLoad(Nothing, Nothing)
		End If
	End Sub
	''' <summary>
	''' 有新的Layout加入
	''' </summary>
	''' <remarks></remarks>
	Private Sub mNotifier_Added(ByVal Layout As Layout) Handles mNotifier.Added
		' FindLayoutRow skips row 0. An existing row is reused; only a layout not yet listed gets a
		' new row and a recount.
		Dim row As DataGridViewRow = FindLayoutRow(Layout)
		If row Is Nothing Then
			row = LayoutGridView.Rows(LayoutGridView.Rows.Add())
			' Tag holds the layout's ObjectId; the find, sort, filter and save routines reach the
			' layout through it.
			row.Tag = Layout.ObjectId
			row.Resizable = DataGridViewTriState.False
			DisplayCount()
		End If

		AssignRowValues(Layout, row)
	End Sub
	''' <summary>
	''' 刪除Layout
	''' </summary>
	''' <remarks></remarks>
	Private Sub mNotifier_ObjectErased(ByVal objId As ObjectId) Handles mNotifier.ObjectErased
		Dim row As DataGridViewRow = FindLayoutRowById(objId)
		If row IsNot Nothing Then
			' Removing the row can change the selection; Freeze keeps SelectionChanged from
			' activating another layout.
			Freeze = True
			LayoutGridView.Rows.Remove(row)
			DisplayCount()
			Freeze = False
		End If
	End Sub
	''' <summary>
	''' 改變Layout的性質, 如Name
	''' </summary>
	''' <remarks></remarks>
	Private Sub mNotifier_Modified(ByVal Layout As Layout) Handles mNotifier.Modified
		Dim row As DataGridViewRow = FindLayoutRow(Layout)
		If row IsNot Nothing Then
			AssignRowValues(Layout, row)
		End If
	End Sub
#End Region

	Friend Function GetActivateButton() As Button
		Return cmdActivate
	End Function

	Private Sub cmdActivate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdActivate.Click
		' The button disappears once activation returns LicensedStatus; otherwise it stays for
		' another try.
		If Commands.LicenseInfo.EnterActivationKey(StringTable.GetString39(), 0L) = Commands.LicensedStatus Then
			cmdActivate.Visible = False
		End If
	End Sub

	Private Sub ucLayouts_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
		If Not Commands.DevelopmentMode AndAlso Commands.LicenseInfo.Licensed(False, False, True) <> Commands.LicensedStatus Then
			Me.cmdActivate.Visible = True
		End If
		CreateMenuFilter()
		LayoutHelpers.HighlightStyle = LayoutGridView.DefaultCellStyle.Clone
		' Heights below 8 are replaced by 16, matching the floor of 8 that RowHeightChanged keeps.
		If My.Settings.RowHeight < 8 Then My.Settings.RowHeight = 16

		If Commands.DevelopmentMode Then
			LayoutHelpers.HighlightStyle.BackColor = Color.FromArgb(147, 112, 219)
			LayoutHelpers.HighlightStyle.SelectionBackColor = Color.FromArgb(97, 62, 169)
			LayoutGridView.RowTemplate.Height = 16
			My.Settings.RowHeight = 16
			LayoutGridView.CellBorderStyle = DataGridViewCellBorderStyle.None
		End If
		' Separate clones let edit mode switch the default style to white and back to the
		' ButtonFace read-only style without touching the original.
		GridStyleH_Edit = LayoutGridView.DefaultCellStyle.Clone
		GridStyleH_Readonly = LayoutGridView.DefaultCellStyle.Clone
		GridStyleH_Edit.BackColor = Color.White
		GridStyleH_Readonly.BackColor = Color.FromKnownColor(KnownColor.ButtonFace)
		LayoutGridView.BackColor = Color.FromKnownColor(KnownColor.ButtonFace)
		LayoutGridView.DefaultCellStyle = GridStyleH_Readonly
	End Sub

#Region "預設就讀顯示"
	Private Sub LayoutGridView_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles LayoutGridView.DoubleClick
		If LayoutGridView_EditMode = False Then
			' Double-clicking enters edit mode first when needed, then opens the editor on the
			' current cell.
			_LayoutGridView_EditModeDo(True)
		End If
		LayoutGridView.BeginEdit(True)
	End Sub

	Private Sub LayoutGridView_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles LayoutGridView.SelectionChanged
		' Selecting a row activates its layout, except while frozen (selection set by code) or
		' while editing, where multi-select must not switch layouts.
		If Freeze Then Exit Sub
		If LayoutGridView_EditMode Then Exit Sub
		ActivateCurrentRow(Nothing, Nothing)
	End Sub
	Private Sub LayoutGridView_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles LayoutGridView.MouseHover
		' Focus moves to the grid on hover so keys reach it, except while the host's text window
		' is displayed.
		If Autodesk.AutoCAD.ApplicationServices.Application.DisplayTextScreen Then Exit Sub
		LayoutGridView.Focus()
	End Sub
	Private Sub LayoutGridView_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles LayoutGridView.Resize
		' The column fills the width less 10 pixels, and the palette width is saved as FormWidth
		' for the next cmdLayoutPalette.
		LayoutGridView.Columns(0).Width = LayoutGridView.Width - 10
		My.Settings.FormWidth = Commands.Palette.Size.Width
		My.Settings.Save()
	End Sub
#End Region
#Region "ReLoad() ReLoadChangedElements()"
	Private Sub ReLoad(ByVal sender As Object, ByVal e As EventArgs)
		' Rebuilds from scratch. The rows are cleared first, so ReLoadChangedElements finds
		' nothing to keep and adds a row for every layout in the dictionary.
		Freeze = True
		LayoutGridView.Rows.Clear()
		_LayoutGridView_EditModeDo(False)
		If ThisDocument() Is Nothing Then
			Freeze = False
			Exit Sub
		End If
		ReLoadChangedElements()
		' Sorting puts the TabOrder 0 layout at index 0, which the rest of the control treats as
		' row 0, freezing it here and skipping it elsewhere.
		SortGrid()
		LayoutGridView.Rows(0).Frozen = True
		LayoutGridView.Rows(0).DividerHeight = 2

		SelectLayout()
		Freeze = False
		' The filter runs after unfreezing; a row whose layout cannot be opened makes RunFilter
		' call ReLoad again.
		RunFilter()
	End Sub
	''' <summary>
	''' Two passes in one locked transaction. First, existing rows below row 0 are refreshed, or
	''' collected for removal when their layout is erased. Then each dictionary layout whose id
	''' string is not among the kept ones gets a new row.
	''' </summary>
	Private Sub ReLoadChangedElements()
		' Prepare to omit unwanted changes
		Dim deletedRows As New Collection
		Dim preserveObjects As New Collection
		Dim trans = NewTrans
		_suppressRowHeightChanged = True
		Using lock = ThisDocument.LockDocument
			Using trans
				For Each row As DataGridViewRow In LayoutGridView.Rows
					If (row.Index <> 0) Then ' Ignore Model Space
						Dim objId As ObjectId = row.Tag
						Dim rowLayout = CType(trans.GetObject(objId, OpenMode.ForRead), Layout)
						If rowLayout.IsErased Then
							deletedRows.Add(row)
						Else
							AssignRowValues(rowLayout, row)
							' The key is the id string, so the second pass can test membership
							' with Contains.
							preserveObjects.Add(rowLayout, rowLayout.ObjectId.ToString)
						End If
					End If
				Next
				' Do the deletion of invalid rows
				For Each row As DataGridViewRow In deletedRows
					' Rows are removed only after the first loop, because removing them inside
					' that For Each would change the collection being enumerated.
					LayoutGridView.Rows.Remove(row)
				Next
				Dim RowIndex = 0
				' Open the Layout dictionary
				Dim LayoutDictionary As DBDictionary = trans.GetObject(ThisDatabase.LayoutDictionaryId, OpenMode.ForRead)
				For Each dicEntry In LayoutDictionary
					Dim objId = dicEntry.Value
					Dim layo = CType(trans.GetObject(objId, OpenMode.ForRead), Layout)
					If Not (preserveObjects.Contains(layo.ObjectId.ToString)) Then
						RowIndex = LayoutGridView.Rows.Add
						Dim newRow = LayoutGridView.Rows(RowIndex)
						newRow.Resizable = DataGridViewTriState.False
						_suppressRowHeightChanged = True
						AssignRowValues(layo, newRow)
					End If
				Next
			End Using
		End Using
		_suppressRowHeightChanged = False

		' Row 0 gets the stored height; the other rows are sized when the selection changes, by
		' LayoutGridView_SelectionChangedDivider.
		LayoutGridView.Rows(0).Height = My.Settings.RowHeight
		DisplayCount()
	End Sub

	''' <summary>
	''' Writes the layout's id and name into the row. The layout named by GetString35 becomes
	''' read-only, so cmdDelete skips it, and is drawn white on black and left resizable. Other
	''' layouts are highlighted when HasTitleBlock finds a title block.
	''' </summary>
	Private Sub AssignRowValues(ByVal currLayout As Layout, ByVal row As DataGridViewRow)
		' Static, so the style is built on the first call and shared by later calls.
		Static GridStyle_ReadOnlyLayout As DataGridViewCellStyle
		If GridStyle_ReadOnlyLayout Is Nothing Then
			GridStyle_ReadOnlyLayout = New DataGridViewCellStyle
			GridStyle_ReadOnlyLayout.BackColor = Color.Black
			GridStyle_ReadOnlyLayout.ForeColor = Color.White
		End If
		row.Tag = currLayout.ObjectId
		row.Cells("LayoutName").Value = currLayout.LayoutName
		If currLayout.LayoutName = StringTable.GetString35() Then
			row.Resizable = DataGridViewTriState.True
			row.ReadOnly = True
			row.DefaultCellStyle = GridStyle_ReadOnlyLayout
		Else
			If LayoutHelpers.HasTitleBlock(currLayout) Then
				LayoutHelpers.HighlightRow(row, True)
			End If
		End If
	End Sub

#End Region
#Region "SelectLayout() FindLayoutRow() FindLayoutRowById()"
	''' <summary>
	''' Runs under Freeze so selecting by code does not activate a layout. Unlike FindLayoutRow it
	''' checks row 0 too, so that row can be selected; with no match nothing changes.
	''' </summary>
	Private Sub SelectLayout()
		Freeze = True
		Dim objId As ObjectId = LayoutHelpers.GetCurrentLayoutId()
		Dim currentLayoutRow As DataGridViewRow = Nothing
		For Each row As DataGridViewRow In LayoutGridView.Rows
			Dim rowObjId = CType(row.Tag, ObjectId)
			If rowObjId = objId Then
				currentLayoutRow = row
				Exit For
			End If
		Next

		If currentLayoutRow IsNot Nothing Then
			currentLayoutRow.Selected = True
			' Setting CurrentCell throws for a cell in a row hidden by the filter, and the current
			' cell is then cleared instead.
			Try
				LayoutGridView.CurrentCell = currentLayoutRow.Cells(0)
			Catch ex As Exception
				LayoutGridView.CurrentCell = Nothing
			End Try
		End If
		Freeze = False
	End Sub
	''' <summary>
	''' 找出是否已存在, 回傳DataGridViewRow
	''' </summary>
	Private Function FindLayoutRow(ByVal layout As Layout) As DataGridViewRow
		Dim currentLayoutRow As DataGridViewRow = Nothing
		For Each row As DataGridViewRow In LayoutGridView.Rows
			If row.Index <> 0 Then
				Dim RowObjId = CType(row.Tag, ObjectId)
				If RowObjId = layout.ObjectId Then
					currentLayoutRow = row
					Exit For
				End If
			End If
		Next
		Return currentLayoutRow
	End Function
	''' <summary>
	''' 找出是否已存在, 回傳DataGridViewRow
	''' </summary>
	Private Function FindLayoutRowById(ByVal objId As ObjectId) As DataGridViewRow
		Dim currentLayoutRow As DataGridViewRow = Nothing
		For Each row As DataGridViewRow In LayoutGridView.Rows
			If row.Index <> 0 Then
				Dim RowObjId = CType(row.Tag, ObjectId)
				If RowObjId = objId Then
					currentLayoutRow = row
					Exit For
				End If
			End If
		Next
		Return currentLayoutRow
	End Function
#End Region

#Region "Sort"
	Private Sub SortGrid()
		' Mono's Sort(column, direction) raises no SortCompare, and its Sort(IComparer) moves rows while
		' it compares and drops the current cell; so the rows are put in SortCompare's order first,
		' the grid takes that order, and the current cell is set back as the control's own change.
		Dim current = LayoutGridView.CurrentCell
		Dim ordered = LayoutGridView.Rows.Cast(Of DataGridViewRow).ToList
		ordered.Sort(Function(row1, row2)
						 ' The args carry the rows' current grid indexes, which SortCompare uses
						 ' to fetch each row's Tag.
						 Dim args As New DataGridViewSortCompareEventArgs(LayoutGridView.Columns("LayoutName"), row1.Cells(0).Value, row2.Cells(0).Value, row1.Index, row2.Index)
						 LayoutGridView_SortCompare(LayoutGridView, args)
						 Return args.SortResult
					 End Function)
		' This comparer returns the difference of the two rows' positions in the ordered list,
		' e.g. positions 2 and 5 give -3.
		LayoutGridView.Sort(Comparer(Of DataGridViewRow).Create(Function(row1, row2) ordered.IndexOf(row1) - ordered.IndexOf(row2)))
		' Freeze keeps the SelectionChanged raised by restoring the current cell from activating a
		' layout.
		Freeze = True
		LayoutGridView.CurrentCell = current
		Freeze = False
	End Sub
	''' <summary>
	''' The TabOrder 0 layout sorts first. Mode 0 orders by TabOrder and never returns 0, so equal
	''' orders count as less. Modes 1 and 2 compare upper-cased names character by character, e.g.
	''' "A10" comes before "A2" because "1" precedes "2".
	''' </summary>
	Private Sub LayoutGridView_SortCompare(ByVal sender As Object, ByVal e As DataGridViewSortCompareEventArgs) Handles LayoutGridView.SortCompare
		Dim objId1 As ObjectId = CType(LayoutGridView.Rows(e.RowIndex1).Tag, ObjectId)
		Dim objId2 As ObjectId = CType(LayoutGridView.Rows(e.RowIndex2).Tag, ObjectId)
		Dim layout1 As Layout
		Dim layout2 As Layout
		Using trans = NewTrans()
			layout1 = CType(trans.GetObject(objId1, OpenMode.ForRead), Layout)
			layout2 = CType(trans.GetObject(objId2, OpenMode.ForRead), Layout)

			If layout1.TabOrder = 0 Then
				e.SortResult = -1
			ElseIf layout2.TabOrder = 0 Then
				e.SortResult = 1
			Else
				If _SortMode = 0 Then
					e.SortResult = IIf(layout1.TabOrder > layout2.TabOrder, 1, -1)
				ElseIf _SortMode = 1 Then
					e.SortResult = StrComp(e.CellValue1.ToString.ToUpper, e.CellValue2.ToString.ToUpper)
				Else
					e.SortResult = StrComp(e.CellValue2.ToString.ToUpper, e.CellValue1.ToString.ToUpper)

				End If
			End If
			e.Handled = True
		End Using
	End Sub

#End Region
#Region "EditMode"
	''' <summary>
	''' Flips between read-only and edit mode whatever ActivateOnLeave is, which only decides whether
	''' leaving edit mode first activates the current row. Edit mode allows multi-select and F2 or
	''' keystroke editing.
	''' </summary>
	Private Sub LayoutGridView_Mode(Optional ByVal ActivateOnLeave As Boolean = True)
		If LayoutGridView_EditMode Then
			cmdEdit.Text = StringTable.GetString64()
			' Leaving edit mode: editing becomes code-only, the current row may be activated,
			' multi-select is dropped and the current layout reselected, all under Freeze; errors
			' in these steps are ignored.
			LayoutGridView.EditMode = DataGridViewEditMode.EditProgrammatically
			Freeze = True
			Try
				If ActivateOnLeave Then ActivateCurrentRow(Nothing, Nothing)
				LayoutGridView.MultiSelect = False
				SelectLayout()
			Catch ex As Exception
			End Try
			Freeze = False
			LayoutGridView.BackgroundColor = Color.FromKnownColor(KnownColor.ButtonFace)
			LayoutGridView.DefaultCellStyle = GridStyleH_Readonly
		Else
			cmdEdit.Text = StringTable.GetString66()
			LayoutGridView.MultiSelect = True
			LayoutGridView.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
			LayoutGridView.BackgroundColor = Color.FromKnownColor(KnownColor.ButtonFace)
			LayoutGridView.DefaultCellStyle = GridStyleH_Edit

		End If
		' While editing, the palette keeps focus so that typed keys reach the cell editor.
		mParent.KeepFocus = LayoutGridView_EditMode
		CreateMenuFilter()
	End Sub

	Private ReadOnly Property LayoutGridView_EditMode() As Boolean
		Get
			' Edit mode has no flag of its own; it is read from the grid's EditMode.
			Return (LayoutGridView.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2)
		End Get
	End Property
	Private Sub _LayoutGridView_EditModeDo(ByVal Value As Boolean)
		' Switches only when the requested state differs, e.g. Value True in read-only mode gives
		' True Xor False and a switch. Leaving edit mode this way activates the current row.
		If (Value Xor LayoutGridView_EditMode) Then LayoutGridView_Mode(True)
	End Sub

	Public Sub EndEditMode()
		_LayoutGridView_EditModeDo(False)
	End Sub
#End Region
#Region "KeyStroke"
	Private Sub LayoutGridView_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles LayoutGridView.KeyDown
		' F5 reloads, F2 enters edit mode and opens the editor, Escape leaves edit mode and
		' activates the current row, and Insert adds a layout only in edit mode.
		If e.KeyCode = Keys.F5 Then
			ReLoad(Nothing, Nothing)
			Exit Sub
		End If


		If e.KeyCode = Keys.F2 Then
			_LayoutGridView_EditModeDo(True)
			LayoutGridView.BeginEdit(True)
			Exit Sub
		End If

		If e.KeyCode = Keys.Escape Then
			_LayoutGridView_EditModeDo(False)
			Exit Sub
		End If

		If LayoutGridView_EditMode Then
			If e.KeyCode = Keys.Insert Then
				cmdAdd.PerformClick()
			End If
		End If

	End Sub
#End Region
#Region "Edit"
	Private Sub LayoutGridView_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles LayoutGridView.CellBeginEdit
		' Editing started by a keystroke also switches the control into edit mode.
		_LayoutGridView_EditModeDo(True)
	End Sub
	Private Sub LayoutGridView_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles LayoutGridView.CellValidating
		With LayoutGridView
			' Only a cell actually being edited is renamed; the freeze check also stops a
			' validation raised during this handler from renaming twice.
			If .IsCurrentCellInEditMode AndAlso Not Freeze Then
				Freeze = True
				Dim oldName As String
				Dim newName As String = e.FormattedValue.ToString.Trim
				Using lock = ThisDocument.LockDocument
					Using trans = NewTrans
						Dim objId As ObjectId = .Rows(e.RowIndex).Tag
						With CType(trans.GetObject(objId, OpenMode.ForWrite), Layout)
							oldName = .LayoutName
						End With
					End Using
					Try
						' A failed rename cancels validation and the edit. The GetString39 value,
						' and a name whose lookup throws, get the first message. A name that
						' already has a layout id gets the message ending in GetString70, and
						' other failures show no message.
						LayoutManager.Current.RenameLayout(oldName, newName)
					Catch ex As Exception
						e.Cancel = True
						If newName = StringTable.GetString39() Then
							MsgBox("我是Models-方程式" & newName & " 姓名不對...", MsgBoxStyle.OkOnly, StringTable.GetString69())
						Else
							Try
								If LayoutManager.Current.GetLayoutId(newName) <> Nothing Then
									MsgBox("我是Models-方程式" & newName & StringTable.GetString70(), MsgBoxStyle.OkOnly, StringTable.GetString69())
								End If
							Catch exx As Exception
								MsgBox("我是Models-方程式" & newName & " 姓名不對...", MsgBoxStyle.OkOnly, StringTable.GetString69())
							End Try
						End If
						.CancelEdit()
						.Focus()
					End Try
				End Using
				' The tabs are refreshed whether or not the rename succeeded.
				RefreshLayoutTabs()
				Freeze = False
			End If
		End With
	End Sub

#End Region
#Region "Activate Layout"

	Private Sub ActivateCurrentRow(ByVal sender As Object, ByVal e As EventArgs)
		' Freeze keeps the CurrentLayoutChanged notification raised by the switch from reselecting
		' rows.
		Freeze = True
		Dim nameToActivate As String = StringTable.GetString39()
		Using lock = ThisDocument.LockDocument
			Dim trans = NewTrans
			Using trans
				If LayoutGridView.CurrentRow IsNot Nothing Then
					Dim objId As ObjectId = LayoutGridView.CurrentRow.Tag
					' An erased layout leaves nameToActivate at its GetString39 default.
					Dim currentLayout = CType(trans.GetObject(objId, OpenMode.ForWrite), Layout)
					If Not currentLayout.IsErased Then nameToActivate = currentLayout.LayoutName
				End If
			End Using

			Try
				' LayoutManager works on the working database, so it is pointed at the active
				' document's database before the switch.
				HostApplicationServices.WorkingDatabase = ThisDatabase()
				If LayoutManager.Current.CurrentLayout <> StringTable.GetString39() Then
					LayoutManager.Current.CurrentLayout = nameToActivate
					ThisEditor().WriteMessage("Activated: " & nameToActivate & "   ")
				End If
				LayoutGridView.Focus()
			Catch ex As Exception ' any error probably means problems with layout name being incorrect
			End Try

		End Using
		Freeze = False
	End Sub
#End Region
#Region "Delete Layout(s)"
	Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click
		' Works in two phases: a transaction collects names and rows, and the layouts are deleted
		' by name after it closes. Only visible, selected, non-read-only rows count. A row whose
		' layout cannot be opened is only removed from the grid.
		Freeze = True
		Dim NamesToDelete As New List(Of String)
		Dim RowsToRemove As New List(Of DataGridViewRow)
		Dim DeleteFail As Boolean
		Dim errLayout As String = StringTable.GetString39()
		Using lock = ThisDocument.LockDocument

			Using trans = NewTrans
				For Each row As DataGridViewRow In LayoutGridView.SelectedRows
					If row.Visible And row.Selected And Not row.ReadOnly Then
						Dim currentLayout As Layout
						Try
							currentLayout = CType(trans.GetObject(CType(row.Tag, ObjectId), OpenMode.ForWrite), Layout)
						Catch ex As Exception
							currentLayout = Nothing
						End Try

						If currentLayout Is Nothing Then
							' 已刪除
							RowsToRemove.Add(row)
						ElseIf (LayoutManager.Current.LayoutCount = 2) Then
							' While LayoutManager reports 2 layouts, the row is refused and its
							' name added to the error text; the count is read before any deletion
							' in this handler.
							DeleteFail = True
							errLayout &= StringTable.GetString73() & currentLayout.LayoutName
						Else
							NamesToDelete.Add(currentLayout.LayoutName)
							RowsToRemove.Add(row)
						End If
					End If
				Next
			End Using

			For Each deleteName In NamesToDelete
				Try
					LayoutManager.Current.DeleteLayout(deleteName)
					ThisEditor().WriteMessage("Deleted: " & deleteName & "   ")
				Catch ex As Exception
					DeleteFail = True
					errLayout &= StringTable.GetString73() & deleteName
					' A failed deletion keeps its row: rows whose first cell equals the name are
					' taken off the removal list.
					RowsToRemove.RemoveAll(Function(row) CStr(row.Cells(0).Value) = deleteName)
				End Try
			Next
			' Holds both rows of already-erased layouts and rows of the layouts deleted above.
			If RowsToRemove.Count > 0 Then
				For Each row As DataGridViewRow In RowsToRemove
					Try
						' Grid removal failures are written to the command line instead of
						' stopping the loop.
						LayoutGridView.Rows.Remove(row)
					Catch ex As Exception
						Dim x As String = row.Cells(0).Value.ToString
						ThisEditor().WriteMessage("Layout (" & x & ") is in use and cannot be delete.  Reason:" & ex.Message & StringTable.GetString73())
					End Try
				Next ' row
			End If
			If DeleteFail Then MessageBox.Show("When there are one or more layouts, a Drawing must have at least one layout.  So I will keep one for you." & errLayout, StringTable.GetString69())
		End Using
		RefreshLayoutTabs()
		Freeze = False
	End Sub
#End Region
#Region "Add Layout"
	Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
		' Leaves edit mode first. At exactly 256 layouts it returns before Freeze is raised, so
		' the counter stays balanced.
		_LayoutGridView_EditModeDo(False)
		Dim CurrentLayout As Layout = Nothing
		If LayoutManager.Current.LayoutCount = 256 Then
			MsgBox("I can not work on more than 256 layouts...", , StringTable.GetString69())
			Exit Sub
		End If
		Freeze = True
		Dim NextLayoutNumber As Integer
		Dim NewLayoutName As String
		Dim AnchorLayout As Layout = Nothing
		Dim lo As LayoutManager = LayoutManager.Current
		Using lock = ThisDocument.LockDocument
			Using trans = NewTrans
				Try
					CurrentLayout = CType(trans.GetObject(lo.GetLayoutId(lo.CurrentLayout),
												 OpenMode.ForRead), Layout)
					' The TabOrder 0 layout, or a failed lookup, leaves CurrentLayout Nothing, and
					' then a new layout is created instead of cloned.
					If CurrentLayout.TabOrder = 0 Then CurrentLayout = Nothing
				Catch
				End Try

				' Workout the name required:
				If CurrentLayout Is Nothing Then
					NewLayoutName = StringTable.GetString79()
				Else
					NewLayoutName = CurrentLayout.LayoutName
				End If

				' The name is split on spaces and hyphens. A purely numeric name such as "3" sets
				' LayoutTokens to Nothing and counts on from 3. "Sheet 3" counts on from 3 with
				' the base "Sheet ", and any other name starts from 0.
				Dim LayoutTokens() As String = NewLayoutName.Split(New Char() {" "c, "-"c})
				AnchorLayout = CurrentLayout
				If LayoutTokens.Length = 1 Then
					If IsNumeric(NewLayoutName) Then
						AnchorLayout = CurrentLayout
						NextLayoutNumber = Val(NewLayoutName)
						LayoutTokens = Nothing
					End If
				Else
					If IsNumeric(LayoutTokens(LayoutTokens.Length - 1)) Then
						NextLayoutNumber = Val(LayoutTokens(LayoutTokens.Length - 1))
						AnchorLayout = CurrentLayout
						NewLayoutName = NewLayoutName.Remove(NewLayoutName.Length - LayoutTokens(LayoutTokens.Length - 1).Length)
					End If
				End If
				' Mirr is appended unless the base already ends in Mirr or matches GetString81,
				' e.g. "Plan" becomes "PlanMirr".
				If Not NewLayoutName Like "*Mirr" AndAlso Not NewLayoutName Like StringTable.GetString81() Then
					NewLayoutName &= "Mirr"
				End If

				' Workout the next value to use:
				Do
					NextLayoutNumber += 1
					Try
						Dim NewLayoutID As ObjectId
						If LayoutTokens Is Nothing Then
							NewLayoutID = lo.GetLayoutId(NextLayoutNumber.ToString)
						Else
							NewLayoutID = lo.GetLayoutId(NewLayoutName & NextLayoutNumber)
						End If
						' A null id means the name is free. An existing layout is remembered in
						' AnchorLayout, so the new tab goes after the last layout of the
						' sequence.
						If NewLayoutID.IsNull Then
							Exit Do
						Else
							AnchorLayout = TryCast(trans.GetObject(NewLayoutID, OpenMode.ForRead), Layout)
						End If
					Catch ex As Exception
						Exit Do
					End Try
				Loop
				' A purely numeric start keeps numeric names, e.g. "3" is followed by "4", with no
				' Mirr suffix.
				If LayoutTokens Is Nothing Then
					NewLayoutName = NextLayoutNumber.ToString
				Else
					NewLayoutName = NewLayoutName & NextLayoutNumber
				End If

				' Create the Layout:
				Dim newTabOrder As Integer
				' Without a current paper layout CreateLayout is used; otherwise the current
				' layout is cloned into the tab after the anchor.
				If CurrentLayout Is Nothing Then
					lo.CreateLayout(NewLayoutName)
				Else
					If AnchorLayout Is Nothing Then
						newTabOrder = CurrentLayout.TabOrder + 1
					Else
						newTabOrder = AnchorLayout.TabOrder + 1
					End If
					lo.CloneLayout(CurrentLayout.LayoutName,
								   NewLayoutName, newTabOrder)
				End If
				Dim newLayout = CType(trans.GetObject(lo.GetLayoutId(
								 NewLayoutName), OpenMode.ForRead), Layout)
				' A created layout keeps the tab order CreateLayout gave it, after the last tab.
				If CurrentLayout Is Nothing Then newTabOrder = newLayout.TabOrder
				newLayout.UpgradeOpen()
				newLayout.TabOrder = newTabOrder

				' Every other layout at or beyond the new tab order moves up one, e.g. inserting
				' at 3 shifts the old 3 and 4 to 4 and 5.
				If CurrentLayout IsNot Nothing Then
					Dim ThisDrawing As New PELREDEX_AutoCAD.AcadDrawing(ThisDatabase, trans)
					Dim acadDictionary = ThisDrawing.Layouts(OpenMode.ForRead)

					For Each dicEntry As DictionaryEntry In acadDictionary
						Dim objId = CType(dicEntry.Value, ObjectId)
						Dim layo = CType(trans.GetObject(objId, OpenMode.ForRead), Layout)
						' No need to bump the tab order for the new layout:
						If layo <> newLayout Then
							If layo.TabOrder >= newTabOrder Then
								layo.UpgradeOpen()
								layo.TabOrder += 1
							End If
						End If
					Next
				End If

				' Update the list view
				With LayoutGridView
					Dim RowIndex As Integer
					Dim Row As DataGridViewRow
					' The row goes after the anchor's row, or at the end when there is no anchor.
					If AnchorLayout Is Nothing Then
						RowIndex = .Rows.Add() ' It gets added at the end
						Row = .Rows(RowIndex)
					Else
						Dim anchorRow = FindLayoutRow(AnchorLayout)
						' It is inserted after the current layout
						.Rows.Insert(anchorRow.Index + 1)
						Row = .Rows(anchorRow.Index + 1)
					End If
					Row.Resizable = DataGridViewTriState.False
					AssignRowValues(newLayout, Row)
					.ClearSelection()
					Row.Selected = True
					.CurrentCell = Row.Cells(0)
				End With

				' Committed after the grid update, so an exception before this point discards the
				' layout changes.
				trans.Commit()
			End Using ' Trans

			' Make the new layout current
			lo.CurrentLayout = NewLayoutName
			ThisEditor().WriteMessage("Added: " & NewLayoutName & "   ")

		End Using 'lock

		RefreshLayoutTabs()
		Freeze = False
	End Sub

#End Region

	''' <summary>
	''' Runs under a paint lock on the host's main window with mRefreshingLayoutTabs set. It reads a
	''' Boolean property of an object reached through two late-bound gets on the COM application,
	''' writes False, then writes the original back, so the value ends unchanged. Exceptions are
	''' swallowed, and the lock and flag are released afterwards.
	''' </summary>
	Private Sub RefreshLayoutTabs()
		LockWindowUpdate(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle)
		mRefreshingLayoutTabs = True
		Try
			Dim OriginalValue As Boolean = CBool(CallByName(CallByName(CallByName(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, StringTable.GetString84(), CallType.Get), StringTable.GetString85(), CallType.Get), StringTable.GetString86(), CallType.Get))
			CallByName(CallByName(CallByName(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, StringTable.GetString84(), CallType.Get), StringTable.GetString85(), CallType.Get), StringTable.GetString86(), CallType.Let, False)
			CallByName(CallByName(CallByName(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, StringTable.GetString84(), CallType.Get), StringTable.GetString85(), CallType.Get), StringTable.GetString86(), CallType.Let, OriginalValue)
		Catch ex As Exception
		End Try
		mRefreshingLayoutTabs = False
		LockWindowUpdate(IntPtr.Zero)
		DisplayCount()
	End Sub

#Region "Disp the # of Layouts"
	''' <summary>
	''' The first text is overwritten at once by the visible and hidden counts. Row 0 is excluded
	''' and RunFilter never hides it, e.g. 6 rows with 1 hidden show 4 visible and 1 hidden.
	''' </summary>
	Private Sub DisplayCount()
		lbStatus.Text = CStr(LayoutGridView.RowCount - 1) & StringTable.GetString87()
		Dim HiddenCount As Integer
		For Each row As DataGridViewRow In LayoutGridView.Rows
			If row.Visible = False Then HiddenCount += 1
		Next
		lbStatus.Text = CStr(LayoutGridView.RowCount - 1 - HiddenCount) & StringTable.GetString88() & CStr(HiddenCount) & StringTable.GetString89()
	End Sub
#End Region
#Region "Context Menu Filter"

	''' <summary>
	''' Rebuilds the whole menu each time, with Tag types marking roles. String tags are built-in
	''' filters and saved filters have no Tag. Integer tags are commands (0 edit filter, 1 to 3 sort
	''' modes, 5 reload, 7 save order), and -1 marks separators.
	''' </summary>
	Private Sub CreateMenuFilter()
		Dim theMenu As ContextMenuStrip = mnuFilter

		theMenu.Items.Clear()

		Dim newTsmi As ToolStripMenuItem = CType(theMenu.Items.Add(StringTable.GetString90()), ToolStripMenuItem)
		newTsmi.Tag = StringTable.GetString52()

		If Commands.DevelopmentMode Then
			newTsmi = CType(theMenu.Items.Add(StringTable.GetString91()), ToolStripMenuItem)
			newTsmi.Tag = StringTable.GetString92()
		End If

		Dim newTss As ToolStripSeparator
		For Each filter As String In My.Settings.NameFilters.Split(New Char() {";"c})
			filter = filter.Trim
			If filter <> StringTable.GetString39() Then theMenu.Items.Add(filter.Trim)
		Next
		' A separator follows the saved filters only if at least one was added beyond the 1 or 2
		' built-in items.
		If mnuFilter.Items.Count > If(Commands.DevelopmentMode, 2, 1) Then
			newTss = New ToolStripSeparator
			theMenu.Items.Add(newTss)
			newTss.Tag = -1
		End If

		newTsmi = CType(theMenu.Items.Add(StringTable.GetString93()), ToolStripMenuItem)
		newTsmi.Tag = 0

		' seperator
		newTss = New ToolStripSeparator
		theMenu.Items.Add(newTss)
		newTss.Tag = -1

		newTsmi = CType(theMenu.Items.Add(StringTable.GetString94()), ToolStripMenuItem)
		newTsmi.Tag = 1
		If _SortMode = 0 Then newTsmi.Checked = True

		newTsmi = CType(theMenu.Items.Add(StringTable.GetString95()), ToolStripMenuItem)
		newTsmi.Tag = 2
		If _SortMode = 1 Then newTsmi.Checked = True

		newTsmi = CType(theMenu.Items.Add(StringTable.GetString96()), ToolStripMenuItem)
		newTsmi.Tag = 3
		If _SortMode = 2 Then newTsmi.Checked = True

		' seperator
		newTss = New ToolStripSeparator
		theMenu.Items.Add(newTss)
		newTss.Tag = -1

		newTsmi = CType(theMenu.Items.Add(StringTable.GetString7()), ToolStripMenuItem)
		newTsmi.ShortcutKeys = Keys.F5
		newTsmi.Tag = 5

		newTsmi = CType(theMenu.Items.Add(StringTable.GetString97()), ToolStripMenuItem)
		newTsmi.Tag = 7
		' The first non-command item whose Tag or Text equals the current filter is checked.
		For Each tsi As ToolStripItem In theMenu.Items
			If TypeName(tsi.Tag) <> "Integer" Then
				If tsi.Tag = _FilterString OrElse tsi.Text = _FilterString Then
					newTsmi = CType(tsi, ToolStripMenuItem)
					newTsmi.CheckOnClick = True
					newTsmi.Checked = True
					Exit For
				End If
			End If
		Next
		theMenu = Nothing
	End Sub
	Private Sub mnuFilter_ItemClicked(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs) Handles mnuFilter.ItemClicked
		Select Case CInt(mnuFilter.Tag)
			Case Else
				' Integer tags run commands. Any other item sets the filter string, taking the
				' item's Text or its Tag depending on how the Tag compares with GetString39.
				If TypeName(e.ClickedItem.Tag) = "Integer" Then
					Select Case e.ClickedItem.Tag
						Case 0
							Dim msgPrompt As String = "For filtering purposes, separate them with commas e.g. *ass*, *ine*, abc*, *xyz"
							' The prompt shows the current filter, or the show-all value when the
							' title-block filter is active; the returned text is saved and applied
							' only when it differs from GetString39.
							Dim NewFilter = InputBox("Enter the wild cards:" & vbCrLf & msgPrompt, StringTable.GetString69(), IIf(_FilterString = StringTable.GetString92(), StringTable.GetString52(), _FilterString))
							If NewFilter = StringTable.GetString39() Then
								Exit Sub
							Else
								_FilterString = NewFilter
								SaveFilter()
								RunFilter()
							End If
						Case 1
							_SortMode = 0
							SortGrid()
						Case 2
							_SortMode = 1
							SortGrid()
						Case 3
							_SortMode = 2
							SortGrid()
						Case 4
							_LayoutGridView_EditModeDo(Not LayoutGridView_EditMode)
						Case 5
							ReLoad(Nothing, Nothing)
						Case 7
							' Writes the grid's present order, including a name sort, into the
							' drawing's tab order.
							SaveToTabOrders()
					End Select
				Else
					If e.ClickedItem.Tag = StringTable.GetString52() Then
						_FilterString = StringTable.GetString52()
					ElseIf e.ClickedItem.Tag = StringTable.GetString92() Then
						_FilterString = StringTable.GetString92()
					Else
						_FilterString = IIf(e.ClickedItem.Tag = StringTable.GetString39(), e.ClickedItem.Text, e.ClickedItem.Tag)
					End If
					RunFilter()
				End If
		End Select
		CreateMenuFilter()
	End Sub
	''' <summary>
	''' Rewrites NameFilters in its stored order: an entry matching the current filter, ignoring
	''' case, takes the current spelling; otherwise the filter is appended. Each entry is prefixed
	''' with GetString101, then RemovePrefix drops the first character. Example: entries a* and b*
	''' with filter B* stay two entries, the second now B*; filter c* adds a third.
	''' </summary>
	Private Sub SaveFilter()
		Dim newFilters As String = StringTable.GetString39()
		Dim found As Boolean
		For Each Filter As String In My.Settings.NameFilters.Split(New Char() {";"c})
			Filter = Filter.Trim
			If Filter <> StringTable.GetString39() Then
				If Filter.ToUpper = _FilterString.ToUpper Then
					newFilters = newFilters & StringTable.GetString101() & _FilterString
					found = True
				Else
					newFilters = newFilters & StringTable.GetString101() & Filter
				End If
			End If
		Next
		If Not found Then newFilters = newFilters & StringTable.GetString101() & _FilterString
		newFilters = LayoutHelpers.RemovePrefix(newFilters, 1)
		My.Settings.NameFilters = newFilters
	End Sub

	Private Sub mnuFilter_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles mnuFilter.KeyDown
		' Delete on a selected saved filter removes every stored entry whose trimmed text equals
		' the item's text, rebuilds the setting as SaveFilter does and removes the menu item.
		If e.KeyCode = Keys.Delete Then
			For Each tsi As ToolStripItem In mnuFilter.Items
				If tsi.Selected Then
					If TypeName(tsi.Tag) <> "Integer" Then
						If tsi.Tag = StringTable.GetString39() Then
							Try
								Dim tsmi = CType(tsi, ToolStripMenuItem)
								Dim nameFilterstring = My.Settings.NameFilters
								Dim nameFilter() = nameFilterstring.Split(New Char() {";"c})
								nameFilterstring = StringTable.GetString39()
								For Each nameFilterr As String In nameFilter
									If nameFilterr.Trim <> tsmi.Text Then
										nameFilterstring &= StringTable.GetString101() & nameFilterr
									End If
								Next
								nameFilterstring = LayoutHelpers.RemovePrefix(nameFilterstring, 1)
								My.Settings.NameFilters = nameFilterstring
								mnuFilter.Items.Remove(tsmi)
								Exit Sub
							Catch exx As Exception
							End Try
						End If
					End If
				End If
			Next
		End If
	End Sub
	''' <summary>
	''' Hides rows whose layout fails FilterRow and leaves row 0 visible. If a row's layout cannot
	''' be opened, the grid is reloaded, which runs this filter again at its end, and this pass
	''' stops.
	''' </summary>
	Public Sub RunFilter()
		Using trans = NewTrans
			For Each row As DataGridViewRow In LayoutGridView.Rows
				If row.Index <> 0 Then
					Try
						Dim currentLayout As Layout = trans.GetObject(CType(row.Tag, ObjectId),
														   OpenMode.ForRead)
						row.Visible = FilterRow(currentLayout)
					Catch ex As Exception
						ReLoad(Nothing, Nothing)
						Exit Sub
					End Try
				End If
			Next
			DisplayCount()
		End Using
	End Sub

	''' <summary>
	''' The show-all value accepts everything. The title-block value accepts layouts where
	''' HasTitleBlock finds a table and highlights their rows. Anything else is a comma-separated
	''' list of Like patterns, trimmed and upper-cased and matched against the upper-cased name,
	''' e.g. "*ass*, abc*" accepts "Glass-1".
	''' </summary>
	Private Function FilterRow(ByVal Layout As Layout, Optional ByVal updateray As Object = Nothing) As Boolean
		If _FilterString = StringTable.GetString52() Then
			Return True
		ElseIf _FilterString = StringTable.GetString92() Then
			Dim isHighlighted As Boolean = LayoutHelpers.HasTitleBlock(Layout)
			LayoutHelpers.HighlightRow(FindLayoutRow(Layout), isHighlighted)
			Return isHighlighted
		Else
			Dim StringArray() As String = _FilterString.Split(","c)
			For Each pattern In StringArray
				pattern = pattern.Trim.ToUpper
				If Layout.LayoutName.ToUpper Like pattern Then Return True
			Next
		End If
		Return False
	End Function
#End Region
#Region "LayoutGridView_MouseDown Movelayouts()"
	Private Function GetDataGridViewRow(ByVal dgv As DataGridView, ByVal location As Point) As DataGridViewRow
		' Retrieve the location of the mouse pointer relative to the DataGridView
		With dgv
			' Drag events report screen coordinates, so the point is converted to client
			' coordinates first; a hit outside any row gives RowIndex -1 and Nothing.
			Dim pt As Point = .PointToClient(location)
			' Get the row that corresponds to the Y-coordinate of the mouse
			Dim RowIndex = .HitTest(pt.X, pt.Y).RowIndex
			If RowIndex < 0 Then
				Return Nothing
			Else
				Return .Rows(RowIndex)
			End If
		End With
	End Function

	''' <summary>
	''' This second SelectionChanged handler acts only when no drag is under way. The last selected
	''' row below row 0 gets a 7-pixel divider and is made taller by the same amount; that strip is
	''' the drag handle. All other rows are reset to the stored height; row 0 keeps the 2-pixel
	''' divider from ReLoad and adds it, as the row-height handler does.
	''' </summary>
	Private Sub LayoutGridView_SelectionChangedDivider(ByVal sender As Object, ByVal e As EventArgs) Handles LayoutGridView.SelectionChanged
		If _MouseDownEventArgs Is Nothing Then
			_MouseDownRowCache = Nothing
			' Suppressing height events keeps these code-set heights from rescaling the font.
			_suppressRowHeightChanged = True
			For Each row As DataGridViewRow In LayoutGridView.Rows
				' Each selected row below row 0 overwrites the cache, so the last one in grid
				' order gets the handle. Example with RowHeight 16: ordinary rows are 16, row 0
				' with its 2-pixel divider is 18 and the handle row is 23.
				If row.Selected AndAlso row.Index > 0 Then _MouseDownRowCache = row
				If row.Index > 0 Then row.DividerHeight = 0
				row.Height = My.Settings.RowHeight + row.DividerHeight
			Next
			If _MouseDownRowCache IsNot Nothing Then
				_MouseDownRowCache.DividerHeight = 7
				_MouseDownRowCache.Height = _MouseDownRowCache.Height + _MouseDownRowCache.DividerHeight
			End If
			_suppressRowHeightChanged = False
		End If
	End Sub

	Private Sub LayoutGridView_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles LayoutGridView.MouseMove
		' The first move after an armed click starts the drag. The move args are kept, which also
		' pauses the divider handler, and the collected rows are reselected. DoDragDrop then runs
		' with the first selected row as data, though DragDrop itself works from _MoveLayouts.
		If _DragPending Then
			_DragPending = False
			_MouseDownEventArgs = e
			For Each row As DataGridViewRow In _MoveLayouts
				row.Selected = True
			Next
			LayoutGridView.DoDragDrop(LayoutGridView.SelectedRows(0), DragDropEffects.Move)
		Else
			If _MouseDownRowCache IsNot Nothing Then
				Dim CurrentRow As DataGridViewRow = Nothing
				Dim hit As DataGridView.HitTestInfo
				hit = LayoutGridView.HitTest(e.X, e.Y)
				If hit.RowIndex > 0 Then CurrentRow = LayoutGridView.Rows(hit.RowIndex)
				If CurrentRow IsNot Nothing AndAlso CurrentRow Is _MouseDownRowCache Then
					' Offset is the distance from the pointer to the row's bottom edge. Example: a
					' row at Y 40 with height 23 and the pointer at Y 60 gives 3, inside the
					' 7-pixel divider, so the move cursor shows.
					Dim offset = CurrentRow.Height + hit.RowY - e.Y
					If offset < CurrentRow.DividerHeight Then
						LayoutGridView.Cursor = Cursors.SizeAll
					Else
						LayoutGridView.Cursor = Cursors.Default
					End If
				Else
					LayoutGridView.Cursor = Cursors.Default
				End If

				' The move list is rebuilt on each move: all selected visible rows while the move
				' cursor is shown, otherwise empty.
				_MoveLayouts.Clear()
				If LayoutGridView.Cursor = Cursors.SizeAll Then
					For Each rr As DataGridViewRow In LayoutGridView.Rows
						If rr.Selected And rr.Visible Then _MoveLayouts.Add(rr)
					Next
				End If
			End If
		End If
	End Sub

	Private Sub LayoutGridView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles LayoutGridView.MouseDown
		' Only a left press while the move cursor shows arms the drag.
		If LayoutGridView.Cursor = Cursors.SizeAll AndAlso e.Button = System.Windows.Forms.MouseButtons.Left Then
			_DragPending = True
		End If
	End Sub

	Private Sub LayoutGridView_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles LayoutGridView.MouseUp
		_DragPending = False
		_MouseDownEventArgs = Nothing
	End Sub

	Private Sub LayoutGridView_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles LayoutGridView.DragEnter
		e.Effect = DragDropEffects.Move
	End Sub

	Private Sub LayoutGridView_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles LayoutGridView.DragDrop
		' A drop outside any row goes after row 0 when it is above the drag start, and at the end
		' otherwise. Dropping onto a selected row cancels, and any other drop puts the rows after
		' the target row.
		Freeze = True
		Dim p = LayoutGridView
		Dim InsertAfter As Integer = -1
		Dim ClosestRow As DataGridViewRow = GetDataGridViewRow(LayoutGridView, New Point(e.X, e.Y))
		If ClosestRow Is Nothing Then
			If p.PointToClient(New Point(e.X, e.Y)).Y < _MouseDownEventArgs.Y Then ' start of the list
				InsertAfter = 0
				ClosestRow = p.Rows(0)
			Else
				ClosestRow = p.Rows(p.Rows.Count - 1)
				InsertAfter = -1
			End If
		Else
			If ClosestRow.Selected Then
				GoTo DropDone
			Else
				InsertAfter = ClosestRow.Index
			End If
		End If

		Dim rowtemplate As DataGridViewRow
		For Each rowtemplate In _MoveLayouts
			' Copies are inserted in list order, each after the previous one, and then the
			' originals are removed, so the block keeps its internal order; the copies carry the
			' Tag and name.
			Dim newRow As DataGridViewRow = DirectCast(rowtemplate.Clone(), DataGridViewRow)
			'传输行数据
			newRow.Tag = rowtemplate.Tag
			newRow.Cells(0).Value = rowtemplate.Cells(0).Value

			If InsertAfter = -1 Then ' 加後
				p.Rows.Add(newRow)
			Else
				p.Rows.Insert(InsertAfter + 1, newRow)
				InsertAfter += 1
			End If
			newRow.Selected = True
		Next

		For Each rowtemplate In _MoveLayouts
			p.Rows.Remove(rowtemplate)
		Next

		Dim firstRow = ClosestRow.Index

		' Finds the first visible, unfrozen row at or after the target for the scroll check;
		' running past the last row goes straight to the cleanup.
		Do
			If Not ClosestRow.Frozen AndAlso ClosestRow.Visible Then Exit Do
			Try
				ClosestRow = p.Rows(ClosestRow.Index + 1)
			Catch ex As Exception
				GoTo DropDone
			End Try
		Loop
		firstRow = ClosestRow.Index

		' The range comes from MoveRowsGetNewDisplayedIndex; if the first displayed row lies
		' outside it, the grid scrolls to firstRow so the moved rows stay in view.
		Dim bottomRow As Integer = MoveRowsGetNewDisplayedIndex(LayoutGridView, firstRow, _MoveLayouts.Count + 1)
		If bottomRow = -1 Then
			bottomRow = p.Rows.Count - 1 ' set destination at the bottom of the grid.
		End If
		bottomRow = MoveRowsGetNewDisplayedIndex(LayoutGridView, bottomRow, 0 - p.DisplayedRowCount(False))
		If bottomRow = -1 Then
			bottomRow = firstRow
		ElseIf bottomRow > firstRow Then ' out of bounds
			bottomRow = firstRow
		End If

		' make sure direct neighbours are visible after move.
		If p.FirstDisplayedScrollingRowIndex < bottomRow OrElse _
			p.FirstDisplayedScrollingRowIndex > firstRow Then
			p.FirstDisplayedScrollingRowIndex = firstRow
		End If
		' The new grid order is written to the drawing as tab order.
		SaveToTabOrders()
		p = Nothing
DropDone:
		_MouseDownEventArgs = Nothing
		' The drag state is cleared and the divider pass reruns, so the handle moves to the last
		' selected row.
		LayoutGridView_SelectionChangedDivider(Nothing, Nothing)
		Freeze = False
	End Sub
	''' <summary>
	''' Attempts to move the current row either up or down by a certain number of rows.
	''' </summary>
	''' <param name="dv">Grid</param>
	''' <param name="startRowIdx">Index of the starting row.</param>
	''' <param name="moveByRows">Number of rows by which to move relative to startRowIdx</param>
	''' <returns>Index of row relative to startRowIdx by moveByRows
	''' number of visible rows. Returns -1 if result is out of grid
	''' row bounds.</returns>
	Private Function MoveRowsGetNewDisplayedIndex(ByVal dv As DataGridView, ByVal startRowIdx As Integer, ByVal moveByRows As Integer) As Integer
		' Counts only visible rows. Example: rows 0 to 5 with row 3 hidden, start 1 and move 2
		' lands on 4; start 4 and move -10 runs past row 0 and gives -1.
		Dim stepCount As Integer = 0
		Dim finalIdx As Integer
		Dim stepDirection As Integer = If((moveByRows < 0), -1, 1)

		If moveByRows = 0 Then
			' No movement so just return the starting index.
			finalIdx = startRowIdx
		Else
			While stepCount <> moveByRows
				startRowIdx += stepDirection

				' Check for out of bounds.
				If startRowIdx = -1 OrElse startRowIdx >= dv.Rows.Count Then
					' Invalid move.
					finalIdx = -1
					Return finalIdx
				Else
					If dv.Rows(startRowIdx).Visible Then stepCount += stepDirection
				End If
			End While
			finalIdx = startRowIdx
		End If

		Return finalIdx
	End Function

	''' <summary>
	''' Sets each layout's TabOrder to its row's index, skipping row 0, so hidden rows keep their
	''' place; e.g. rows Model, B, A give B 1 and A 2. Then commits and refreshes the tabs.
	''' </summary>
	Public Sub SaveToTabOrders()
		Using lock = ThisDocument.LockDocument
			Using trans = NewTrans
				For Each row As DataGridViewRow In LayoutGridView.Rows
					If row.Index <> 0 Then
						Dim objId As ObjectId = CType(row.Tag, ObjectId)
						CType(trans.GetObject(objId, OpenMode.ForWrite), Layout).TabOrder = row.Index
					End If
				Next
				trans.Commit()
			End Using
		End Using
		RefreshLayoutTabs()
	End Sub

#End Region
#Region "KeyDown"
	Private Sub LayoutGridView_RowHeightChanged(ByVal sender As Object, ByVal e As DataGridViewRowEventArgs) Handles LayoutGridView.RowHeightChanged
		' Handles a user row resize. The font size is the smaller of 0.6 times the row height and
		' twice the status label's size, e.g. height 30 with an 8-point label gives 16. The
		' height, at least 8, is stored and applied to every row plus its divider, with the guard
		' set so these changes do not recurse.
		If _suppressRowHeightChanged Then Exit Sub
		_suppressRowHeightChanged = True
		Dim FontSize As Single = Math.Min((e.Row.Height * 0.6), lbStatus.Font.Size * 2)
		Dim oriFont = LayoutGridView.DefaultCellStyle.Font
		Dim mFont As New System.Drawing.Font(oriFont.Name, FontSize, oriFont.Style, oriFont.Unit)
		oriFont = Nothing
		LayoutGridView.DefaultCellStyle.Font = mFont
		LayoutHelpers.HighlightStyle.Font = mFont
		My.Settings.RowHeight = Math.Max(e.Row.Height, 8)
		For Each row As DataGridViewRow In LayoutGridView.Rows
			row.Height = My.Settings.RowHeight + row.DividerHeight
		Next
		My.Settings.Save()
		_suppressRowHeightChanged = False
	End Sub

	Private Sub LayoutGridView_KeyDownHelp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown, LayoutGridView.KeyDown, cmdAdd.KeyDown, cmdDelete.KeyDown, cmdActivate.KeyDown
		' F1 from the control, the grid or the buttons opens an .htm page in a folder beside the
		' plugin's directory, through the shell's default handler.
		If e.KeyCode = Keys.F1 Then
			Process.Start(FileIO.FileSystem.GetParentPath(My.Application.Info.DirectoryPath) & "\FENROTOR_WebSite\JTBlayouts.htm")
		End If
	End Sub
#End Region

	Private Sub cmdEdit_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles cmdEdit.LinkClicked
		' The link toggles edit mode; leaving it this way activates the current row.
		_LayoutGridView_EditModeDo(Not LayoutGridView_EditMode)
	End Sub

End Class
