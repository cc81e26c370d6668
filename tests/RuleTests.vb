Imports App.Resources
Imports Autodesk.AutoCAD.ApplicationServices
Imports LayoutPalette

''' <summary>The rules, branches and error paths that the palette's commands and the notifier rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub VersionCheckPassesUpToTheGivenVersionOnly()
        ' 25 passes and 24.9 fails, so the version cut lies between the two.
        Assert.True(Commands.ValidCadVersion(25))
        Assert.False(Commands.ValidCadVersion(24.9))
    End Sub

    <Fact>
    Public Sub AddNumbersAfterTheNameSkipsTakenNamesAndMovesLaterTabsUp()
        Dim palette = Session.Open("-LAYOUT New Sheet-3", "-LAYOUT New 7", "-LAYOUT Set Sheet-3")
        Session.Ui(Sub() palette.cmdAdd.PerformClick())
        ' Copying Sheet-3 yields Sheet-Mirr4 placed right after it, and 7 is pushed one tab later.
        Assert.Equal({"Model", "Layout1", "Layout2", "Sheet-3", "Sheet-Mirr4", "7"}, Session.Drawing())
        Host.Run("-LAYOUT Set Sheet-3")
        Session.Ui(Sub() palette.cmdAdd.PerformClick())
        ' A second copy of Sheet-3 skips the taken Sheet-Mirr4 and becomes Sheet-Mirr5, placed
        ' after Sheet-Mirr4 and still before 7.
        Assert.Equal({"Model", "Layout1", "Layout2", "Sheet-3", "Sheet-Mirr4", "Sheet-Mirr5", "7"}, Session.Drawing())
        Host.Run("-LAYOUT Set 7")
        Session.Settle()
        Session.Ui(Sub() Session.Raise(palette.cmdEdit, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(palette.cmdEdit.Links(0))))
        ' In edit mode, Insert adds a layout after the current 7, and a purely numeric name is
        ' counted on to 8.
        Session.Press(palette.LayoutGridView, Keys.Insert)
        Session.Settle()
        Assert.Equal({"Model", "Layout1", "Layout2", "Sheet-3", "Sheet-Mirr4", "Sheet-Mirr5", "7", "8"}, Session.Drawing())
        Assert.Equal(Session.Drawing(), Session.Rows(palette))
    End Sub

    <Fact>
    Public Sub AddWithTheModelLayoutCurrentCreatesANewLayoutAfterTheLastTab()
        Dim palette = Session.Open("-LAYOUT Set Model")
        Session.Ui(Sub() palette.cmdAdd.PerformClick())
        Host.Run("-LAYOUT Set Model")
        Session.Ui(Sub() palette.cmdAdd.PerformClick())
        Dim added = StringTable.GetString79() & "Mirr"
        ' Model cannot be copied, so each add makes a new layout after the last tab, numbered 1
        ' and then 2.
        Assert.Equal({"Model", "Layout1", "Layout2", added & "1", added & "2"}, Session.Drawing())
        Assert.Equal(Session.Drawing(), Session.Rows(palette))
        Assert.Equal(added & "2", Session.CurrentLayout())
    End Sub

    <Fact>
    Public Sub DeleteKeepsTheLastPaperLayoutWithAMessage()
        Dim palette = Session.Open("-LAYOUT Delete Layout2")
        Session.Ui(Sub() palette.LayoutGridView.CurrentCell = palette.LayoutGridView.Rows(1).Cells(0))
        ' With Layout2 deleted, Layout1 is the only paper layout, so the delete is refused with a
        ' message and nothing is removed.
        Assert.Equal(StringTable.GetString69(), Session.Answering(Sub() palette.cmdDelete.PerformClick()))
        Assert.Equal({"Model", "Layout1"}, Session.Drawing())
        Assert.Equal({"Model", "Layout1"}, Session.Rows(palette))
    End Sub

    <Fact>
    Public Sub RenameToATakenNameKeepsTheOldNameWithAMessage()
        Dim palette = Session.Open()
        ' layout2 differs from Layout2 only in case, yet it counts as taken, so the name check
        ' ignores case.
        Assert.Equal(StringTable.GetString69(), Session.Answering(Sub() Session.Rename(palette.LayoutGridView, 1, "layout2")))
        Assert.Equal({"Model", "Layout1", "Layout2"}, Session.Drawing())
        Assert.Equal({"Model", "Layout1", "Layout2"}, Session.Rows(palette))
    End Sub

    <Fact>
    Public Sub SavedFiltersKeepOneSpellingIgnoreAnEmptyPromptAndGoWithTheDeleteKey()
        Dim palette = Session.Open()
        Dim saved = Function() LayoutPalette.My.MySettings.Default.NameFilters.Split(";"c)
        Session.Answering(Sub() Session.Click(palette, 0), "x*")
        Session.Answering(Sub() Session.Click(palette, 0), "lay*1")
        ' A filter that differs only in case replaces the earlier spelling, so just the latest,
        ' LAY*1, stays saved.
        Session.Answering(Sub() Session.Click(palette, 0), "LAY*1")
        Assert.Contains("LAY*1", saved())
        Assert.DoesNotContain("lay*1", saved())
        ' An empty answer changes nothing, so the LAY*1 filter still limits the rows to Model and
        ' Layout1.
        Session.Answering(Sub() Session.Click(palette, 0), "")
        Assert.Equal({"Model", "Layout1"}, Session.Rows(palette))
        Session.Ui(Sub()
                       palette.mnuFilter.Show(palette.LayoutGridView, Point.Empty)
                       palette.mnuFilter.Items.Cast(Of ToolStripItem).First(Function(item) item.Text = "LAY*1").Select()
                       ' Delete on a selected menu item removes that filter from both the settings
                       ' and the menu, and leaves x* saved.
                       Session.Raise(palette.mnuFilter, "OnKeyDown", New KeyEventArgs(Keys.Delete))
                       palette.mnuFilter.Close()
                   End Sub)
        Assert.DoesNotContain("LAY*1", saved())
        Assert.Contains("x*", saved())
        Session.Ui(Sub() Assert.DoesNotContain("LAY*1", palette.mnuFilter.Items.Cast(Of ToolStripItem).Select(Function(item) item.Text)))
    End Sub

    <Fact>
    Public Sub NotifierRaisesOneRoundABatchAndOnlyErasedForALayoutErasedInIt()
        Session.Open()
        Dim raised As New List(Of String)
        Dim notifier As LayoutsChangeNotifier = Nothing
        Session.Ui(Sub()
                       notifier = New LayoutsChangeNotifier
                       AddHandler notifier.AreChanging, Sub() raised.Add("AreChanging")
                       AddHandler notifier.Added, Sub(layout) raised.Add("Added " & layout.LayoutName)
                       AddHandler notifier.Modified, Sub(layout) raised.Add("Modified " & layout.LayoutName)
                       AddHandler notifier.ObjectErased, Sub(id) raised.Add("Erased")
                       AddHandler notifier.ChangesDone, Sub() raised.Add("ChangesDone")
                   End Sub)
        ' Brief is added, renamed and erased within the same batch, so only its erasure should
        ' surface.
        Host.Run("-LAYOUT New Brief")
        Host.Run("-LAYOUT Rename Brief Briefer")
        Host.Run("-LAYOUT Delete Briefer")
        Host.Run("-LAYOUT Rename Layout1 First")
        Session.Settle()
        Session.Ui(Sub() notifier.Freeze())
        ' One round brackets the whole batch: nothing is raised for Brief except Erased, and the
        ' rename of Layout1 comes through as Modified First.
        Assert.Equal({"AreChanging", "Erased", "Modified First", "ChangesDone"}, raised)
    End Sub

    <Fact>
    Public Sub AnotherDrawingReloadsTheListAndClosingTheLastHidesIt()
        Dim palette = Session.Open("-LAYOUT New Mine")
        ' A new drawing has only the default layouts, so the list reloads without Mine.
        Host.Run("NEW")
        Assert.Equal({"Model", "Layout1", "Layout2"}, Session.Rows(palette))
        Host.Run("CLOSE")
        Assert.Equal({"Model", "Layout1", "Layout2", "Mine"}, Session.Rows(palette))
        Dim drawings As Integer
        Session.Ui(Sub() drawings = Core.Application.DocumentManager.Count)
        ' The count is read on the window thread, and closing that many times leaves no drawing
        ' open, which hides the palette; NEW then shows it again.
        For closed = 1 To drawings
            Host.Run("CLOSE")
        Next
        Session.Ui(Sub() Assert.False(palette.Visible))
        Host.Run("NEW")
        Session.Ui(Sub() Assert.True(palette.Visible))
    End Sub
End Class
