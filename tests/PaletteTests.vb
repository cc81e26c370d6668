Imports App.Resources
Imports LayoutPalette

''' <summary>What a user does with the palette, each through the plug-in as the host loads it.</summary>
Public Class PaletteTests

    <Fact>
    Public Sub LoadMakesTheLicenceAndWritesTheWelcomeLine()
        Session.Load()
        ' Loading alone must create the licence object, even though the licence stub refuses every
        ' check.
        Assert.NotNull(Commands.LicenseInfo)
        Assert.Contains(" version 1.0.0.0 by ", Session.Output.ToString())
    End Sub

    <Fact>
    Public Sub CommandOpensThePaletteAtTheSavedWidthAndHidesItWhenRunAgain()
        Session.Open()
        ' The palette is already shown after Open, so this first run is the repeat that hides it,
        ' and the run after the width is set shows it again.
        Host.Run("LAYOUTPALETTE")
        Assert.False(Session.PaletteShown())
        LayoutPalette.My.MySettings.Default.FormWidth = 150
        Host.Run("LAYOUTPALETTE")
        Assert.True(Session.PaletteShown())
        ' The saved width of 150 comes out as 180, so the palette's opening width is derived from
        ' the setting rather than copied from it.
        Session.Ui(Sub() Assert.Equal(180, Commands.Palette.Size.Width))
    End Sub

    <Fact>
    Public Sub OutsideDevelopmentModeTheLicenceKeepsThePaletteClosed()
        Session.Load()
        Commands.DevelopmentMode = False
        ' This closes the palette first if it is open, so the next run is an attempt to open it,
        ' which the always-refusing licence must block.
        If Session.PaletteShown() Then Host.Run("LAYOUTPALETTE")
        Host.Run("LAYOUTPALETTE")
        Assert.False(Session.PaletteShown())
    End Sub

    <Fact>
    Public Sub ListsOneRowALayoutInTabOrderWithTheFirstPinnedAndCountsThem()
        Dim palette = Session.Open("-LAYOUT New Aaa")
        ' Aaa comes last because tabs are listed in tab order and the new layout is appended after
        ' Layout2.
        Assert.Equal({"Model", "Layout1", "Layout2", "Aaa"}, Session.Rows(palette))
        Session.Ui(Sub()
                       ' Row 0 is Model, and freezing it keeps it pinned at the top of the list.
                       Assert.True(palette.LayoutGridView.Rows(0).Frozen)
                       ' There are four rows with Model pinned, so the first count is 3, one for
                       ' each paper layout; the second count is 0 in this setup.
                       Assert.Equal("3" & StringTable.GetString88() & "0" & StringTable.GetString89(), palette.lbStatus.Text)
                   End Sub)
    End Sub

    <Fact>
    Public Sub SelectingARowMakesItsLayoutCurrent()
        Dim palette = Session.Open()
        ' In tab order, row 2 is Layout2: Model is 0 and Layout1 is 1.
        Session.Ui(Sub() palette.LayoutGridView.CurrentCell = palette.LayoutGridView.Rows(2).Cells(0))
        Assert.Equal("Layout2", Session.CurrentLayout())
        ' The trailing spaces are part of the status message, so EndsWith must match them exactly.
        Assert.EndsWith("Activated: Layout2   ", Session.Output.ToString())
    End Sub

    <Fact>
    Public Sub EditModeRenamesTheLayoutOfAnEditedCellAndEscapeLeavesIt()
        Dim palette = Session.Open()
        Dim grid = palette.LayoutGridView
        ' Row 1 is Layout1, so the drawing itself, not just the cell, must end up holding the new
        ' name.
        Session.Rename(grid, 1, "Renamed")
        Assert.Equal({"Model", "Renamed", "Layout2"}, Session.Drawing())
        Session.Press(grid, Keys.Escape)
        ' After Escape the grid returns to programmatic editing, so typing in a cell no longer
        ' starts an edit.
        Session.Ui(Sub() Assert.Equal(DataGridViewEditMode.EditProgrammatically, grid.EditMode))
    End Sub

    <Fact>
    Public Sub AddCopiesTheCurrentLayoutRightAfterItAndMakesItCurrent()
        Dim palette = Session.Open("-LAYOUT Set Layout1")
        Session.Ui(Sub() palette.cmdAdd.PerformClick())
        ' Layout1 is current, so its copy takes counter 1 and goes in directly after it, which
        ' pushes Layout2 one tab along.
        Assert.Equal({"Model", "Layout1", "Layout1Mirr1", "Layout2"}, Session.Drawing())
        Assert.Equal(Session.Drawing(), Session.Rows(palette))
        Assert.Equal("Layout1Mirr1", Session.CurrentLayout())
        Assert.EndsWith("Added: Layout1Mirr1   ", Session.Output.ToString())
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedLayouts()
        Dim palette = Session.Open("-LAYOUT New Third")
        Dim grid = palette.LayoutGridView
        Session.Ui(Sub()
                       ' The edit link is clicked first, and then rows 1 and 2 (Layout1 and
                       ' Layout2) are selected together, so one delete removes both and leaves
                       ' Model and Third.
                       Session.Raise(palette.cmdEdit, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(palette.cmdEdit.Links(0)))
                       grid.ClearSelection()
                       grid.Rows(1).Selected = True
                       grid.Rows(2).Selected = True
                       palette.cmdDelete.PerformClick()
                   End Sub)
        Assert.Equal({"Model", "Third"}, Session.Drawing())
        Assert.Equal(Session.Drawing(), Session.Rows(palette))
    End Sub

    <Fact>
    Public Sub FilterHidesTheRowsThatFailAndIsSavedListedAndPickedAgain()
        Dim palette = Session.Open("-LAYOUT New Sheet")
        ' The first menu item prompts for patterns, and the value returned is the message the
        ' prompt showed; the patterns are comma-separated, so *2 keeps Layout2, sh* keeps Sheet,
        ' and Layout1 is hidden while Model stays pinned.
        Assert.Equal(StringTable.GetString69(), Session.Answering(Sub() Session.Click(palette, 0), "*2, sh*"))
        Assert.Equal({"Model", "Layout2", "Sheet"}, Session.Rows(palette))
        ' Saved filters are kept as one semicolon-separated setting, so a pattern that contains a
        ' comma is stored as a single entry.
        Assert.Contains("*2, sh*", LayoutPalette.My.MySettings.Default.NameFilters.Split(";"c))
        ' Picking this item drops the filter and brings every row back; picking the saved pattern
        ' afterwards applies it again without a prompt.
        Session.Click(palette, StringTable.GetString52())
        Assert.Equal({"Model", "Layout1", "Layout2", "Sheet"}, Session.Rows(palette))
        Session.Click(palette, "*2, sh*")
        Assert.Equal({"Model", "Layout2", "Sheet"}, Session.Rows(palette))
    End Sub

    <Fact>
    Public Sub TitleBlockFilterKeepsAndHighlightsLayoutsHoldingALayoutNameTable()
        Dim palette = Session.Open("-LAYOUT Set Layout2", "-TABLE Drawing layout name")
        ' Only Layout2 holds the table, whose text contains the layout-name words, so this filter
        ' keeps it and hides Layout1.
        Session.Click(palette, StringTable.GetString92())
        Assert.Equal({"Model", "Layout2"}, Session.Rows(palette))
        ' Rows(2) is still Layout2 even though Layout1 is filtered out, so the filter hides rows
        ' rather than removing them, and grid indexes keep the tab order.
        Session.Ui(Sub() Assert.Same(LayoutHelpers.HighlightStyle, palette.LayoutGridView.Rows(2).Cells(0).Style))
    End Sub

    <Fact>
    Public Sub SortModesOrderByTabOrderByNameAToZAndZToA()
        Dim palette = Session.Open("-LAYOUT New Zed", "-LAYOUT New Abc")
        ' Item 2 sorts A to Z below the pinned Model row, giving Abc, Layout1, Layout2, Zed.
        Session.Click(palette, 2)
        Assert.Equal({"Model", "Abc", "Layout1", "Layout2", "Zed"}, Session.Rows(palette))
        Session.Click(palette, 3)
        Assert.Equal({"Model", "Zed", "Layout2", "Layout1", "Abc"}, Session.Rows(palette))
        ' Item 1 goes back to tab order, in which Zed precedes Abc because it was created first.
        Session.Click(palette, 1)
        Assert.Equal({"Model", "Layout1", "Layout2", "Zed", "Abc"}, Session.Rows(palette))
    End Sub

    <Fact>
    Public Sub RefreshShowsWhatTheListMissed()
        Dim palette = Session.Open("-LAYOUT Set Layout1")
        ' With Layout1 current, the table added next lands on Layout1, which this filter at first
        ' hid.
        Session.Click(palette, StringTable.GetString92())
        Host.Run("-TABLE Layout name")
        Session.Settle()
        ' The table was added but the filtered list still shows only Model, which is the gap that
        ' F5 closes.
        Assert.Equal({"Model"}, Session.Rows(palette))
        Session.Press(palette.LayoutGridView, Keys.F5)
        Assert.Equal({"Model", "Layout1"}, Session.Rows(palette))
    End Sub

    <Fact>
    Public Sub DroppedRowsAndSaveOrderMakeTheGridOrderTheTabOrder()
        Dim palette = Session.Open("-LAYOUT New Abc")
        Dim grid = palette.LayoutGridView
        ' The last row, pressed on its handle, is dropped above that point but beside the rows:
        ' the press and first move set what the drag leaves for the drop.
        Session.Ui(Sub()
                       grid.CurrentCell = grid.Rows(3).Cells(0)
                       Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
                       CType(GetType(ucLayouts).GetField("_MoveLayouts", flags).GetValue(palette), Collection).Add(grid.Rows(3))
                       ' The press is placed three pixels above the bottom of row 3 (Abc), 20
                       ' pixels in from the left.
                       GetType(ucLayouts).GetField("_MouseDownEventArgs", flags).SetValue(palette, New MouseEventArgs(MouseButtons.Left, 0, 20, grid.GetRowDisplayRectangle(3, False).Bottom - 3, 0))
                       ' DragEventArgs takes screen coordinates, so the drop point near the top of
                       ' row 1, two pixels from the right edge, is converted from client
                       ' coordinates.
                       Dim drop = grid.PointToScreen(New Point(grid.ClientSize.Width - 2, grid.GetRowDisplayRectangle(1, False).Top + 4))
                       Session.Raise(grid, "OnDragDrop", New DragEventArgs(Nothing, 0, drop.X, drop.Y, DragDropEffects.Move, DragDropEffects.Move))
                   End Sub)
        ' Abc, which was dropped at Layout1's row, now sits before Layout1 in the drawing's own
        ' tab order, not only in the grid.
        Assert.Equal({"Model", "Abc", "Layout1", "Layout2"}, Session.Drawing())
        ' Item 3 sorts Z to A, showing Layout2, Layout1, Abc; item 7 then writes that grid order
        ' back as the drawing's tab order.
        Session.Click(palette, 3)
        Session.Click(palette, 7)
        Assert.Equal({"Model", "Layout2", "Layout1", "Abc"}, Session.Drawing())
    End Sub

    <Fact>
    Public Sub ChangingARowHeightScalesTheFontAndSavesTheHeight()
        Dim palette = Session.Open()
        Session.Ui(Sub()
                       palette.LayoutGridView.Rows(0).Height = 30
                       ' A 30-pixel row scales the cell font to twice the status font, capped at
                       ' 18 points.
                       Assert.Equal(Math.Min(18, palette.lbStatus.Font.Size * 2), palette.LayoutGridView.DefaultCellStyle.Font.Size)
                   End Sub)
        ' Reload rereads the stored settings, so the assertion proves the height was saved and not
        ' just held in memory.
        LayoutPalette.My.MySettings.Default.Reload()
        Assert.Equal(30, LayoutPalette.My.MySettings.Default.RowHeight)
    End Sub

    <Fact>
    Public Sub ChangesMadeInTheDrawingUpdateTheRowsAfterOneBatch()
        Dim palette = Session.Open("-LAYOUT New Gone")
        Host.Run("-LAYOUT New Added")
        Host.Run("-LAYOUT Rename Layout1 First")
        Host.Run("-LAYOUT Delete Gone")
        Host.Run("-LAYOUT Set Layout2")
        Session.Settle()
        ' Four changes arrive and the list reflects all of them once the batch settles: Gone is
        ' removed, Layout1 is renamed First, and Added is appended.
        Assert.Equal({"Model", "First", "Layout2", "Added"}, Session.Rows(palette))
        ' Row 2 is Layout2, the layout made current last, so the selection follows the current
        ' layout.
        Session.Ui(Sub() Assert.True(palette.LayoutGridView.Rows(2).Selected))
    End Sub

    <Fact>
    Public Sub HidingThePaletteFreezesTheListAndShowingItReloadsIt()
        Dim palette = Session.Open()
        ' This run hides the palette, which was shown by Open, so the layout created next must not
        ' reach the frozen list.
        Host.Run("LAYOUTPALETTE")
        Host.Run("-LAYOUT New Later")
        Session.Settle()
        Assert.Equal({"Model", "Layout1", "Layout2"}, Session.Rows(palette))
        Host.Run("LAYOUTPALETTE")
        Assert.Equal({"Model", "Layout1", "Layout2", "Later"}, Session.Rows(palette))
    End Sub

    <Fact>
    Public Sub ActivateAsksTheLicenceForAKeyAndStaysShownWhenRefused()
        Dim palette = Session.Open()
        Commands.DevelopmentMode = False
        Session.Ui(Sub()
                       palette.cmdActivate.Visible = True
                       ' With development mode off, the click goes to the licence stub, which
                       ' refuses the key, so the button must stay visible.
                       Session.Raise(palette.cmdActivate, "OnClick", EventArgs.Empty)
                       Assert.True(palette.cmdActivate.Visible)
                       palette.cmdActivate.Visible = False
                   End Sub)
    End Sub

    <Fact>
    Public Sub F1OpensTheHelpPageOfTheMakersSiteWhichIsNotHere()
        Dim palette = Session.Open()
        ' F1 tries to open the help page, and starting it fails here; the failure can arrive
        ' wrapped, so its base exception is checked to be a Win32Exception.
        Dim failure = Assert.ThrowsAny(Of Exception)(Sub() Session.Press(palette.LayoutGridView, Keys.F1))
        Assert.IsType(Of ComponentModel.Win32Exception)(failure.GetBaseException())
    End Sub
End Class
