' Builds and runs the main window of an editor that opens a file named QZPGW through QzpgwCodec,
' shows four class rows of XP and level in a grid, and writes edited XP back to the same file.
' Loading decodes the file, keeps a SHA-256 digest of its bytes and fills _targetXp. _targetXp
' holds the pending per-class values that the grid, the undo and redo stacks, dirty-cell
' highlighting and the Save command all read. Grid edits pass through ValidateGridCell and then
' FinishGridCellEdit, which records history and keeps XP and level in step. Saving rechecks the
' digest, patches only changed classes, verifies by decoding, can make a backup, and swaps in a
' verified temporary file.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography

''' <summary>
''' Holds one loaded save at a time. Opening another file or refreshing replaces the profile, path,
''' digest and both history stacks together in LoadSave.
''' </summary>
Friend NotInheritable Class EditorForm
    Inherits Form

    ''' <summary>
    ''' Upper XP bound accepted by the XP column and the value Max Out writes to all four classes.
    ''' The tooltip and status text call it Level 20, and the validation message spells it as
    ''' 306,200.
    ''' </summary>
    Private Const MaxXp As UInteger = 306200UI
    ''' <summary>
    ''' Pale yellow background for XP and Level cells whose pending value differs from the loaded
    ''' file.
    ''' </summary>
    Private Shared ReadOnly PendingEditColor As Color = Color.FromArgb(255, 255, 192)

    Private ReadOnly _grid As New DataGridView
    ''' <summary>
    ''' Checked by default, so each save first copies the file into a timestamped backup folder
    ''' unless the user unticks it.
    ''' </summary>
    Private ReadOnly _backupMenuItem As New ToolStripMenuItem("Create backup before saving") With {.CheckOnClick = True, .Checked = True}
    ''' <summary>
    ''' Its checked state is read from EditorPreferences in the constructor, and the CheckedChanged
    ''' handler writes each change back there.
    ''' </summary>
    Private ReadOnly _confirmChangesMenuItem As New ToolStripMenuItem("Confirm changes before saving") With {.CheckOnClick = True}
    ''' <summary>
    ''' The history commands start disabled and are switched only by UpdateHistoryCommands, from the
    ''' undo and redo stack counts.
    ''' </summary>
    Private ReadOnly _undoMenuItem As New ToolStripMenuItem("Undo") With {.ShortcutKeys = Keys.Control Or Keys.Z, .Enabled = False}
    Private ReadOnly _redoMenuItem As New ToolStripMenuItem("Redo") With {.ShortcutKeys = Keys.Control Or Keys.Y, .Enabled = False}
    ''' <summary>
    ''' Save and Refresh start disabled. UpdateSaveButton enables Refresh once a profile is loaded,
    ''' and Save only when some class has a pending change.
    ''' </summary>
    Private ReadOnly _saveMenuItem As New ToolStripMenuItem("Save") With {.ShortcutKeys = Keys.Control Or Keys.S, .Enabled = False}
    Private ReadOnly _refreshMenuItem As New ToolStripMenuItem("Refresh File") With {.ShortcutKeys = Keys.F5, .Enabled = False}
    ''' <summary>
    ''' Max Out and Wipe menu items start enabled here, but the constructor's UpdateSaveButton call
    ''' disables them until a save is loaded.
    ''' </summary>
    Private ReadOnly _maxOutMenuItem As New ToolStripMenuItem("Max Out")
    Private ReadOnly _wipeSaveMenuItem As New ToolStripMenuItem("Wipe Save")
    ''' <summary>
    ''' Each toolbar button mirrors a menu item, shares its handler and is enabled or disabled
    ''' alongside it.
    ''' </summary>
    Private ReadOnly _saveToolbarButton As New ToolStripButton("Save") With {.Enabled = False}
    Private ReadOnly _undoToolbarButton As New ToolStripButton("Undo") With {.Enabled = False}
    Private ReadOnly _redoToolbarButton As New ToolStripButton("Redo") With {.Enabled = False}
    Private ReadOnly _refreshToolbarButton As New ToolStripButton("Refresh") With {.Enabled = False}
    Private ReadOnly _maxOutToolbarButton As New ToolStripButton("Max Out") With {.Enabled = False}
    Private ReadOnly _wipeToolbarButton As New ToolStripButton("Wipe Save") With {.Enabled = False}
    ''' <summary>
    ''' Group box around the message list. It is hidden, and its layout row shrunk to zero, when
    ''' View &gt; File Log is unchecked.
    ''' </summary>
    Private ReadOnly _fileLogPane As New GroupBox
    Private ReadOnly _shell As New TableLayoutPanel
    Private ReadOnly _statusLabel As New ToolStripStatusLabel("Ready")
    Private ReadOnly _versionStatusLabel As New ToolStripStatusLabel
    Private ReadOnly _messageList As New ListBox
    ''' <summary>
    ''' Class icons in row order. PaintClassIcon indexes this list by grid row, so its order must
    ''' match the order in which rows are added.
    ''' </summary>
    Private ReadOnly _classIcons As New List(Of Image)
    ''' <summary>
    ''' Every toolbar and menu image created by LoadToolbarIcon is kept here so ReleaseImages can
    ''' dispose it when the form closes.
    ''' </summary>
    Private ReadOnly _toolbarIcons As New List(Of Image)
    ''' <summary>
    ''' Pending XP for the four classes (indexes 0 to 3), addressed by grid row index. Nothing means
    ''' no value yet, and any Nothing slot blocks saving.
    ''' </summary>
    Private ReadOnly _targetXp(3) As UInteger?
    ''' <summary>
    ''' Each entry is a full copy of _targetXp taken before a change, so undo and redo restore all
    ''' four classes at once.
    ''' </summary>
    Private ReadOnly _undoHistory As New Stack(Of UInteger?())
    Private ReadOnly _redoHistory As New Stack(Of UInteger?())
    ''' <summary>
    ''' Profile decoded at the last load or save. Its class XP values are the baseline for dirty
    ''' checks, the change summary and the choice of which classes get patched.
    ''' </summary>
    Private _loadedProfile As SaveProfile
    Private _loadedPath As String
    ''' <summary>
    ''' SHA-256 digest of the file bytes at load or after the last save. SaveChanges compares it
    ''' against the disk to detect outside changes before writing.
    ''' </summary>
    Private _loadedFileHash() As Byte
    ''' <summary>
    ''' True while the grid is filled or values are applied from code, so the validation and
    ''' end-edit handlers ignore those changes.
    ''' </summary>
    Private _loadingGrid As Boolean
    Private _showFileLog As Boolean = True

    ''' <summary>
    ''' Sets up the window and its controls. The final UpdateSaveButton runs with no profile loaded,
    ''' which disables Save, Refresh, Max Out and Wipe until a file is opened.
    ''' </summary>
    Friend Sub New()
        Text = "OFRR Save Editor"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        ClientSize = New Size(800, 560)
        BackColor = SystemColors.Control
        Font = New Font("Microsoft Sans Serif", 8.25!)
        Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        ' Reads the stored preference before BuildUi attaches the CheckedChanged handler, so this
        ' assignment does not write the value straight back.
        _confirmChangesMenuItem.Checked = EditorPreferences.GetShowSaveConfirmation()
        BuildUi()
        LoadClassIcons()
        ConfigureGrid()
        UpdateSaveButton()
    End Sub

    ''' <summary>
    ''' Stacks five rows: menu bar 25 px, toolbar 28 px, the tabbed workspace taking the rest, file
    ''' log 112 px and status strip 23 px. With the 560 px client height the workspace gets 560 -
    ''' 188 = 372 px.
    ''' </summary>
    Private Sub BuildUi()
        With _shell
            .Dock = DockStyle.Fill
            .ColumnCount = 1
            .RowCount = 5
            .BackColor = SystemColors.Control
            .Margin = Padding.Empty
            .Padding = Padding.Empty
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 25.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0!))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 112.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 23.0!))
        End With

        Controls.Add(_shell)
        _shell.Controls.Add(BuildMenuBar(), 0, 0)
        _shell.Controls.Add(BuildIconToolbar(), 0, 1)
        _shell.Controls.Add(BuildWorkspace(), 0, 2)
        _shell.Controls.Add(BuildMessagesPane(), 0, 3)
        _shell.Controls.Add(BuildStatusStrip(), 0, 4)
        ' KeyPreview lets FormKeyDown see key presses before the focused control, including the
        ' grid.
        KeyPreview = True
        AddHandler KeyDown, AddressOf FormKeyDown
        AddHandler FormClosed, AddressOf ReleaseImages
        ' Hooked to Shown rather than run in the constructor, so the open dialog appears with the
        ' main window already visible as its owner.
        AddHandler Shown, AddressOf AutoOpenSave
    End Sub

    ''' <summary>
    ''' Builds the menu-style strip of drop-down buttons. The Save, Undo, Redo, Refresh, Max Out and
    ''' Wipe entries are the shared fields whose enabled state is managed elsewhere.
    ''' </summary>
    Private Function BuildMenuBar() As ToolStrip
        Dim tools As New ToolStrip With {
            .Dock = DockStyle.Fill,
            .GripStyle = ToolStripGripStyle.Hidden,
            .RenderMode = ToolStripRenderMode.System,
            .BackColor = SystemColors.MenuBar,
            .ImageScalingSize = New Size(16, 16),
            .Padding = New Padding(3, 0, 3, 0),
            .AutoSize = False,
            .Height = 25
        }

        Dim fileMenu As New ToolStripDropDownButton("File") With {.ShowDropDownArrow = False}
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Open...", LoadToolbarIcon("open"), AddressOf BrowseQzpgw) With {.ShortcutKeys = Keys.Control Or Keys.O})
        AddHandler _saveMenuItem.Click, AddressOf SaveChanges
        _saveMenuItem.Image = LoadToolbarIcon("save")
        fileMenu.DropDownItems.Add(_saveMenuItem)
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Exit", LoadToolbarIcon("exit"), Sub() Close()))

        Dim editMenu As New ToolStripDropDownButton("Edit") With {.ShowDropDownArrow = False}
        AddHandler _undoMenuItem.Click, AddressOf UndoEdit
        AddHandler _redoMenuItem.Click, AddressOf RedoEdit
        _undoMenuItem.Image = LoadToolbarIcon("undo")
        _redoMenuItem.Image = LoadToolbarIcon("redo")
        editMenu.DropDownItems.Add(_undoMenuItem)
        editMenu.DropDownItems.Add(_redoMenuItem)
        _maxOutMenuItem.Image = LoadToolbarIcon("maxout")
        _wipeSaveMenuItem.Image = LoadToolbarIcon("wipe")
        AddHandler _maxOutMenuItem.Click, AddressOf MaxOutClasses
        AddHandler _wipeSaveMenuItem.Click, AddressOf WipeSave
        editMenu.DropDownItems.Add(_maxOutMenuItem)
        editMenu.DropDownItems.Add(_wipeSaveMenuItem)
        editMenu.DropDownItems.Add(New ToolStripSeparator())
        editMenu.DropDownItems.Add(_backupMenuItem)
        editMenu.DropDownItems.Add(_confirmChangesMenuItem)
        ' Persists the confirmation preference whenever it changes, including when SaveChanges
        ' unticks it after the dialog's suppress option. A failed write is only logged, and the
        ' checkbox keeps its new state.
        AddHandler _confirmChangesMenuItem.CheckedChanged,
            Sub()
                Try
                    EditorPreferences.SetShowSaveConfirmation(_confirmChangesMenuItem.Checked)
                Catch ex As Exception
                    SetStatus("Could not save confirmation preference.", ex.Message)
                End Try
            End Sub

        Dim viewMenu As New ToolStripDropDownButton("View") With {.ShowDropDownArrow = False}
        AddHandler _refreshMenuItem.Click, AddressOf RefreshFromDisk
        _refreshMenuItem.Image = LoadToolbarIcon("refresh")
        viewMenu.DropDownItems.Add(_refreshMenuItem)
        Dim fileLogMenuItem As New ToolStripMenuItem("File Log", LoadToolbarIcon("filelog")) With {.CheckOnClick = True, .Checked = True}
        ' Showing or hiding the log sets row 3 to 112 px or 0 px. The percent-sized workspace row
        ' absorbs the freed or needed height.
        AddHandler fileLogMenuItem.CheckedChanged,
            Sub()
                _showFileLog = fileLogMenuItem.Checked
                _shell.RowStyles(3).Height = If(_showFileLog, 112.0!, 0.0!)
                _fileLogPane.Visible = _showFileLog
            End Sub
        viewMenu.DropDownItems.Add(fileLogMenuItem)

        Dim helpMenu As New ToolStripDropDownButton("Help") With {.ShowDropDownArrow = False}
        helpMenu.DropDownItems.Add(New ToolStripMenuItem("How to Use", LoadToolbarIcon("help"), AddressOf ShowHelp) With {.ShortcutKeys = Keys.F1})
        helpMenu.DropDownItems.Add(New ToolStripMenuItem("About OFRR Save Editor", LoadToolbarIcon("about"), AddressOf ShowAbout))

        tools.Items.AddRange({
            fileMenu,
            editMenu,
            viewMenu,
            helpMenu
        })

        Return tools
    End Function

    ''' <summary>
    ''' Builds the image-only toolbar. Open and Help are created here, and the other buttons are the
    ''' shared fields toggled by UpdateSaveButton and UpdateHistoryCommands.
    ''' </summary>
    Private Function BuildIconToolbar() As ToolStrip
        Dim toolbar As New ToolStrip With {
            .Dock = DockStyle.Fill,
            .GripStyle = ToolStripGripStyle.Hidden,
            .RenderMode = ToolStripRenderMode.System,
            .BackColor = SystemColors.MenuBar,
            .ImageScalingSize = New Size(16, 16),
            .Padding = New Padding(3, 1, 3, 1),
            .AutoSize = False,
            .Height = 28
        }

        Dim openButton As New ToolStripButton("Open", LoadToolbarIcon("open"), AddressOf BrowseQzpgw) With {
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .ToolTipText = "Open a QZPGW save file"
        }

        _saveToolbarButton.Image = LoadToolbarIcon("save")
        _saveToolbarButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        _saveToolbarButton.ToolTipText = "Save class XP changes"
        AddHandler _saveToolbarButton.Click, AddressOf SaveChanges

        _undoToolbarButton.Image = LoadToolbarIcon("undo")
        _undoToolbarButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        _undoToolbarButton.ToolTipText = "Undo"
        AddHandler _undoToolbarButton.Click, AddressOf UndoEdit

        _redoToolbarButton.Image = LoadToolbarIcon("redo")
        _redoToolbarButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        _redoToolbarButton.ToolTipText = "Redo"
        AddHandler _redoToolbarButton.Click, AddressOf RedoEdit

        _maxOutToolbarButton.Image = LoadToolbarIcon("maxout")
        _maxOutToolbarButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        _maxOutToolbarButton.ToolTipText = "Max Out: set every class to Level 20"
        AddHandler _maxOutToolbarButton.Click, AddressOf MaxOutClasses

        _wipeToolbarButton.Image = LoadToolbarIcon("wipe")
        _wipeToolbarButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        _wipeToolbarButton.ToolTipText = "Wipe Save: set every class XP to zero"
        AddHandler _wipeToolbarButton.Click, AddressOf WipeSave

        _refreshToolbarButton.Image = LoadToolbarIcon("refresh")
        _refreshToolbarButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        _refreshToolbarButton.ToolTipText = "Reload QZPGW from disk"
        AddHandler _refreshToolbarButton.Click, AddressOf RefreshFromDisk

        Dim helpButton As New ToolStripButton("Help", LoadToolbarIcon("help"), AddressOf ShowHelp) With {
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .ToolTipText = "Help"
        }

        toolbar.Items.AddRange({
            openButton,
            _saveToolbarButton,
            _undoToolbarButton,
            _redoToolbarButton,
            _refreshToolbarButton,
            _maxOutToolbarButton,
            _wipeToolbarButton,
            helpButton
        })
        Return toolbar
    End Function

    ''' <summary>
    ''' Loads an embedded PNG by name and throws if it is missing, which stops the form from being
    ''' built. The image is copied into a new Bitmap because an image read from a stream needs that
    ''' stream kept open. The copy lets both the stream and the source image be disposed here.
    ''' </summary>
    Private Function LoadToolbarIcon(iconName As String) As Image
        Dim resourceName = $"OFRR.XP.Editor.VB.icons.{iconName}.png"
        Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Throw New InvalidOperationException($"Missing toolbar icon: {iconName}")
            End If

            Using sourceImage As Image = Image.FromStream(stream)
                Dim icon As New Bitmap(sourceImage)
                _toolbarIcons.Add(icon)
                Return icon
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates the tab control. The first tab hosts the class grid and the second holds only static
    ''' placeholder boxes.
    ''' </summary>
    Private Function BuildWorkspace() As Control
        Dim tabs As New TabControl With {
            .Dock = DockStyle.Fill,
            .HotTrack = True
        }

        Dim classPage As New TabPage("Class Setup") With {.BackColor = SystemColors.Window}
        _grid.Dock = DockStyle.Fill
        classPage.Controls.Add(_grid)
        tabs.TabPages.Add(classPage)
        tabs.TabPages.Add(BuildPlayerProgressPage())

        Return tabs
    End Function

    ''' <summary>
    ''' Splits the page 55/45 between two read-only placeholder boxes. Nothing on this tab reads or
    ''' changes save data.
    ''' </summary>
    Private Function BuildPlayerProgressPage() As TabPage
        Dim page As New TabPage("Player Progress") With {.BackColor = SystemColors.Control}
        Dim progressLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(10),
            .BackColor = SystemColors.Control
        }
        progressLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        progressLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 55.0!))
        progressLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 45.0!))
        progressLayout.Controls.Add(BuildProgressPlaceholder("Skills", "Skill ranks and available points are not available in this version."), 0, 0)
        progressLayout.Controls.Add(BuildProgressPlaceholder("Awards", "Award history and award points are not available in this version."), 0, 1)
        page.Controls.Add(progressLayout)
        Return page
    End Function

    Private Function BuildProgressPlaceholder(title As String, detail As String) As Control
        Dim box As New GroupBox With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(12),
            .BackColor = SystemColors.Control
        }
        box.Controls.Add(New Label With {
            .Text = detail & Environment.NewLine & "Support is under investigation.",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = SystemColors.GrayText
        })
        Return box
    End Function

    ''' <summary>
    ''' Seeds the log with a hint line without a timestamp. That line is longer than ten characters,
    ''' so the Substring(10) check in SetStatus still works on it.
    ''' </summary>
    Private Function BuildMessagesPane() As Control
        _fileLogPane.Text = "File Log"
        _fileLogPane.Dock = DockStyle.Fill
        _fileLogPane.Padding = New Padding(5)
        _fileLogPane.BackColor = SystemColors.Control
        _messageList.Dock = DockStyle.Fill
        _messageList.BorderStyle = BorderStyle.Fixed3D
        _messageList.IntegralHeight = False
        _messageList.Items.Add("Choose QZPGW once; it will load automatically next time.")
        _fileLogPane.Controls.Add(_messageList)
        Return _fileLogPane
    End Function

    ''' <summary>
    ''' Spring lets the status label take all width the version label does not use. Splitting on "+"
    ''' keeps only the part of the product version before any plus sign.
    ''' </summary>
    Private Function BuildStatusStrip() As StatusStrip
        Dim strip As New StatusStrip With {
            .Dock = DockStyle.Fill,
            .SizingGrip = False,
            .RenderMode = ToolStripRenderMode.System
        }
        _statusLabel.Spring = True
        _statusLabel.TextAlign = ContentAlignment.MiddleLeft
        strip.Items.Add(_statusLabel)
        _versionStatusLabel.Text = $"OFRR Save Editor  {Application.ProductVersion.Split("+"c)(0)}"
        strip.Items.Add(_versionStatusLabel)
        Return strip
    End Function

    ''' <summary>
    ''' Sets up a three-column grid: Class, XP and Level. Rows can't be added, deleted or sorted, so
    ''' row index stays equal to class index throughout the form.
    ''' </summary>
    Private Sub ConfigureGrid()
        _grid.Dock = DockStyle.Fill
        _grid.AllowUserToAddRows = False
        _grid.AllowUserToDeleteRows = False
        _grid.AllowUserToResizeRows = False
        _grid.MultiSelect = False
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.RowHeadersVisible = False
        _grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        _grid.BackgroundColor = SystemColors.Window
        _grid.BorderStyle = BorderStyle.Fixed3D
        _grid.GridColor = SystemColors.ControlDark
        _grid.EnableHeadersVisualStyles = False
        _grid.ColumnHeadersDefaultCellStyle.BackColor = SystemColors.Control
        _grid.ColumnHeadersDefaultCellStyle.ForeColor = SystemColors.ControlText
        _grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = SystemColors.Control
        _grid.DefaultCellStyle.SelectionBackColor = SystemColors.Highlight
        _grid.DefaultCellStyle.SelectionForeColor = SystemColors.HighlightText
        _grid.ColumnHeadersHeight = 24
        _grid.RowTemplate.Height = 30
        _grid.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2

        ' Read-only and drawn by PaintClassIcon. Validation and end-edit handlers skip column 0.
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "Class",
            .HeaderText = "Class",
            .ReadOnly = True,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .Width = 205,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })

        ' Typed as UInteger and shown with en-US N0 formatting, so 306200 displays as "306,200".
        ' That is why validation and end-edit strip commas before parsing.
        Dim xpColumn = New DataGridViewTextBoxColumn With {
            .Name = "XP",
            .HeaderText = "XP",
            .ValueType = GetType(UInteger),
            .FillWeight = 110.0!,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        xpColumn.DefaultCellStyle.Format = "N0"
        xpColumn.DefaultCellStyle.FormatProvider = CultureInfo.GetCultureInfo("en-US")
        _grid.Columns.Add(xpColumn)

        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "Level",
            .HeaderText = "Level",
            .ValueType = GetType(Integer),
            .FillWeight = 70.0!,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })

        ' CellValidating can reject input and keep the editor open. CellEndEdit then runs only
        ' after a value has been accepted.
        AddHandler _grid.CellPainting, AddressOf PaintClassIcon
        AddHandler _grid.CellValidating, AddressOf ValidateGridCell
        AddHandler _grid.CellEndEdit, AddressOf FinishGridCellEdit
    End Sub

    ''' <summary>
    ''' Custom-paints only data cells in the Class column that have a matching icon. It draws the
    ''' background and border, then the icon, then the name text. Setting Handled stops the default
    ''' painting from drawing over it.
    ''' </summary>
    Private Sub PaintClassIcon(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex <> 0 OrElse e.RowIndex >= _classIcons.Count Then
            Return
        End If

        e.PaintBackground(e.CellBounds, True)
        e.Paint(e.CellBounds, DataGridViewPaintParts.Border)
        ' Icon is 24x24 px, 5 px from the left and vertically centred but never closer than 2 px
        ' to the top. With 30 px rows the offset is max(2, (30 - 24) \ 2) = 3.
        Dim iconBounds = New Rectangle(e.CellBounds.Left + 5, e.CellBounds.Top + Math.Max(2, (e.CellBounds.Height - 24) \ 2), 24, 24)
        e.Graphics.DrawImage(_classIcons(e.RowIndex), iconBounds)
        ' Text starts 5 px right of the icon. For the 205 px Class column that is 34 px in, with
        ' width 205 - 24 - 14 = 167 px, and overflow is ended with an ellipsis.
        Dim textBounds = New Rectangle(
            iconBounds.Right + 5,
            e.CellBounds.Top,
            e.CellBounds.Width - iconBounds.Width - 14,
            e.CellBounds.Height)
        ' Selected rows use the grid's selection text colour so the name stays readable on the
        ' highlight.
        Dim textColor = If((e.State And DataGridViewElementStates.Selected) = DataGridViewElementStates.Selected, _grid.DefaultCellStyle.SelectionForeColor, e.CellStyle.ForeColor)
        TextRenderer.DrawText(e.Graphics, Convert.ToString(e.FormattedValue), _grid.Font, textBounds, textColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Loads the four class icons in a fixed order that PaintClassIcon pairs with grid rows 0 to 3.
    ''' A missing resource throws and stops construction.
    ''' </summary>
    Private Sub LoadClassIcons()
        For Each className In {"rifleman", "grenadier", "scout", "autorifle"}
            Dim resourceName = $"OFRR.XP.Editor.VB.classes.{className}.png"
            Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
                If stream Is Nothing Then
                    Throw New InvalidOperationException($"Missing class icon: {className}")
                End If

                Using sourceImage As Image = Image.FromStream(stream)
                    _classIcons.Add(New Bitmap(sourceImage))
                End Using
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Runs on FormClosed and disposes every bitmap copy made by LoadClassIcons and
    ''' LoadToolbarIcon.
    ''' </summary>
    Private Sub ReleaseImages(sender As Object, e As FormClosedEventArgs)
        For Each image In _classIcons
            image.Dispose()
        Next

        For Each image In _toolbarIcons
            image.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Handles shortcuts at form level, ahead of the focused control. Suppressing the key press
    ''' keeps it from also reaching the grid, for example as an edit keystroke.
    ''' </summary>
    Private Sub FormKeyDown(sender As Object, e As KeyEventArgs)
        If e.Control AndAlso e.KeyCode = Keys.O Then
            BrowseQzpgw(sender, EventArgs.Empty)
            e.SuppressKeyPress = True
        ElseIf e.Control AndAlso e.KeyCode = Keys.S Then
            ' Ctrl+S saves only when the Save command is enabled, but the key is swallowed either
            ' way. Undo and Redo check their own stacks, so they are called unconditionally.
            If _saveMenuItem.Enabled Then SaveChanges(sender, EventArgs.Empty)
            e.SuppressKeyPress = True
        ElseIf e.Control AndAlso e.KeyCode = Keys.Z Then
            UndoEdit(sender, EventArgs.Empty)
            e.SuppressKeyPress = True
        ElseIf e.Control AndAlso e.KeyCode = Keys.Y Then
            RedoEdit(sender, EventArgs.Empty)
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.F1 Then
            ShowHelp(sender, EventArgs.Empty)
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.F5 Then
            RefreshFromDisk(sender, EventArgs.Empty)
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Shows an open dialog whose first filter matches a file named exactly QZPGW, then loads the
    ''' choice.
    ''' </summary>
    Private Sub BrowseQzpgw(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog With {
            .Title = "Open QZPGW Save File",
            .Filter = "QZPGW save file (QZPGW)|QZPGW|All files (*.*)|*.*",
            .CheckFileExists = True,
            .CheckPathExists = True,
            .FileName = "QZPGW",
            .ValidateNames = True
        }
            ' Starts the dialog in the folder of the loaded file, or failing that the remembered
            ' one. It does so only when that folder still exists.
            Dim currentPath = If(_loadedPath, EditorPreferences.GetLastSavePath())
            If Not String.IsNullOrWhiteSpace(currentPath) AndAlso Directory.Exists(Path.GetDirectoryName(currentPath)) Then
                dialog.InitialDirectory = Path.GetDirectoryName(currentPath)
            End If

            ' Cancelling returns without touching the currently loaded save.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            ' LoadSave assigns its fields only after decoding succeeds. A failed open is therefore
            ' reported in the log and a message box while the previous save stays loaded.
            Try
                LoadSave(dialog.FileName)
            Catch ex As Exception
                SetStatus("Could not open QZPGW.", ex.Message)
                MessageBox.Show(Me, ex.Message, "Could Not Open Save", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Opens the remembered save when the window first appears. If no path is stored, the file is
    ''' gone or loading throws, it logs why and falls back to the open dialog.
    ''' </summary>
    Private Sub AutoOpenSave(sender As Object, e As EventArgs)
        Dim remembered = EditorPreferences.GetLastSavePath()
        If String.IsNullOrWhiteSpace(remembered) Then
            SetStatus("Choose your save file.", "Select QZPGW once; it will open automatically next time.")
            BrowseQzpgw(sender, EventArgs.Empty)
            Return
        End If

        If Not File.Exists(remembered) Then
            SetStatus("The remembered QZPGW was not found.", remembered)
            BrowseQzpgw(sender, EventArgs.Empty)
            Return
        End If

        Try
            LoadSave(remembered)
        Catch ex As Exception
            SetStatus("Could not open the remembered QZPGW.", ex.Message)
            BrowseQzpgw(sender, EventArgs.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a save and resets all per-file state. Reading and decoding come first, so a bad file
    ''' throws before any field changes. Path, remembered path, digest and history are then replaced
    ''' together, and the grid and commands refreshed.
    ''' </summary>
    Private Sub LoadSave(savePath As String)
        ' Accepts only a file literally named QZPGW, ignoring case. For example "qzpgw" passes but
        ' "QZPGW.bak" throws.
        If Not String.Equals(Path.GetFileName(savePath), "QZPGW", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Select or enter the file named QZPGW.")
        End If

        Dim bytes = File.ReadAllBytes(savePath)
        Dim profile = QzpgwCodec.Decode(bytes)
        _loadedProfile = profile
        _loadedPath = Path.GetFullPath(savePath)
        EditorPreferences.SetLastSavePath(_loadedPath)
        ' Digest of exactly the bytes that were decoded. SaveChanges compares it against fresh
        ' reads to spot changes made by anything else.
        _loadedFileHash = SHA256.HashData(bytes)
        _undoHistory.Clear()
        _redoHistory.Clear()
        LoadGrid(profile)
        SetStatus("Save loaded.", $"Loaded {_loadedPath}")
        UpdateSaveButton()
        UpdateHistoryCommands()
    End Sub

    ''' <summary>
    ''' Rebuilds the rows and resets _targetXp to the loaded XP, so nothing starts dirty and the new
    ''' rows carry default styles. Slots are chosen by item.Index while rows follow enumeration
    ''' order, and the rest of the form expects the two to coincide.
    ''' </summary>
    Private Sub LoadGrid(profile As SaveProfile)
        _loadingGrid = True
        Try
            _grid.Rows.Clear()
            For Each item In profile.Classes
                _targetXp(item.Index) = item.Xp
                _grid.Rows.Add(item.Name, item.Xp, item.Level)
            Next
        Finally
            _loadingGrid = False
        End Try
    End Sub

    ''' <summary>
    ''' Checks typed XP or Level text before it is committed. Loading, header cells and the
    ''' read-only Class column are skipped.
    ''' </summary>
    Private Sub ValidateGridCell(sender As Object, e As DataGridViewCellValidatingEventArgs)
        If _loadingGrid OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 1 Then Return

        ' A null formatted value becomes an empty string, which then fails the parse below.
        Dim text = Convert.ToString(e.FormattedValue, CultureInfo.GetCultureInfo("en-US"))?.Trim()
        If text Is Nothing Then text = String.Empty
        Dim isValid As Boolean

        If e.ColumnIndex = 1 Then
            Dim xp As UInteger
            ' Commas are removed first because the column shows en-US thousands separators.
            ' NumberStyles.None then allows digits only: "306,200" passes, while "-5", "1.5", " 7"
            ' after trimming aside, and "306201" fail.
            isValid = UInteger.TryParse(text.Replace(",", String.Empty), NumberStyles.None, CultureInfo.InvariantCulture, xp) AndAlso xp <= MaxXp
        Else
            Dim level As Integer
            ' Levels must be whole numbers from 1 to 20 with no sign or separators.
            isValid = Integer.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, level) AndAlso level >= 1 AndAlso level <= 20
        End If

        If Not isValid Then
            ' Cancelling keeps the cell in edit mode with the rejected text until the user enters
            ' a valid value or escapes.
            e.Cancel = True
            Dim limitText = If(e.ColumnIndex = 1, "Enter XP from 0 to 306,200.", "Enter a level from 1 to 20.")
            MessageBox.Show(Me, limitText, "Invalid Value", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Runs after an accepted edit and keeps XP and Level in step. An XP edit recomputes the level,
    ''' and a level edit replaces XP with the XP for that level.
    ''' </summary>
    Private Sub FinishGridCellEdit(sender As Object, e As DataGridViewCellEventArgs)
        If _loadingGrid OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 1 Then Return

        Dim row = _grid.Rows(e.RowIndex)
        If e.ColumnIndex = 1 Then
            Dim xp As UInteger
            ' Parses the committed cell value again, stripping commas in case it is still text.
            ' For example, a committed 306200 yields xp = 306200 and level = GetLevel(306200).
            If UInteger.TryParse(If(Convert.ToString(row.Cells(1).Value, CultureInfo.InvariantCulture), String.Empty).Replace(",", String.Empty), NumberStyles.None, CultureInfo.InvariantCulture, xp) Then
                Dim level = QzpgwCodec.GetLevel(xp)
                ' The snapshot is taken before _targetXp changes, so undo returns to the previous
                ' value. Re-entering the same XP records no undo step.
                If Not _targetXp(e.RowIndex).HasValue OrElse _targetXp(e.RowIndex).Value <> xp Then RecordEdit()
                _targetXp(e.RowIndex) = xp
                ' Writing the parsed number back normalises the cell to a UInteger, so it
                ' redisplays with N0 formatting.
                row.Cells(1).Value = xp
                row.Cells(2).Value = level
                UpdateDirtyCellStyle(e.RowIndex)
                SetStatus("Level updated from XP.", $"{row.Cells(0).Value}: {xp:N0} XP = Level {level}")
            End If
        Else
            Dim level As Integer
            ' A level edit snaps XP to GetXpForLevel(level). Any XP the class had inside that
            ' level is replaced.
            If Integer.TryParse(If(Convert.ToString(row.Cells(2).Value, CultureInfo.InvariantCulture), String.Empty), NumberStyles.None, CultureInfo.InvariantCulture, level) AndAlso level >= 1 AndAlso level <= 20 Then
                Dim xp = QzpgwCodec.GetXpForLevel(level)
                If Not _targetXp(e.RowIndex).HasValue OrElse _targetXp(e.RowIndex).Value <> xp Then RecordEdit()
                _targetXp(e.RowIndex) = xp
                row.Cells(1).Value = xp
                row.Cells(2).Value = level
                UpdateDirtyCellStyle(e.RowIndex)
                SetStatus("XP updated from level.", $"{row.Cells(0).Value}: Level {level} starts at {xp:N0} XP")
            End If
        End If

        ' Called on every exit from the edit, so Save reflects whether any class still differs
        ' from the file.
        UpdateSaveButton()
    End Sub

    ''' <summary>
    ''' Enables commands from the current state. With no profile everything file-related is off.
    ''' With a profile, Refresh, Max Out and Wipe are on, and Save depends on the pending values.
    ''' </summary>
    Private Sub UpdateSaveButton()
        If _loadedProfile Is Nothing Then
            _saveMenuItem.Enabled = False
            _refreshMenuItem.Enabled = False
            _saveToolbarButton.Enabled = False
            _refreshToolbarButton.Enabled = False
            _maxOutMenuItem.Enabled = False
            _wipeSaveMenuItem.Enabled = False
            _maxOutToolbarButton.Enabled = False
            _wipeToolbarButton.Enabled = False
            Return
        End If

        _refreshMenuItem.Enabled = True
        _refreshToolbarButton.Enabled = True
        _maxOutMenuItem.Enabled = True
        _wipeSaveMenuItem.Enabled = True
        _maxOutToolbarButton.Enabled = True
        _wipeToolbarButton.Enabled = True

        Dim hasChanges = False
        ' Any unset slot disables Save at once. Otherwise Save is enabled only if at least one
        ' class differs from the loaded XP.
        For index = 0 To 3
            If Not _targetXp(index).HasValue Then
                _saveMenuItem.Enabled = False
                _saveToolbarButton.Enabled = False
                Return
            End If
            If _targetXp(index).Value <> _loadedProfile.Classes(index).Xp Then hasChanges = True
        Next

        _saveMenuItem.Enabled = hasChanges
        _saveToolbarButton.Enabled = hasChanges
    End Sub

    ''' <summary>
    ''' Call before changing _targetXp. It pushes the current values as an undo point and starts a
    ''' new branch by dropping any redo steps.
    ''' </summary>
    Private Sub RecordEdit()
        _undoHistory.Push(CopyTargetXp())
        _redoHistory.Clear()
        UpdateHistoryCommands()
    End Sub

    ''' <summary>
    ''' Clone copies the array of nullable values, so later writes to _targetXp do not alter stored
    ''' snapshots.
    ''' </summary>
    Private Function CopyTargetXp() As UInteger?()
        Return CType(_targetXp.Clone(), UInteger?())
    End Function

    Private Sub UpdateHistoryCommands()
        _undoMenuItem.Enabled = _undoHistory.Count > 0
        _redoMenuItem.Enabled = _redoHistory.Count > 0
        _undoToolbarButton.Enabled = _undoHistory.Count > 0
        _redoToolbarButton.Enabled = _redoHistory.Count > 0
    End Sub

    ''' <summary>
    ''' Saves the current values for redo, then restores the most recent undo snapshot. Redo below
    ''' is the mirror image.
    ''' </summary>
    Private Sub UndoEdit(sender As Object, e As EventArgs)
        If _undoHistory.Count = 0 Then Return
        _redoHistory.Push(CopyTargetXp())
        ApplyTargetXp(_undoHistory.Pop(), "Edit undone.")
    End Sub

    Private Sub RedoEdit(sender As Object, e As EventArgs)
        If _redoHistory.Count = 0 Then Return
        _undoHistory.Push(CopyTargetXp())
        ApplyTargetXp(_redoHistory.Pop(), "Edit redone.")
    End Sub

    ''' <summary>
    ''' Copies a full snapshot into _targetXp and the grid with the handler guard set. A slot that
    ''' is Nothing leaves its cells as they are, though its highlight is still recomputed. Save and
    ''' history commands are then refreshed.
    ''' </summary>
    Private Sub ApplyTargetXp(values() As UInteger?, message As String)
        _loadingGrid = True
        Try
            For index = 0 To 3
                _targetXp(index) = values(index)
                If values(index).HasValue Then
                    _grid.Rows(index).Cells(1).Value = values(index).Value
                    _grid.Rows(index).Cells(2).Value = QzpgwCodec.GetLevel(values(index).Value)
                End If
                UpdateDirtyCellStyle(index)
            Next
        Finally
            _loadingGrid = False
        End Try
        SetStatus(message, "XP edits were restored.")
        UpdateSaveButton()
        UpdateHistoryCommands()
    End Sub

    ''' <summary>
    ''' A row counts as dirty only when a profile is loaded, its slot has a value, and that value
    ''' differs from the loaded XP. XP and Level cells are highlighted together.
    ''' </summary>
    Private Sub UpdateDirtyCellStyle(rowIndex As Integer)
        Dim isDirty = _loadedProfile IsNot Nothing AndAlso
            _targetXp(rowIndex).HasValue AndAlso
            _targetXp(rowIndex).Value <> _loadedProfile.Classes(rowIndex).Xp
        SetDirtyCellStyle(_grid.Rows(rowIndex).Cells(1), isDirty)
        SetDirtyCellStyle(_grid.Rows(rowIndex).Cells(2), isDirty)
    End Sub

    ''' <summary>
    ''' Color.Empty clears the cell-level override, so a clean cell falls back to the grid's default
    ''' and selection colours.
    ''' </summary>
    Private Shared Sub SetDirtyCellStyle(cell As DataGridViewCell, isDirty As Boolean)
        cell.Style.BackColor = If(isDirty, PendingEditColor, Color.Empty)
        cell.Style.SelectionBackColor = If(isDirty, PendingEditColor, Color.Empty)
        cell.Style.SelectionForeColor = If(isDirty, SystemColors.ControlText, Color.Empty)
    End Sub

    ''' <summary>
    ''' Writes pending XP to disk in checked stages, and any failure throws to the catch before the
    ''' file is replaced. Stages: preconditions, a digest check, optional confirmation, in-memory
    ''' patch and verify, optional verified backup, a flushed and verified temporary file, a final
    ''' digest check, then the swap and reload.
    ''' </summary>
    Private Sub SaveChanges(sender As Object, e As EventArgs)
        Dim temporaryPath As String = Nothing
        Dim backupPath As String = Nothing

        Try
            ' Both checks throw instead of returning, so the user sees the reason in the error
            ' box.
            If _loadedProfile Is Nothing OrElse _loadedPath Is Nothing OrElse _loadedFileHash Is Nothing Then
                Throw New InvalidOperationException("Open a valid QZPGW save first.")
            End If

            For Each targetXp In _targetXp
                If Not targetXp.HasValue Then Throw New InvalidOperationException("Set XP for every class before saving.")
            Next

            ' Re-reads the file and compares digests byte for byte. If it changed since loading,
            ' saving stops rather than overwrite those changes.
            Dim currentBytes = File.ReadAllBytes(_loadedPath)
            If Not CryptographicOperations.FixedTimeEquals(SHA256.HashData(currentBytes), _loadedFileHash) Then
                Throw New IOException("QZPGW changed after it was opened. Reopen the save to avoid overwriting newer progress.")
            End If

            ' Returning here skips writing. The Finally block still runs, but nothing has been
            ' created yet. Ticking the suppress option unticks the menu item, whose handler stores
            ' the preference.
            If _confirmChangesMenuItem.Checked Then
                Using confirmation As New SaveConfirmationForm(BuildChangeSummary())
                    If confirmation.ShowDialog(Me) <> DialogResult.OK Then Return
                    If confirmation.SuppressFutureWarning Then _confirmChangesMenuItem.Checked = False
                End Using
            End If

            ' Patches only classes whose XP differs from the loaded profile, feeding each result
            ' into the next call, starting from the bytes just checked.
            Dim updatedBytes = currentBytes
            For index = 0 To 3
                Dim newXp = _targetXp(index).Value
                If newXp <> _loadedProfile.Classes(index).Xp Then
                    updatedBytes = QzpgwCodec.ChangeClassXp(updatedBytes, index, newXp)
                End If
            Next

            ' Decodes the patched bytes and requires every class to read back as its target, so an
            ' unchanged class is also checked.
            Dim verified = QzpgwCodec.Decode(updatedBytes)
            For index = 0 To 3
                If verified.Classes(index).Xp <> _targetXp(index).Value Then
                    Throw New InvalidDataException("An XP value failed verification.")
                End If
            Next

            ' Backs up the unchanged file into a new folder beside it, named with the time down to
            ' milliseconds. overwrite:=False makes an existing copy throw, and the copy must hash
            ' to the loaded digest. backupPath is set before copying so the error box can point to
            ' it.
            If _backupMenuItem.Checked Then
                Dim backupFolder = Path.Combine(Path.GetDirectoryName(_loadedPath), "OFRR_Backup_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture))
                Directory.CreateDirectory(backupFolder)
                backupPath = Path.Combine(backupFolder, "QZPGW")
                File.Copy(_loadedPath, backupPath, overwrite:=False)
                If Not CryptographicOperations.FixedTimeEquals(SHA256.HashData(File.ReadAllBytes(backupPath)), _loadedFileHash) Then
                    Throw New IOException("The backup does not match the original save. No changes were applied.")
                End If
            End If

            ' Writes to a uniquely named temporary file in the same folder. CreateNew refuses an
            ' existing file, and Flush(True) pushes the data to disk before it is read back.
            temporaryPath = _loadedPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Using stream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                stream.Write(updatedBytes, 0, updatedBytes.Length)
                stream.Flush(True)
            End Using
            ' Reads the temporary file back from disk and decodes it, so the check covers what was
            ' actually written.
            Dim temporarySave = QzpgwCodec.Decode(File.ReadAllBytes(temporaryPath))

            For index = 0 To 3
                If temporarySave.Classes(index).Xp <> _targetXp(index).Value Then
                    Throw New InvalidDataException("The temporary save failed verification.")
                End If
            Next
            ' Last digest check just before the swap, narrowing the window in which an outside
            ' change could be overwritten.
            If Not CryptographicOperations.FixedTimeEquals(SHA256.HashData(File.ReadAllBytes(_loadedPath)), _loadedFileHash) Then
                Throw New IOException("QZPGW changed while the edit was prepared. It was not replaced. Reopen the save.")
            End If

            ' Replaces the save with the temporary file without keeping a replace backup. Clearing
            ' temporaryPath afterwards stops the Finally block from deleting the file that is now
            ' the save.
            File.Replace(temporaryPath, _loadedPath, Nothing)
            temporaryPath = Nothing
            ' Reloads the baseline from what is now on disk. History is cleared because old
            ' snapshots were relative to the previous baseline.
            Dim finalBytes = File.ReadAllBytes(_loadedPath)
            _loadedProfile = QzpgwCodec.Decode(finalBytes)
            _loadedFileHash = SHA256.HashData(finalBytes)
            _undoHistory.Clear()
            _redoHistory.Clear()
            LoadGrid(_loadedProfile)
            UpdateHistoryCommands()
            SetStatus(If(backupPath Is Nothing, "Changes saved to QZPGW.", "Changes saved. Backup created."), _loadedPath)
        Catch ex As Exception
            ' Logs the error and shows it, adding the backup location when a backup was made
            ' before the failure.
            SetStatus("Save failed. See error details.", ex.Message)
            Dim backupMessage = If(backupPath Is Nothing, String.Empty, $"{Environment.NewLine}{Environment.NewLine}Backup preserved at:{Environment.NewLine}{backupPath}")
            MessageBox.Show(Me, ex.Message & backupMessage, "Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Removes a leftover temporary file after any failure. A failed delete is ignored so
            ' it cannot mask the original error.
            If temporaryPath IsNot Nothing AndAlso File.Exists(temporaryPath) Then
                Try
                    File.Delete(temporaryPath)
                Catch
                End Try
            End If
        End Try

        ' After a successful save the grid matches the new baseline, so this disables Save. After
        ' a failure the pending edits remain and Save stays available.
        UpdateSaveButton()
    End Sub

    ''' <summary>
    ''' Lists one line per changed class, as name, old XP and level, then new XP and level from
    ''' GetLevel. It requires every slot to have a value, which SaveChanges checks before calling.
    ''' </summary>
    Private Function BuildChangeSummary() As String
        Dim changes As New List(Of String)
        For index = 0 To 3
            Dim current = _loadedProfile.Classes(index)
            Dim target = _targetXp(index).Value
            If target <> current.Xp Then
                changes.Add($"{current.Name}: {current.Xp:N0} XP (Level {current.Level}) -> {target:N0} XP (Level {QzpgwCodec.GetLevel(target)})")
            End If
        Next
        Return String.Join(Environment.NewLine, changes)
    End Function

    ''' <summary>
    ''' Reloads the current file from disk, discarding pending edits and history. An enabled Save
    ''' command stands for unsaved edits, and in that case the user must confirm.
    ''' </summary>
    Private Sub RefreshFromDisk(sender As Object, e As EventArgs)
        If _loadedPath Is Nothing Then Return
        If _saveMenuItem.Enabled AndAlso
            MessageBox.Show(Me, "Discard the unsaved XP edits and reload QZPGW?", "Refresh Save", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Try
            LoadSave(_loadedPath)
        Catch ex As Exception
            SetStatus("Could not refresh QZPGW.", ex.Message)
            MessageBox.Show(Me, ex.Message, "Could Not Refresh Save", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets all four classes to MaxXp as one undoable step. If they already all hold MaxXp it
    ''' returns early, so no empty undo entry is recorded.
    ''' </summary>
    Private Sub MaxOutClasses(sender As Object, e As EventArgs)
        If _loadedProfile Is Nothing Then Return

        Dim values(3) As UInteger?
        For index = 0 To values.Length - 1
            values(index) = MaxXp
        Next

        ' Unset slots count as different, so Max Out still applies when some class has no value.
        If Enumerable.All(Enumerable.Range(0, 4), Function(index) _targetXp(index).HasValue AndAlso _targetXp(index).Value = MaxXp) Then Return
        RecordEdit()
        ApplyTargetXp(values, "All classes set to Level 20.")
    End Sub

    ''' <summary>
    ''' Sets every class to zero XP as one undoable step after a warning whose default answer is No.
    ''' Nothing is written until the user saves.
    ''' </summary>
    Private Sub WipeSave(sender As Object, e As EventArgs)
        If _loadedProfile Is Nothing Then Return
        If MessageBox.Show(Me,
            "Set the XP for all four classes to 0? This change will remain pending until you save the QZPGW file.",
            "Wipe Save",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Dim values(3) As UInteger?
        For index = 0 To values.Length - 1
            values(index) = 0UI
        Next

        ' Returns without a history entry when all four slots are already zero.
        If Enumerable.All(Enumerable.Range(0, 4), Function(index) _targetXp(index).HasValue AndAlso _targetXp(index).Value = 0UI) Then Return
        RecordEdit()
        ApplyTargetXp(values, "All class XP set to zero.")
    End Sub

    ''' <summary>
    ''' Shows message in the status bar and appends detail to the log with a timestamp, unless it
    ''' repeats the last entry. Substring(10) skips the "HH:mm:ss" time plus two spaces, so
    ''' "14:03:22  Save loaded" compares as "Save loaded". Each call adds at most one line, so
    ''' removing one keeps the log at 100 entries.
    ''' </summary>
    Private Sub SetStatus(message As String, detail As String)
        _statusLabel.Text = message
        If _messageList.Items.Count = 0 OrElse
            Not String.Equals(Convert.ToString(_messageList.Items(_messageList.Items.Count - 1)).Substring(10), detail, StringComparison.Ordinal) Then
            _messageList.Items.Add($"{DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture)}  {detail}")
        End If
        If _messageList.Items.Count > 100 Then _messageList.Items.RemoveAt(0)
        ' Scrolls so the newest entry is visible.
        If _messageList.Items.Count > 0 Then _messageList.TopIndex = _messageList.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Shows the help window modally and disposes it when closed.
    ''' </summary>
    Private Sub ShowHelp(sender As Object, e As EventArgs)
        Using help As New HelpForm()
            help.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Shows the about window modally and disposes it when closed.
    ''' </summary>
    Private Sub ShowAbout(sender As Object, e As EventArgs)
        Using about As New AboutForm()
            about.ShowDialog(Me)
        End Using
    End Sub
End Class
