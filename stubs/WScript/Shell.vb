' Stand-in for the Windows Script Host's "WScript.Shell" COM object (Windows only; there is no COM
' under Mono). VB's CreateObject("WScript.Shell") makes this class through its ProgId. Only what
' TDConfiguration calls is here: SpecialFolders("AllUsersPrograms") and CreateShortcut(path)
' with TargetPath, IconLocation and Save().
' The programs folder is the folder named by the environment variable TD_ALLUSERSPROGRAMS, else
' the "applications" folder of the user's data folder (~/.local/share/applications under Mono).
' A shortcut is saved as a plain text file of "key=value" lines.
<System.Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class Shell
    ''' <summary>
    ''' Like the real object, a folder name it does not know gives "".
    ''' </summary>
    Public Function SpecialFolders(ByVal name As String) As String
        If name <> "AllUsersPrograms" Then Return ""
        Dim folder As String = Environment.GetEnvironmentVariable("TD_ALLUSERSPROGRAMS")
        If String.IsNullOrEmpty(folder) Then folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "applications")
        Return folder
    End Function

    Public Function CreateShortcut(ByVal path As String) As Shortcut
        Return New Shortcut With {.FullName = path}
    End Function
End Class

Public Class Shortcut
    Public Property FullName As String
    Public Property TargetPath As String
    Public Property IconLocation As String

    Public Sub Save()
        IO.File.WriteAllLines(FullName, New String() {"TargetPath=" & TargetPath, "IconLocation=" & IconLocation})
    End Sub
End Class
