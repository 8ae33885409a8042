Partial Class SaveConfirmationForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _doNotShowAgain As New CheckBox() With {
        .Text = "Don't show this warning next time",
        .AutoSize = True}
End Class
