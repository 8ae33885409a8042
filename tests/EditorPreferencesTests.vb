Imports System.IO

''' <summary>
''' Reads and writes the two preference files in the sandboxed preference folder.
''' </summary>
Public Class EditorPreferencesTests
    ''' <summary>
    ''' Creates the folder up front, because the tests delete and write files in it directly.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateDirectory(Sandbox.PreferenceFolder).FullName

    <Fact>
    Public Sub ConfirmationPreferenceDefaultsToTrueAndKeepsWhatWasSet()
        Dim stored = Path.Combine(_folder, "preferences.ini")
        File.Delete(stored)
        Assert.True(EditorPreferences.GetShowSaveConfirmation())
        ' Unreadable text falls back to True; surrounding spaces, a newline and upper case still
        ' read as False.
        File.WriteAllText(stored, "maybe")
        Assert.True(EditorPreferences.GetShowSaveConfirmation())
        File.WriteAllText(stored, " FALSE" & Environment.NewLine)
        Assert.False(EditorPreferences.GetShowSaveConfirmation())
        EditorPreferences.SetShowSaveConfirmation(True)
        Assert.True(EditorPreferences.GetShowSaveConfirmation())
        EditorPreferences.SetShowSaveConfirmation(False)
        Assert.False(EditorPreferences.GetShowSaveConfirmation())
    End Sub

    <Fact>
    Public Sub RememberedSavePathComesBackTrimmedOrEmpty()
        ' A missing file gives an empty path, and a stored path comes back without its padding.
        File.Delete(Path.Combine(_folder, "last-save.path"))
        Assert.Equal(String.Empty, EditorPreferences.GetLastSavePath())
        EditorPreferences.SetLastSavePath("  /saves/QZPGW" & Environment.NewLine)
        Assert.Equal("/saves/QZPGW", EditorPreferences.GetLastSavePath())
    End Sub
End Class
