Partial Class HelpForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _contents As New TreeView()
    Private ReadOnly _titleLabel As New Label()
    Private ReadOnly _summaryLabel As New Label()
    Private ReadOnly _articleText As New RichTextBox()
    Private ReadOnly _thresholdTable As New DataGridView()
End Class
