Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Keeps the user's preferences untouched: Mono reads LocalApplicationData from XDG_DATA_HOME,
''' which points at a temporary folder before EditorPreferences is first used.
''' </summary>
Friend Module Sandbox
    Friend ReadOnly DataHome As String = UseTemporaryDataHome()

    Private Function UseTemporaryDataHome() As String
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ofrr-tests-" & Guid.NewGuid().ToString("N"))).FullName
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", folder)
        Return folder
    End Function

    Friend ReadOnly Property PreferenceFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OFRR Save Editor")
        End Get
    End Property

    ''' <summary>A fresh copy of stubs/ProfileSave/QZPGW in a folder of its own.</summary>
    Friend Function CopySample() As String
        Dim target = Path.Combine(DataHome, Guid.NewGuid().ToString("N"), "QZPGW")
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QZPGW"), target)
        File.SetAttributes(target, FileAttributes.Normal)
        Return target
    End Function
End Module

''' <summary>Creates and drives every form on one thread, as Mono's Windows Forms expects.</summary>
Friend Module Ui
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private ReadOnly Armed As New List(Of System.Windows.Forms.Timer)
    Private _dialogFailure As ExceptionDispatchInfo

    Private ReadOnly Worker As Thread = StartWorker()

    Private Function StartWorker() As Thread
        Dim thread As New Thread(Sub()
                                     For Each job In Work.GetConsumingEnumerable()
                                         job()
                                     Next
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Return thread
    End Function

    Friend Sub Run(body As Action)
        Dim unused = Sandbox.DataHome
        Dim failure As ExceptionDispatchInfo = Nothing
        Using finished As New ManualResetEventSlim()
            Work.Add(Sub()
                         ' A window that no test answers is closed, and the test fails, instead of hanging.
                         Dim watchdog As New System.Windows.Forms.Timer With {.Interval = 3000}
                         Armed.Add(watchdog)
                         AddHandler watchdog.Tick, Sub()
                                                       For Each unanswered In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                                           _dialogFailure = If(_dialogFailure, ExceptionDispatchInfo.Capture(New Exception("Unanswered window: " & unanswered.Text)))
                                                           unanswered.Close()
                                                       Next
                                                   End Sub
                         watchdog.Start()
                         Try
                             body()
                         Catch ex As Exception
                             failure = ExceptionDispatchInfo.Capture(ex)
                         Finally
                             If failure Is Nothing Then failure = _dialogFailure
                             _dialogFailure = Nothing
                             Armed.ForEach(Sub(timer) timer.Dispose())
                             Armed.Clear()
                             For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                                 form.Dispose()
                             Next
                             finished.Set()
                         End Try
                     End Sub)
            finished.Wait()
        End Using
        failure?.Throw()
    End Sub

    ''' <summary>
    ''' Starts a timer before the click that opens a modal window; when the newest open form is
    ''' not the window that was newest when it started, the timer hands it to onDialog.
    ''' </summary>
    Friend Sub WhenDialogOpens(onDialog As Action(Of Form))
        Dim opener = Application.OpenForms.Cast(Of Form)().LastOrDefault()
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        Armed.Add(timer)
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.Cast(Of Form)().LastOrDefault()
                                   If dialog Is Nothing OrElse dialog Is opener OrElse Not dialog.Visible Then Return
                                   timer.Stop()
                                   Try
                                       onDialog(dialog)
                                   Catch ex As Exception
                                       ' A failed check closes the window so the test can end.
                                       _dialogFailure = If(_dialogFailure, ExceptionDispatchInfo.Capture(ex))
                                       dialog.Close()
                                   End Try
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Clicks the button with this text in the next modal window; the result gives its message, or its title.</summary>
    Friend Function Answer(buttonText As String) As Func(Of String)
        Dim message As String = Nothing
        WhenDialogOpens(Sub(dialog)
                            ' Mono's MessageBox draws its text itself and keeps it in this field.
                            message = If(CStr(dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(dialog)), dialog.Text)
                            Descendants(dialog).OfType(Of Button)().First(Function(b) b.Text = buttonText).PerformClick()
                        End Sub)
        Return Function() message
    End Function

    Friend Function Descendants(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(Descendants(child)))
    End Function

    ''' <summary>Toolbar buttons and menu items, drop-down items included, with this text.</summary>
    Friend Function Items(form As Form, text As String) As List(Of ToolStripItem)
        Dim all = Descendants(form).OfType(Of ToolStrip)().SelectMany(Function(strip) strip.Items.Cast(Of ToolStripItem)())
        all = all.Concat(all.OfType(Of ToolStripDropDownItem)().SelectMany(Function(menu) menu.DropDownItems.Cast(Of ToolStripItem)()))
        Return all.Where(Function(item) item.Text = text).ToList()
    End Function

    Friend Function Item(form As Form, text As String) As ToolStripItem
        Return Items(form, text).Last()
    End Function
End Module
