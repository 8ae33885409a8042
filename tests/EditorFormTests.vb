Imports System.IO
Imports System.Reflection

''' <summary>
''' Drives EditorForm end to end through Ui.Run on one STA thread, each test opening the editor on a
''' fresh copy of the sample save. A click that opens a modal window blocks until that window
''' closes, so its answer (Answer or WhenDialogOpens) is armed before the click, never after.
''' </summary>
Public Class EditorFormTests
    ''' <summary>
    ''' Runs twenty rounds of queued messages so work the form posts after Show has finished before
    ''' a test looks; the count is fixed rather than waiting on a condition.
    ''' </summary>
    Private Shared Sub Pump()
        For i = 1 To 20
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>Shows the editor with this save remembered, so Shown opens it as the program does.</summary>
    Private Shared Function OpenEditor(savePath As String) As EditorForm
        EditorPreferences.SetLastSavePath(savePath)
        Dim form As New EditorForm()
        form.Show()
        ' Pumps before returning so the work Shown starts has run and the grid holds the save's
        ' rows.
        Pump()
        Return form
    End Function

    Private Shared Function Grid(form As Form) As DataGridView
        ' Single throws if the form has no grid or more than one, which would fail every test that
        ' reads rows.
        Return Descendants(form).OfType(Of DataGridView)().Single()
    End Function

    ''' <summary>XP and level of each row, as "xp/level".</summary>
    Private Shared Function Rows(form As Form) As String()
        ' Column 0 holds the class name (see the first test), 1 the XP and 2 the level; raw values
        ' are used, so 100000 prints without separators.
        Return Grid(form).Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells(1).Value}/{r.Cells(2).Value}").ToArray()
    End Function

    ''' <summary>The grid's own edit cycle: BeginEdit, typing, EndEdit.</summary>
    Private Shared Function TypeInto(form As Form, row As Integer, column As Integer, text As String) As Boolean
        Dim view = Grid(form)
        ' The cell is made current first because BeginEdit works on the current cell; True selects
        ' all its text so the typed value replaces it.
        view.CurrentCell = view.Rows(row).Cells(column)
        view.BeginEdit(True)
        view.EditingControl.Text = text
        ' EndEdit runs the grid's validation, so it returns False when the editor refuses the
        ' value; CancelEdit then drops the typed text, leaving the old value for the refusal tests
        ' to check.
        Dim accepted = view.EndEdit()
        If Not accepted Then view.CancelEdit()
        Return accepted
    End Function

    Private Shared Function Status(form As Form) As String
        ' Reads the first item of the form's only status strip, where a failed open is reported.
        Return Descendants(form).OfType(Of StatusStrip)().Single().Items(0).Text
    End Function

    ''' <summary>
    ''' Single after Distinct throws when the two disagree or when no item carries the text, so a
    ''' renamed command fails loudly.
    ''' </summary>
    Private Shared Function Enabled(form As Form, text As String) As Boolean
        ' The menu item and the toolbar button with this text must agree.
        Return Items(form, text).Select(Function(i) i.Enabled).Distinct().Single()
    End Function

    Private Shared Function XpOnDisk(savePath As String) As UInteger()
        ' Decodes the bytes on disk, so assertions see what Save actually wrote rather than what
        ' the grid shows.
        Return QzpgwCodec.Decode(File.ReadAllBytes(savePath)).Classes.Select(Function(c) c.Xp).ToArray()
    End Function

    ''' <summary>
    ''' XP/level of the four classes in the sample, in file order: 1500 is level 1, 8480 level 3,
    ''' 100000 level 12, and 306200, the maximum, level 20.
    ''' </summary>
    Private Shared ReadOnly SampleRows As String() = {"1500/1", "8480/3", "100000/12", "306200/20"}

    <Fact>
    Public Sub OpenLoadsTheRememberedSaveAndRefusesOthers()
        ' The remembered sample must load its four classes in file order with Save disabled, since
        ' nothing has changed yet.
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   Assert.Equal({"Rifleman", "Grenadier", "Scout", "Automatic Rifleman"}, Grid(form).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)))
                   Assert.Equal(SampleRows, Rows(form))
                   Assert.False(Enabled(form, "Save"))
                   form.Close()

                   ' A valid copy whose file name gains a .bak suffix, copied from a second fresh
                   ' sample.
                   Dim misnamed = Sandbox.CopySample() & ".bak"
                   File.Copy(Sandbox.CopySample(), misnamed)
                   Dim badCrc = Sandbox.CopySample()
                   Dim bytes = File.ReadAllBytes(badCrc)
                   ' Flipping one bit of byte 100 leaves a file the codec refuses on open.
                   bytes(100) = bytes(100) Xor CByte(1)
                   File.WriteAllBytes(badCrc, bytes)
                   For Each refused In {misnamed, badCrc}
                       ' A refused open shows a modal Open dialog; Answer cancels it and, because
                       ' it is no message box, reports its title. Cancelling leaves the grid
                       ' empty.
                       Dim dialog = Answer("Cancel")
                       form = OpenEditor(refused)
                       Assert.Equal("Could not open the remembered QZPGW.", Status(form))
                       Assert.Equal("Open QZPGW Save File", dialog())
                       Assert.Empty(Grid(form).Rows)
                       form.Close()
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub EditXpSetsTheLevelAndRefusesXpOverTheMaximum()
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   ' Rows must stay in file order, since row indexes pick the class that an edit changes.
                   Dim clickHeader = GetType(DataGridView).GetMethod("OnColumnHeaderMouseClick", BindingFlags.Instance Or BindingFlags.NonPublic)
                   ' Calls the protected header-click handler by reflection, twice on column 1 and
                   ' twice on column 2, in place of real mouse clicks.
                   For Each column In {1, 1, 2, 2}
                       clickHeader.Invoke(Grid(form), {New DataGridViewCellMouseEventArgs(column, -1, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))})
                   Next
                   Assert.Equal(SampleRows, Rows(form))
                   ' 20000 XP is below 25600, where level 6 begins (next test), and at or above
                   ' the start of level 5, so the level becomes 5.
                   Assert.True(TypeInto(form, 1, 1, "20000"))
                   Assert.Equal("20000/5", Rows(form)(1))
                   ' An edited cell is tinted light yellow and Save becomes available.
                   Assert.Equal(Color.FromArgb(255, 255, 192), Grid(form).Rows(1).Cells(1).Style.BackColor)
                   Assert.True(Enabled(form, "Save"))
                   ' The refusal raises a modal warning, so its OK is armed before the edit that
                   ' triggers it.
                   Dim warning = Answer("OK")
                   ' 306201 is one above the maximum of 306200, the level 20 start, so EndEdit
                   ' fails and row 0 keeps 1500/1.
                   Assert.False(TypeInto(form, 0, 1, "306201"))
                   Assert.Equal("Enter XP from 0 to 306,200.", warning())
                   Assert.Equal("1500/1", Rows(form)(0))
               End Sub)
    End Sub

    <Fact>
    Public Sub EditLevelSetsTheStartingXpAndRefusesLevelsOver20()
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   ' Typing level 6 sets XP to that level's starting value, 25600, moving Scout
                   ' down from 100000/12.
                   Assert.True(TypeInto(form, 2, 2, "6"))
                   Assert.Equal("25600/6", Rows(form)(2))
                   Dim warning = Answer("OK")
                   ' 21 is past the top level of 20; the warning shows and the row keeps 25600/6.
                   Assert.False(TypeInto(form, 2, 2, "21"))
                   Assert.Equal("Enter a level from 1 to 20.", warning())
                   Assert.Equal("25600/6", Rows(form)(2))
               End Sub)
    End Sub

    <Fact>
    Public Sub UndoAndRedoFollowTheHistory()
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   ' One edit enables Undo only; Undo restores 8480/3 and swaps the availability,
                   ' and Redo reapplies 20000/5 and swaps it back.
                   Assert.False(Enabled(form, "Undo"))
                   TypeInto(form, 1, 1, "20000")
                   Assert.True(Enabled(form, "Undo"))
                   Assert.False(Enabled(form, "Redo"))
                   Item(form, "Undo").PerformClick()
                   Assert.Equal("8480/3", Rows(form)(1))
                   Assert.False(Enabled(form, "Undo"))
                   Assert.True(Enabled(form, "Redo"))
                   Item(form, "Redo").PerformClick()
                   Assert.Equal("20000/5", Rows(form)(1))
                   Assert.True(Enabled(form, "Undo"))
                   Assert.False(Enabled(form, "Redo"))
               End Sub)
    End Sub

    <Fact>
    Public Sub MaxOutSetsEveryClassToLevel20Once()
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   Item(form, "Max Out").PerformClick()
                   Assert.All(Rows(form), Sub(row) Assert.Equal("306200/20", row))
                   ' A second Max Out with every class already at 306200 adds no history step, so
                   ' one Undo returns all rows to SampleRows and leaves Undo disabled.
                   Item(form, "Max Out").PerformClick()
                   Item(form, "Undo").PerformClick()
                   Assert.Equal(SampleRows, Rows(form))
                   Assert.False(Enabled(form, "Undo"))
               End Sub)
    End Sub

    <Fact>
    Public Sub WipeSaveAsksThenSetsEveryClassToZero()
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   ' Answering No to the confirmation leaves every row as loaded; Yes then sets
                   ' each class to 0 XP, which is level 1.
                   Answer("No")
                   Item(form, "Wipe Save").PerformClick()
                   Assert.Equal(SampleRows, Rows(form))
                   Answer("Yes")
                   Item(form, "Wipe Save").PerformClick()
                   Assert.All(Rows(form), Sub(row) Assert.Equal("0/1", row))
               End Sub)
    End Sub

    <Fact>
    Public Sub SaveWritesOnlyTheCipherBlockAndKeepsABackup()
        Ui.Run(Sub()
                   ' Turns the confirmation off in the preferences so Save writes without a
                   ' dialog.
                   EditorPreferences.SetShowSaveConfirmation(False)
                   Dim savePath = Sandbox.CopySample()
                   Dim original = File.ReadAllBytes(savePath)
                   Dim form = OpenEditor(savePath)
                   TypeInto(form, 1, 1, "20000")
                   Item(form, "Save").PerformClick()
                   ' Only Grenadier changes on disk; the other three keep their loaded XP.
                   Assert.Equal({1500UI, 20000UI, 100000UI, 306200UI}, XpOnDisk(savePath))
                   Dim saved = File.ReadAllBytes(savePath)
                   ' Bytes 4 to 11 and from 524 to the end must match the original, so Save may
                   ' rewrite only bytes 0 to 3 and the block from 12 to 523.
                   Assert.All(Enumerable.Range(0, original.Length).Where(Function(i) i >= 4 AndAlso (i < 12 OrElse i >= 524)),
                              Sub(i) Assert.Equal(original(i), saved(i)))
                   ' Exactly one folder named OFRR_Backup_* must exist beside the save, holding
                   ' the file's bytes from before the save under the name QZPGW.
                   Dim backup = Directory.GetDirectories(Path.GetDirectoryName(savePath), "OFRR_Backup_*").Single()
                   Assert.Equal(original, File.ReadAllBytes(Path.Combine(backup, "QZPGW")))
                   ' With the edits written, Save is disabled again.
                   Assert.False(Enabled(form, "Save"))
               End Sub)
    End Sub

    <Fact>
    Public Sub SaveConfirmationCancelsOrSavesAndCanTurnItselfOff()
        Ui.Run(Sub()
                   ' Confirmation on: Cancel in the dialog must leave the file byte for byte as it
                   ' was.
                   EditorPreferences.SetShowSaveConfirmation(True)
                   Dim savePath = Sandbox.CopySample()
                   Dim original = File.ReadAllBytes(savePath)
                   Dim form = OpenEditor(savePath)
                   TypeInto(form, 1, 1, "20000")
                   Answer("Cancel")
                   Item(form, "Save").PerformClick()
                   Assert.Equal(original, File.ReadAllBytes(savePath))
                   ' Second try: the hook ticks the dialog's only check box, then presses Save
                   ' Changes, which must both write the edit and store the preference as off.
                   WhenDialogOpens(Sub(confirmation)
                                       Descendants(confirmation).OfType(Of CheckBox)().Single().Checked = True
                                       Descendants(confirmation).OfType(Of Button)().Single(Function(b) b.Text = "Save Changes").PerformClick()
                                   End Sub)
                   Item(form, "Save").PerformClick()
                   Assert.Equal(20000UI, XpOnDisk(savePath)(1))
                   Assert.False(EditorPreferences.GetShowSaveConfirmation())
               End Sub)
    End Sub

    <Fact>
    Public Sub SaveDoesNotOverwriteAFileChangedOnDisk()
        Ui.Run(Sub()
                   EditorPreferences.SetShowSaveConfirmation(False)
                   Dim savePath = Sandbox.CopySample()
                   Dim form = OpenEditor(savePath)
                   TypeInto(form, 1, 1, "20000")
                   ' Another writer sets Rifleman to 4000 after the editor read the file; the save
                   ' must notice and refuse.
                   File.WriteAllBytes(savePath, QzpgwCodec.ChangeClassXp(File.ReadAllBytes(savePath), 0, 4000UI))
                   Dim errorMessage = Answer("OK")
                   Item(form, "Save").PerformClick()
                   Assert.Equal("QZPGW changed after it was opened. Reopen the save to avoid overwriting newer progress.", errorMessage())
                   ' The disk keeps the outside change, and the unsaved 20000 for Grenadier is not
                   ' written.
                   Assert.Equal({4000UI, 8480UI, 100000UI, 306200UI}, XpOnDisk(savePath))
               End Sub)
    End Sub

    <Fact>
    Public Sub RefreshReloadsTheFileUnlessPendingEditsAreKept()
        Ui.Run(Sub()
                   Dim savePath = Sandbox.CopySample()
                   Dim form = OpenEditor(savePath)
                   File.WriteAllBytes(savePath, QzpgwCodec.ChangeClassXp(File.ReadAllBytes(savePath), 0, 4000UI))
                   ' With no pending edits Refresh reloads without asking, so row 0 shows 4000 XP
                   ' at level 2, since 4000 is where level 2 starts.
                   Item(form, "Refresh").PerformClick()
                   Assert.Equal("4000/2", Rows(form)(0))
                   TypeInto(form, 1, 1, "20000")
                   File.WriteAllBytes(savePath, QzpgwCodec.ChangeClassXp(File.ReadAllBytes(savePath), 0, 8480UI))
                   ' With an edit pending Refresh asks first; No keeps the edits, so the disk's
                   ' new 8480 is not loaded, row 0 stays 4000/2 and Save stays enabled.
                   Answer("No")
                   Item(form, "Refresh").PerformClick()
                   Assert.Equal({"4000/2", "20000/5"}, Rows(form).Take(2))
                   Assert.True(Enabled(form, "Save"))
               End Sub)
    End Sub

    <Fact>
    Public Sub FileLogHidesAndShowsItsPaneAndSkipsARepeatedDetail()
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   ' The form's first control is the layout table whose fourth row holds the log
                   ' pane.
                   Dim shell = DirectCast(form.Controls(0), TableLayoutPanel)
                   Dim pane = Descendants(form).OfType(Of GroupBox)().Single(Function(g) g.Text = "File Log")
                   Dim log = pane.Controls.OfType(Of ListBox)().Single().Items
                   TypeInto(form, 1, 1, "20000")
                   Dim before = log.Count
                   Item(form, "Undo").PerformClick()
                   Item(form, "Redo").PerformClick()
                   ' Undo and Redo together add one log line, not two, and the last line says the
                   ' edits were restored.
                   Assert.Equal(before + 1, log.Count)
                   Assert.EndsWith("  XP edits were restored.", CStr(log(log.Count - 1)))
                   ' Toggling File Log collapses row 3 to zero height and hides the pane; toggling
                   ' again restores 112 and shows it.
                   Item(form, "File Log").PerformClick()
                   Assert.Equal(0.0F, shell.RowStyles(3).Height)
                   Assert.False(pane.Visible)
                   Item(form, "File Log").PerformClick()
                   Assert.Equal(112.0F, shell.RowStyles(3).Height)
                   Assert.True(pane.Visible)
               End Sub)
    End Sub

    <Fact>
    Public Sub HelpListsTheStartingXpOfEachLevelAndShowsArticles()
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   ' checkedHelp proves the hook ran: had no window opened, the click would return
                   ' without it and the final assert would fail.
                   Dim checkedHelp = False
                   WhenDialogOpens(Sub(help)
                                       Dim contents = Descendants(help).OfType(Of TreeView)().Single()
                                       ' Flattens the topic tree to two levels, roots and their
                                       ' children, so a topic can be found by its text.
                                       Dim topics = contents.Nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(n.Nodes.Cast(Of TreeNode)())).ToList()
                                       Dim table = Descendants(help).OfType(Of DataGridView)().Single()
                                       Dim article = Descendants(help).OfType(Of RichTextBox)().Single()
                                       contents.SelectedNode = topics.Single(Function(n) n.Text = "Starting XP by Level")
                                       Assert.True(table.Visible)
                                       ' The level table has one row per level, from level 1 at 0
                                       ' XP to level 20 at 306,200, shown with a group separator.
                                       Assert.Equal(20, table.Rows.Count)
                                       Assert.Equal({"1", "0"}, table.Rows(0).Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.FormattedValue)))
                                       Assert.Equal({"20", "306,200"}, table.Rows(19).Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.FormattedValue)))
                                       contents.SelectedNode = topics.Single(Function(n) n.Text = "Save and Back Up")
                                       ' An article topic hides the table and shows its text in
                                       ' the rich text box.
                                       Assert.False(table.Visible)
                                       Assert.StartsWith("Choose File > Save.", article.Text)
                                       checkedHelp = True
                                       help.Close()
                                   End Sub)
                   Item(form, "Help").PerformClick()
                   Assert.True(checkedHelp)
               End Sub)
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndLinksTheSupportHandle()
        Ui.Run(Sub()
                   Dim form = OpenEditor(Sandbox.CopySample())
                   Dim checkedAbout = False
                   WhenDialogOpens(Sub(about)
                                       ' Exactly one label must show the product version, with
                                       ' anything from a plus sign on removed.
                                       Assert.Single(Descendants(about).OfType(Of Label)(), Function(l) l.Text.StartsWith("Version " & Application.ProductVersion.Split("+"c)(0)))
                                       Dim support = Descendants(about).OfType(Of LinkLabel)().Single()
                                       ' The support label must carry exactly one link; its text
                                       ' span and target are both checked.
                                       Dim link = support.Links.Cast(Of LinkLabel.Link)().Single()
                                       Assert.Equal("@example", support.Text.Substring(link.Start, link.Length))
                                       Assert.Equal("https://discord.com/users/100000000000000001", link.LinkData)
                                       checkedAbout = True
                                       about.Close()
                                   End Sub)
                   ' Found by its menu text; Item takes the last match.
                   Item(form, "About OFRR Save Editor").PerformClick()
                   Assert.True(checkedAbout)
               End Sub)
    End Sub
End Class
