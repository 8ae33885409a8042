''' <summary>
''' Runs Program.Main on the Ui thread after arming a hook; since no form is open yet, the first
''' visible form, the main window, is handed to it. The hook checks that eight commands carry 16 by
''' 16 images, then opens How to Use and About through nested hooks to read their picture sizes.
''' Closing the main window ends Application.Run, so Main returns, and checkedMain proves the hook
''' ran.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub MainOpensTheEditorWithHelpAndAboutAndAllTheirImages()
        Ui.Run(Sub()
                   EditorPreferences.SetLastSavePath(Sandbox.CopySample())
                   Dim checkedMain = False
                   WhenDialogOpens(
                       Sub(main)
                           For Each name In {"Open", "Save", "Undo", "Redo", "Refresh", "Max Out", "Wipe Save", "Help"}
                               Assert.Equal(New Size(16, 16), Item(main, name).Image.Size)
                           Next
                           Dim helpBanner As Size
                           WhenDialogOpens(Sub(help)
                                               helpBanner = Descendants(help).OfType(Of PictureBox)().Single().Image.Size
                                               help.Close()
                                           End Sub)
                           Item(main, "How to Use").PerformClick()
                           Assert.Equal(178, helpBanner.Width)
                           Dim aboutLogo As Size
                           WhenDialogOpens(Sub(about)
                                               aboutLogo = Descendants(about).OfType(Of PictureBox)().Single().Image.Size
                                               Descendants(about).OfType(Of Button)().Single().PerformClick()
                                           End Sub)
                           Item(main, "About OFRR Save Editor").PerformClick()
                           Assert.Equal(New Size(64, 64), aboutLogo)
                           checkedMain = True
                           main.Close()
                       End Sub)
                   Program.Main()
                   Assert.True(checkedMain)
               End Sub)
    End Sub
End Class
