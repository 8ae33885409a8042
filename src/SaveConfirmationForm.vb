' Shows a fixed-size confirmation dialog that lists the pending save changes in a read-only box,
' with Save Changes and Cancel buttons. The dialog also has a checkbox whose state the caller
' reads through SuppressFutureWarning after the dialog closes.
Option Strict On
Option Explicit On

Friend NotInheritable Class SaveConfirmationForm

    ''' <summary>
    ''' Returns the checkbox state at the moment it is read, including after Cancel, so the caller
    ''' decides whether to act on it for either result.
    ''' </summary>
    Friend ReadOnly Property SuppressFutureWarning As Boolean
        Get
            Return _doNotShowAgain.Checked
        End Get
    End Property

    Friend Sub New(changeSummary As String)
        Me.Text = "Confirm Changes"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(500, 330)
        Font = New Font("Microsoft Sans Serif", 8.25F)
        BackColor = SystemColors.Control

        Controls.Add(New Label() With {
            .Text = "The following values will be written to your save:",
            .Location = New Point(14, 14),
            .Size = New Size(472, 24)})

        Dim summary As New TextBox() With {
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .BorderStyle = BorderStyle.Fixed3D,
            .Location = New Point(14, 42),
            .Size = New Size(472, 205),
            .TabStop = False,
            .Text = changeSummary}
        ' Puts the caret at the start so the summary opens with nothing selected.
        summary.Select(0, 0)
        Controls.Add(summary)

        _doNotShowAgain.Location = New Point(14, 258)
        Controls.Add(_doNotShowAgain)

        Dim saveButton As New Button() With {
            .Text = "Save Changes",
            .Size = New Size(112, 28),
            .Location = New Point(258, 288),
            .UseVisualStyleBackColor = False}
        ' Sets OK explicitly before closing; Cancel needs no handler because its own DialogResult
        ' closes a modal dialog.
        AddHandler saveButton.Click, Sub()
                                         DialogResult = DialogResult.OK
                                         Close()
                                     End Sub
        Controls.Add(saveButton)

        Dim cancelActionButton As New Button() With {
            .Text = "Cancel",
            .DialogResult = DialogResult.Cancel,
            .Size = New Size(92, 28),
            .Location = New Point(394, 288),
            .UseVisualStyleBackColor = False}
        Controls.Add(cancelActionButton)

        ' Enter triggers Save Changes and Escape triggers Cancel. Save Changes also starts with
        ' focus, and the summary box has TabStop turned off.
        AcceptButton = saveButton
        CancelButton = cancelActionButton
        ActiveControl = saveButton
    End Sub
End Class
