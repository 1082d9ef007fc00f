<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One test a job of ../shared/jobs.md, each through frmMain.Main in a fresh working folder, then
' the rules and branches that the jobs rest on.
Public Class JobTests
    ''' <summary>
    ''' Both days are taken once, when the class is first used, so every test compares against the
    ''' same pair.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today
    Private Shared ReadOnly Tomorrow As Date = Today.AddDays(1)

    ''' <summary>
    ''' Builds the path the program is expected to write a day's entries to: eight digits of year,
    ''' month and day plus ".xml", inside the working folder.
    ''' </summary>
    Private Shared Function DayFile(folder As String, d As Date) As String
        Return Path.Combine(folder, d.ToString("yyyyMMdd") & ".xml")
    End Function

    <Fact>
    Sub StartOpensTheMainWindow()
        Run(Sub(f)
                Assert.True(f.Visible)
                Assert.NotNull(f.Icon)
                ' A DayOfWeek value interpolates as its English enum name, so the caption is
                ' expected to carry that name between the day and the closing characters.
                Assert.Equal($"{Today.Year}年{Today.Month}月{Today.Day}日{Today.DayOfWeek}の予定", f.grpSched.Text)
                Assert.Equal(Today, f.CalendarCtrl.SelectionStart.Date)
                Assert.Equal("", f.txtMemo.Text)
                Assert.Empty(Entries(f))
                ' The ampersand marks each caption's access key.
                Assert.Equal({"追加(&A)", "編集(&E)", "削除(&D)", "終了(&C)"},
                             {f.btnAddItem.Text, f.btnEditItem.Text, f.btnDelItem.Text, f.btnExit.Text})
                Assert.Equal("ﾌｧｲﾙ(&F)", f.Menu.MenuItems(0).Text)
                Assert.Equal("終了(&X)", f.Menu.MenuItems(0).MenuItems(0).Text)
            End Sub)
    End Sub

    <Fact>
    Sub MemoIsSavedOnExitAndReadBackAtTheNextStart()
        ' Run hands back the folder it used, so the second Run starts the program again in the
        ' same folder and sees what the first one saved.
        Dim folder = Run(Sub(f)
                             f.txtMemo.Text = "buy milk"
                             f.btnExit.PerformClick()
                         End Sub)
        Assert.Equal("buy milk", File.ReadAllText(Path.Combine(folder, "schedule.dat")))
        ' The saved file holds the memo exactly, while the box is expected to gain a trailing line
        ' break when it is read back.
        Run(Sub(f) Assert.Equal("buy milk" & vbCrLf, f.txtMemo.Text), folder)
    End Sub

    <Fact>
    Sub AddOpensTheDialogOnTheDayAndTimeAndAddsTheEntryChecked()
        Run(Sub(f)
                Dim opened As frmItem = Nothing
                Dim shown As Date
                ' Answer is registered before the click because the dialog is modal: PerformClick
                ' blocks until it closes, and the timer closes it from inside that modal loop.
                Answer(Sub(d)
                           opened = d
                           ' Rebuilds the time the dialog opened on from its day, hour and minute
                           ' fields.
                           shown = opened.d.Date.AddHours(opened.hour).AddMinutes(opened.min)
                           opened.btnCancel.PerformClick()
                       End Sub)
                f.btnAddItem.PerformClick()
                Assert.Equal(Today, shown.Date)
                ' The window allows five minutes because the dialog's minute is snapped down to a
                ' step of five (37 becomes 35 in the dialog test below).
                Assert.InRange((Now - shown).TotalMinutes, 0, 5)
                Assert.Empty(Entries(f))

                AddEntry(f, "9", "5", "Meeting")
                ' Hours and minutes come back padded to two digits, so "9" and "5" show as 09:05.
                Assert.Equal({"09:05 Meeting"}, Entries(f))
                Assert.True(f.chkListSched.GetItemChecked(0))
            End Sub)
    End Sub

    <Fact>
    Sub EditFillsTheDialogAndReplacesTheSelectedEntry()
        Run(Sub(f)
                AddEntry(f, "9", "5", "Meeting")
                AddEntry(f, "12", "0", "Lunch")
                f.chkListSched.SelectedIndex = 0
                Dim filled As String = Nothing
                Answer(Sub(d)
                           Dim dlg As frmItem = d
                           ' Records the values the dialog was opened with, before they are
                           ' changed.
                           filled = $"{dlg.hour} {dlg.min} {dlg.itemdata}"
                           dlg.txtHour.Text = "10"
                           dlg.txtItem.Text = "Review"
                           dlg.btnOk.PerformClick()
                       End Sub)
                f.btnEditItem.PerformClick()
                Assert.Equal("9 5 Meeting", filled)
                ' Only the hour and text were changed, so the minute 05 is kept, and the replaced
                ' entry is expected after Lunch rather than in its old place.
                Assert.Equal({"12:00 Lunch", "10:05 Review"}, Entries(f))
            End Sub)
    End Sub

    <Fact>
    Sub DeleteAsksThenRemovesTheCheckedEntriesOnly()
        Run(Sub(f)
                ' Each added entry starts checked, so unchecking index 1 leaves three of the four
                ' marked for deletion.
                For Each h In {"9", "10", "11", "12"}
                    AddEntry(f, h, "0", "at " & h)
                Next
                f.chkListSched.SelectedIndex = 0
                f.chkListSched.SetItemChecked(1, False)
                Answer(Sub(m) m.DialogResult = DialogResult.Cancel)
                f.btnDelItem.PerformClick()
                ' Cancelling the question must leave all four entries.
                Assert.Equal(4, Entries(f).Length)

                Answer(Sub(m) m.DialogResult = DialogResult.OK)
                f.btnDelItem.PerformClick()
                ' Only the unchecked entry survives the confirmed delete.
                Assert.Equal({"10:00 at 10"}, Entries(f))
            End Sub)
    End Sub

    <Fact>
    Sub SelectingShowsTheTextAndEnablesEditAndDeleteByTheChecks()
        Run(Sub(f)
                AddEntry(f, "9", "5", "Meeting")
                AddEntry(f, "10", "0", "Call Bob")
                f.chkListSched.SelectedIndex = 1
                Assert.Equal("Call Bob", f.txtItem.Text)
                Assert.True(f.btnEditItem.Enabled)
                Assert.True(f.btnDelItem.Enabled)

                ' With no entry checked, Delete is expected to turn off while a selection keeps
                ' Edit on.
                f.chkListSched.SetItemChecked(0, False)
                f.chkListSched.SetItemChecked(1, False)
                f.chkListSched.SelectedIndex = 0
                Assert.Equal("Meeting", f.txtItem.Text)
                Assert.True(f.btnEditItem.Enabled)
                Assert.False(f.btnDelItem.Enabled)
            End Sub)
    End Sub

    <Fact>
    Sub ChangingTheDaySavesTheDayLeftAndLoadsTheNewOne()
        Dim folder = Run(Sub(f)
                             AddEntry(f, "9", "5", "Meeting")
                             ' Moving the calendar is what triggers saving the day left and
                             ' loading the new one.
                             f.CalendarCtrl.SetDate(Tomorrow)
                             Assert.Equal($"{Tomorrow.Year}年{Tomorrow.Month}月{Tomorrow.Day}日{Tomorrow.DayOfWeek}の予定", f.grpSched.Text)
                             Assert.Empty(Entries(f))
                             AddEntry(f, "8", "0", "Gym")
                             f.CalendarCtrl.SetDate(Today)
                             Assert.Equal({"09:05 Meeting"}, Entries(f))
                             ' The check state is expected to survive the trip away and back.
                             Assert.True(f.chkListSched.GetItemChecked(0))
                         End Sub)
        ' Tomorrow was left when the calendar went back to today, so its file must already hold
        ' the Gym entry.
        Assert.Contains("08:00 Gym", File.ReadAllText(DayFile(folder, Tomorrow)))
    End Sub

    <Fact>
    Sub ExitFromTheMenuSavesTheMemoAndTheDayAndEnds()
        Dim folder = Run(Sub(f)
                             f.txtMemo.Text = "note"
                             AddEntry(f, "9", "5", "Meeting")
                             f.mnuFileExit.PerformClick()
                             ' The menu's exit hides the window before the step returns; Run only
                             ' closes the window if it is still undisposed.
                             Assert.False(f.Visible)
                         End Sub)
        Assert.Equal("note", File.ReadAllText(Path.Combine(folder, "schedule.dat")))
        Run(Sub(f) Assert.Equal({"09:05 Meeting"}, Entries(f)), folder)
    End Sub

    <Fact>
    Sub EntryDialogKeepsTheTimeBoxesAndSpinnersInStep()
        ' The dialog is built directly, with no message loop, since only its fields and controls
        ' are read; it opens on 10:37.
        Using dlg As New frmItem(Today, 10, 37, "x")
            Assert.Equal({"35", "35"}, {dlg.min.ToString(), dlg.txtMin.Text})
            Assert.Equal(35D, dlg.numMin.Value)
            dlg.txtMin.Text = "42"
            ' Typing 42 lands on 40 in the field, the spinner and the box alike.
            Assert.Equal({"40", "40", "40"}, {dlg.min.ToString(), dlg.numMin.Value.ToString(), dlg.txtMin.Text})
            dlg.numHour.Value = 11
            Assert.Equal({"11", "11"}, {dlg.hour.ToString(), dlg.txtHour.Text})
            dlg.txtHour.Text = "7"
            Assert.Equal({"7", "7"}, {dlg.hour.ToString(), dlg.numHour.Value.ToString()})

            ' Each value is out of range or not a number; Replace turns "24" into "60" for the
            ' minute box, so both boxes get a value just past their limit.
            For Each ignored In {"abc", "24", "-1"}
                dlg.txtHour.Text = ignored
                dlg.txtMin.Text = ignored.Replace("24", "60")
                ' None of them may move the values set before the loop.
                Assert.Equal({"7", "7", "40", "40"},
                             {dlg.hour.ToString(), dlg.numHour.Value.ToString(), dlg.min.ToString(), dlg.numMin.Value.ToString()})
            Next
        End Using
    End Sub

    <Fact>
    Sub EditWithNothingSelectedAsksForASelection()
        Run(Sub(f)
                AddEntry(f, "9", "5", "Meeting")
                f.chkListSched.SelectedIndex = 0
                ' The new day's list has nothing selected, while 編集 stays enabled.
                f.CalendarCtrl.SetDate(Tomorrow)
                Dim asked As Form = Nothing
                Answer(Sub(m)
                           asked = m
                           m.DialogResult = DialogResult.OK
                       End Sub)
                ' The answered form must be a message box, not the entry dialog.
                f.btnEditItem.PerformClick()
                Assert.NotNull(asked)
                Assert.IsNotType(Of frmItem)(asked)
            End Sub)
    End Sub

    <Fact>
    Sub EditToEmptyTextAsksFirstThenRemovesTheEntry()
        Run(Sub(f)
                AddEntry(f, "9", "5", "Meeting")
                ' Cancel is tried first, so the entry still exists for the OK pass.
                For Each reply In {DialogResult.Cancel, DialogResult.OK}
                    f.chkListSched.SelectedIndex = 0
                    Dim asked As Boolean = False
                    Answer(Sub(d)
                               Dim dlg As frmItem = d
                               dlg.txtItem.Text = ""
                               ' Registered before the OK click, whose handler blocks inside the
                               ' question's modal loop, so the first tick finds the question on
                               ' top of the entry dialog.
                               Answer(Sub(q)
                                          asked = True
                                          q.DialogResult = reply
                                      End Sub)
                               dlg.btnOk.PerformClick()
                           End Sub)
                    f.btnEditItem.PerformClick()
                    Assert.True(asked)
                    ' OK removes the entry; Cancel keeps it.
                    Assert.Equal(If(reply = DialogResult.OK, 0, 1), Entries(f).Length)
                Next
            End Sub)
    End Sub

    <Fact>
    Sub DeletingEveryEntryOfASavedDayLeavesItEmpty()
        Dim folder = Run(Sub(f)
                             AddEntry(f, "9", "5", "Meeting")
                             f.btnExit.PerformClick()
                         End Sub)
        ' The second start loads the day saved by the first, so there is one entry to select.
        Run(Sub(f)
                f.chkListSched.SelectedIndex = 0
                Answer(Sub(m) m.DialogResult = DialogResult.OK)
                f.btnDelItem.PerformClick()
                ' Going to tomorrow and back forces today to be saved and reloaded.
                f.CalendarCtrl.SetDate(Tomorrow)
                f.CalendarCtrl.SetDate(Today)
                Assert.Empty(Entries(f))
            End Sub, folder)
        ' A day left with no entries is expected to have no file, even though one existed before.
        Assert.False(File.Exists(DayFile(folder, Today)))
        ' Visiting a day without adding anything must not create its file.
        Assert.False(File.Exists(DayFile(folder, Tomorrow)))
    End Sub
End Class
