' Stores two editor preferences as single-value text files in an "OFRR Save Editor" folder under
' the user's local application data: the path of the last save opened, and whether the save
' confirmation should be shown. The readers return a default (an empty path, or True) when the
' file is absent, unreadable or unparsable. Callers therefore never see an exception from a read.
Option Strict On
Option Explicit On

Imports System.IO

Friend Module EditorPreferences
    Private ReadOnly PreferencePath As String = Path.Combine(
    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
    "OFRR Save Editor",
    "preferences.ini")
    Private ReadOnly LastSavePathFile As String = Path.Combine(
       Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
       "OFRR Save Editor",
       "last-save.path")

    Friend Function GetLastSavePath() As String
        Try
            If File.Exists(LastSavePathFile) Then Return File.ReadAllText(LastSavePathFile).Trim()
        Catch
        End Try
        Return String.Empty
    End Function

    Friend Sub SetLastSavePath(savePath As String)
        Try
            ' CreateDirectory does nothing if the folder already exists, so it is only needed for
            ' the first write; any failure is swallowed below.
            Directory.CreateDirectory(Path.GetDirectoryName(LastSavePathFile))
            File.WriteAllText(LastSavePathFile, savePath)
        Catch
            ' Preference storage is helpful, but not required for the editor to run.
        End Try
    End Sub

#Region "Save Warning"
    Friend Function GetShowSaveConfirmation() As Boolean
        Try
            Dim showWarning As Boolean
            ' Boolean.TryParse accepts the "True" or "False" text that SetShowSaveConfirmation
            ' writes, ignoring case; anything else falls through to the default.
            If File.Exists(PreferencePath) AndAlso
               Boolean.TryParse(File.ReadAllText(PreferencePath).Trim(), showWarning) Then
                Return showWarning
            End If
        Catch
        End Try

        Return True
    End Function

    Friend Sub SetShowSaveConfirmation(showWarning As Boolean)
        ' Unlike SetLastSavePath, this does not catch I/O errors, so a failure to create the
        ' folder or write the file reaches the caller.
        Directory.CreateDirectory(Path.GetDirectoryName(PreferencePath))
        File.WriteAllText(PreferencePath, showWarning.ToString())
    End Sub

#End Region

End Module
