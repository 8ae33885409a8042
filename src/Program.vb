''' <summary>
''' Starts the editor window on a single-threaded apartment thread with visual styles.
''' </summary>
Friend Module Program
    <STAThread>
    Friend Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New EditorForm())
    End Sub
End Module
