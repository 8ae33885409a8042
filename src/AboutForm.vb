''' <summary>
''' Builds a fixed-size modal dialog entirely in its constructor, placing a logo, title, version
''' text, a support link, a note and an OK button at fixed pixel positions. The logo comes from an
''' embedded resource and is copied into a standalone bitmap, so the resource stream can be closed
''' at once. That bitmap is disposed when the form closes. The OK button is both the accept and the
''' cancel button, so Enter and Escape both close the dialog with an OK result.
''' </summary>
Friend NotInheritable Class AboutForm
    Inherits Form

    Private Const DiscordUserUrl As String = "https://discord.com/users/100000000000000001"

    Friend Sub New()
        Text = "About OFRR Save Editor"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(420, 235)
        Font = New Font("Microsoft Sans Serif", 8.25F)
        BackColor = SystemColors.Control

        Dim logoImage As Image
        ' Construction fails with an exception if the embedded image is absent, instead of showing
        ' an empty logo.
        Using stream As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("OFRR.XP.Editor.VB.app.png")
            If stream Is Nothing Then Throw New InvalidOperationException("Missing About icon resource.")
            Using sourceImage As Image = Image.FromStream(stream)
                ' Image.FromStream needs its stream to stay open for the image's lifetime, so
                ' copying into a new Bitmap lets both usings close the stream safely.
                logoImage = New Bitmap(sourceImage)
            End Using
        End Using

        Dim logo As PictureBox = New PictureBox() With {
            .Image = logoImage,
            .Location = New Point(16, 18),
            .Size = New Size(64, 64),
            .SizeMode = PictureBoxSizeMode.Zoom
        }
        Controls.Add(logo)
        ' The picture box only references the copied bitmap, so this handler releases it when the
        ' dialog closes.
        AddHandler FormClosed, Sub() logoImage.Dispose()

        Controls.Add(New Label() With {
            .Text = "OFRR Save Editor",
            .Font = New Font(Font, FontStyle.Bold),
            .Location = New Point(92, 18),
            .Size = New Size(300, 28)
        })

        ' ProductVersion can carry a "+" build-metadata suffix. Taking the part before "+" turns
        ' "1.2.0+abc" into "1.2.0".
        Dim version As String = Application.ProductVersion.Split("+"c)(0)
        Controls.Add(New Label() With {
            .Text = $"Version {version}" & Environment.NewLine & "Made by Sam Sample",
            .Location = New Point(92, 48),
            .Size = New Size(300, 42)
        })

        Dim supportLink As LinkLabel = New LinkLabel() With {
            .Text = "Technical support: @example on Discord",
            .Location = New Point(16, 110),
            .Size = New Size(380, 24)
        }
        ' The link area starts where the handle appears and spans 8 characters, the length of
        ' "@example". The text and this count must stay in step.
        supportLink.Links.Add(supportLink.Text.IndexOf("@example", StringComparison.Ordinal), 8, DiscordUserUrl)
        ' UseShellExecute is set so the address opens through the shell's default handler rather
        ' than being run as an executable.
        AddHandler supportLink.LinkClicked, Sub() Process.Start(New ProcessStartInfo(DiscordUserUrl) With {.UseShellExecute = True})
        Controls.Add(supportLink)

        Controls.Add(New Label() With {
            .Text = "This software is free; no support or donations are expected.",
            .Location = New Point(16, 144),
            .Size = New Size(380, 36)
        })

        Dim okButton As Button = New Button() With {
            .Text = "OK",
            .DialogResult = DialogResult.OK,
            .Size = New Size(84, 25),
            .Location = New Point(320, 194),
            .UseVisualStyleBackColor = False
        }
        Controls.Add(okButton)
        AcceptButton = okButton
        CancelButton = okButton
    End Sub
End Class
