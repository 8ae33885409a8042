' Builds a fixed-size help dialog entirely in code. A contents tree sits on the left; on the
' right, a stretched banner sits beside an article area with a title, a summary and either a
' read-only text body or a level-to-XP table. Each topic node carries a section key in its Tag.
' Selecting a node raises AfterSelect, which routes that key through DisplaySection to SetArticle,
' and the Shown handler starts this cycle by selecting the welcome node. The body and the table
' share the article row, and DisplaySection makes exactly one of them visible for each topic.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Reflection

'''<summary>
''' Presents integrated reference articles without interrupting an open save.
''' </summary>
Friend NotInheritable Class HelpForm

    ''' <summary>
    ''' These are the eight section keys that PopulateContents assigns as node Tags and that
    ''' DisplaySection handles; keep the three in step when adding a topic.
    ''' </summary>
    Private Shared ReadOnly TopicKeys() As String = {
        "welcome",
        "open",
        "edit",
        "thresholds",
        "save",
        "skills",
        "awards",
        "next"
    }

    Friend Sub New()
        Text = "OFRR Save Editor - Help"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(700, 405)
        Font = New Font("Microsoft Sans Serif", 8.25F)
        BackColor = SystemColors.Control

        Dim rootLayout As New TableLayoutPanel()
        rootLayout.Dock = DockStyle.Fill
        rootLayout.ColumnCount = 1
        rootLayout.RowCount = 1
        rootLayout.Margin = Padding.Empty
        rootLayout.Padding = Padding.Empty
        Controls.Add(rootLayout)

        Dim content As New TableLayoutPanel()
        content.Dock = DockStyle.Fill
        content.ColumnCount = 2
        content.RowCount = 1
        content.Margin = Padding.Empty
        content.Padding = Padding.Empty
        ' The contents column is a fixed 210 pixels wide, and the article side takes all the
        ' remaining width.
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        rootLayout.Controls.Add(content, 0, 1)

        Dim banner As Image
        ' Loads the embedded banner by its manifest resource name; if the resource is missing,
        ' construction stops with an exception instead of showing an empty picture.
        Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("OFRR.XP.Editor.VB.lateralbanner.png")
            If stream Is Nothing Then Throw New InvalidOperationException("Missing Help banner resource.")

            ' Image.FromStream needs its stream to stay open for the image's lifetime, so the
            ' picture is copied into a standalone Bitmap before both the stream and the source
            ' image are disposed.
            Using sourceImage = Image.FromStream(stream)
                banner = New Bitmap(sourceImage)
            End Using
        End Using

        Dim bannerDisplay As New PictureBox() With {
            .Image = banner,
            .Dock = DockStyle.Fill,
            .SizeMode = PictureBoxSizeMode.StretchImage,
            .BackColor = SystemColors.Window}
        ' The form owns the copied bitmap, so it is disposed when the dialog closes.
        AddHandler FormClosed, Sub() banner.Dispose()

        With _contents
            .Dock = DockStyle.Fill
            ' Keeps the current topic highlighted even while focus is in the article text or the
            ' table.
            .HideSelection = False
            .BorderStyle = BorderStyle.Fixed3D
            .BackColor = SystemColors.Window
            .Font = Font
        End With
        AddHandler _contents.AfterSelect, AddressOf ContentsSelectionChanged
        PopulateContents()

        Dim contentsPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6),
            .BackColor = SystemColors.Control}
        contentsPanel.Controls.Add(_contents)
        content.Controls.Add(contentsPanel, 0, 0)

        Dim articleHost As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = SystemColors.Window,
            .BorderStyle = BorderStyle.Fixed3D}
        ' A 178-pixel banner strip sits to the left of the article, which fills the rest of the
        ' width.
        articleHost.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 178))
        articleHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        articleHost.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        articleHost.Controls.Add(bannerDisplay, 0, 0)

        Dim articlePanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty,
            .Padding = New Padding(4, 4, 6, 4),
            .BackColor = SystemColors.Window}
        ' The title row gets 32 pixels and the summary row 48; the body or table takes whatever
        ' height is left.
        articlePanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        articlePanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        articlePanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        With _titleLabel
            .Dock = DockStyle.Fill
            .Font = New Font(Font, FontStyle.Bold)
            .ForeColor = Color.FromArgb(0, 55, 120)
            .TextAlign = ContentAlignment.MiddleLeft
        End With
        articlePanel.Controls.Add(_titleLabel, 0, 0)

        With _summaryLabel
            .Dock = DockStyle.Fill
            .TextAlign = ContentAlignment.MiddleLeft
        End With
        articlePanel.Controls.Add(_summaryLabel, 0, 1)

        With _articleText
            .Dock = DockStyle.Fill
            .ReadOnly = True
            .BorderStyle = BorderStyle.None
            .BackColor = SystemColors.Window
            .Font = Font
            .ScrollBars = RichTextBoxScrollBars.Vertical
            ' Any URL text in a body becomes a clickable link.
            .DetectUrls = True
        End With
        articlePanel.Controls.Add(_articleText, 0, 2)

        With _thresholdTable
            .Dock = DockStyle.Fill
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeRows = False
            .MultiSelect = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .RowHeadersVisible = False
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            .BackgroundColor = SystemColors.Window
            .BorderStyle = BorderStyle.Fixed3D
            .GridColor = SystemColors.ControlDark
            ' Header BackColor and ForeColor set below only take effect when header visual styles
            ' are turned off.
            .EnableHeadersVisualStyles = False
            .ColumnHeadersHeight = 26
            .ColumnHeadersDefaultCellStyle.BackColor = SystemColors.Control
            .ColumnHeadersDefaultCellStyle.ForeColor = SystemColors.ControlText
            .Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Level",
            .HeaderText = "Level",
            .Width = 72,
            .SortMode = DataGridViewColumnSortMode.NotSortable})
            ' Starting XP fills the width left after the 72-pixel Level column. N0 with the fixed
            ' en-US culture shows numbers with comma grouping and no decimals, so 306200 displays
            ' as 306,200 whatever the user's regional settings are.
            .Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Threshold",
            .HeaderText = "Starting XP",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .SortMode = DataGridViewColumnSortMode.NotSortable,
            .DefaultCellStyle = New DataGridViewCellStyle() With {
                .Format = "N0",
                .FormatProvider = Globalization.CultureInfo.GetCultureInfo("en-US")}})
            .Visible = False
        End With
        ' The table shares the body's cell with _articleText; DisplaySection toggles the two so
        ' only one of them shows.
        articlePanel.Controls.Add(_thresholdTable, 0, 2)
        articleHost.Controls.Add(articlePanel, 1, 0)
        content.Controls.Add(articleHost, 1, 0)

        ' KeyPreview lets the form see Escape before the focused tree, grid or text box does, so
        ' Escape closes the dialog from any control.
        KeyPreview = True
        AddHandler KeyDown, Sub(sender, e)
                                If e.KeyCode = Keys.Escape Then Close()
                            End Sub

        ' Selecting the welcome node once the form is shown raises AfterSelect, which loads the
        ' first article; until then the labels and the body are empty.
        AddHandler Shown, Sub()
                              _contents.SelectedNode = FindSectionNode("welcome")
                          End Sub
    End Sub

    ''' <summary>
    ''' Group headings are added with Nodes.Add(text) and carry no Tag, so ContentsSelectionChanged
    ''' ignores them. Each topic uses the (key, text) overload and stores its section key in Tag.
    ''' "Next Steps" is a tagged root node, which is why FindSectionNode checks root nodes as well
    ''' as their descendants.
    ''' </summary>
    Private Sub PopulateContents()
        _contents.Nodes.Add("OFRR Save Editor").Nodes.Add("Welcome", "Welcome").Tag = "welcome"

        Dim edit = _contents.Nodes.Add("Using the Editor")
        edit.Nodes.Add("Open a Save", "Open a Save").Tag = "open"
        edit.Nodes.Add("Edit Class XP and Level", "Edit Class XP and Level").Tag = "edit"
        edit.Nodes.Add("Starting XP by Level", "Starting XP by Level").Tag = "thresholds"
        edit.Nodes.Add("Save and Back Up", "Save and Back Up").Tag = "save"

        Dim upcoming = _contents.Nodes.Add("Player Progress (WIP)")
        upcoming.Nodes.Add("Skills", "Skills").Tag = "skills"
        upcoming.Nodes.Add("Awards", "Awards").Tag = "awards"
        _contents.Nodes.Add("Next Steps", "Next Steps").Tag = "next"
        ' Expands every group so all topics are visible; the tree is the dialog's only means of
        ' navigation.
        _contents.ExpandAll()
    End Sub

    ''' <summary>
    ''' Walks each root and its descendants in pre-order, comparing Tag to the key ordinally and
    ''' case-sensitively. Untagged nodes, and nodes whose Tag is not a string, never match. An
    ''' unknown key returns Nothing.
    ''' </summary>
    Private Function FindSectionNode(sectionKey As String) As TreeNode
        For Each root As TreeNode In _contents.Nodes
            For Each node In EnumerateNodes(root)
                If String.Equals(TryCast(node.Tag, String), sectionKey, StringComparison.Ordinal) Then Return node
            Next
        Next

        Return Nothing
    End Function

    Private Sub ContentsSelectionChanged(sender As Object, e As TreeViewEventArgs)
        Dim key = TryCast(e.Node.Tag, String)
        ' Group headings have no Tag, so selecting one leaves the previous article on screen.
        If key Is Nothing Then Return

        DisplaySection(key)
    End Sub

    Private Sub DisplaySection(key As String)
        ' Clearing first stops a repeat visit to the thresholds topic from adding a second set of
        ' rows; for every other key the table stays empty and hidden.
        _thresholdTable.Rows.Clear()
        _thresholdTable.Visible = key = "thresholds"
        _articleText.Visible = Not _thresholdTable.Visible

        Select Case key
            Case "welcome"
                SetArticle("Welcome", "OFRR Save Editor",
                           "Use the Contents list to find help for each part of the editor.")
            Case "open"
                SetArticle("Open a Save",
                           "Choose the game's QZPGW file once",
                           "On first launch, choose QZPGW inside your ProfileSave folder. " &
                           "The editor remembers its location and loads it automatically next time. " &
                           "Use File > Open to choose a different save. The editor reads the four class XP values and calculates each class level.")
            Case "edit"
                SetArticle("Edit Class XP and Level",
                           "Each class has its own XP and level",
                           "In Class Setup, edit the XP cell to calculate its level, or edit the level to set XP to the minimum threshold for that level. " &
                           "The XP thresholds are cumulative class totals, from 0 XP at Level 1 to 306,200 XP at Level 20. " &
                           "Changes are highlighted yellow until saved. " &
                           "Editing class XP does not grant Player Progress skill points.")
            Case "thresholds"
                SetArticle("Starting XP by Level",
                         "Cumulative class XP required to start each level",
                         "These thresholds are the same for every class. Setting a level in the editor uses the starting XP shown here.")
                ' Adds one row for each level from 1 through 20, holding the level and the
                ' starting XP that QzpgwCodec.GetXpForLevel returns for it.
                For level = 1 To 20
                    _thresholdTable.Rows.Add(level, QzpgwCodec.GetXpForLevel(level))
                Next
            Case "save"
                SetArticle("Save and Back Up",
                           "Review changes before writing QZPGW",
                           "Choose File > Save. The confirmation window lists each class value that will change. " &
                           "Cancel leaves the file untouched. Use the checkbox in that window, or Edit > Confirm changes before saving, to control future warnings. " &
                           "When Create backup before saving is enabled, the original QZPGW is copied into a timestamped folder beside the save before the edited file is written.")
            Case "skills"
                SetArticle("Skills (WIP)",
                           "Player Progress core skills are not editable yet",
                           "The six core skills are Sprint, Endurance, Battle Readiness, Assault Rifle Handling, Assault Rifle Training, and Tactical Awareness. " &
                           "They are separate from class XP and levels. " &
                           "Their save data and point allocation are still being investigated; this section is reserved for a future update.")
            Case "awards"
                SetArticle("Awards (WIP)",
                           "Award history and available points are not editable yet",
                           "Mission awards can grant Player Progress points that are spent on core skills. " &
                           "Award results and available skill points are separate from class XP. " &
                           "Reading and editing this data is planned for a future update.")
            Case "next"
                ' Each break uses two Environment.NewLine values, which leaves a blank line
                ' between the items.
                Dim nextSteps =
                    "- Validate XP and level changes against in-game saves." & Environment.NewLine & Environment.NewLine &
                    "- Continue investigating Player Progress skills, award history, and available points." & Environment.NewLine & Environment.NewLine &
                    "- Add Skills and Awards editing after their save data can be read and verified safely."
                SetArticle("Next Steps", "Planned for future updates", nextSteps)
            ' Any key not listed above gets a generic prompt instead of leaving stale text.
            Case Else
                SetArticle("OFRR Save Editor", "Help", "Select a topic from Contents.")
        End Select
    End Sub

    Private Sub SetArticle(heading As String, summary As String, body As String)
        _titleLabel.Text = heading
        _summaryLabel.Text = summary
        ' Visual Basic string literals have no escapes, so a body can mark line breaks with the
        ' two characters backslash and n, which become real newlines here.
        _articleText.Text = body.Replace("\n", Environment.NewLine)

        ' Moves the caret to the start with nothing selected, so a new article does not open with
        ' highlighted text.
        _articleText.Select(0, 0)
    End Sub

    ''' <summary>
    ''' Yields the node itself and then every descendant depth-first in tree order, with one
    ''' recursive call per child.
    ''' </summary>
    Private Iterator Function EnumerateNodes(node As TreeNode) As IEnumerable(Of TreeNode)
        Yield node

        For Each child As TreeNode In node.Nodes
            For Each descendant In EnumerateNodes(child)
                Yield descendant
            Next
        Next
    End Function
End Class
