' Runs the configuration program's Main in process against three fresh temporary folders: source,
' install and programs. TD_ALLUSERSPROGRAMS points the shortcut folder at the programs folder.
' Console output is captured, so messages can be asserted. The tests cover a repeated install,
' uninstall, a wrong argument count and an ini file that names the shortcut folder.
Imports System.IO
Imports TDConfiguration
Imports Xunit

Public Class MainModuleTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own three folders and
    ''' source files.
    ''' </summary>
    Private ReadOnly _source As String = NewFolder()
    Private ReadOnly _install As String = NewFolder()
    Private ReadOnly _programs As String = NewFolder()

    Public Sub New()
        ' Shell.SpecialFolders reads this variable, so every shortcut lands under _programs.
        Environment.SetEnvironmentVariable("TD_ALLUSERSPROGRAMS", _programs)
        File.WriteAllText(Path.Combine(_source, "TraceDrawer.exe"), "exe 1")
        File.WriteAllText(Path.Combine(_source, "readme.txt"), "readme")
    End Sub

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Private Shared Function Run(ParamArray args() As String) As String
        Dim output As New StringWriter()
        ' Each Run redirects Console again, since the redirection outlasts Main.
        Console.SetOut(output)
        MainModule.Main(args)
        Return output.ToString()
    End Function

    <Fact>
    Public Sub InstallCopiesFilesReadOnlyAndMakesShortcut()
        Run(_source, _install)
        ' The second install copies over the read-only files of the first one and must still
        ' replace the exe with its new content.
        File.WriteAllText(Path.Combine(_source, "TraceDrawer.exe"), "exe 2")
        Run(_source, _install)
        Dim exe As String = Path.Combine(_install, "TraceDrawer.exe")
        Assert.Equal("exe 2", File.ReadAllText(exe))
        Assert.True(File.GetAttributes(exe).HasFlag(FileAttributes.ReadOnly))
        Assert.True(File.GetAttributes(Path.Combine(_install, "readme.txt")).HasFlag(FileAttributes.ReadOnly))
        ' Shortcut.Save writes the shortcut as two key=value lines. The icon location is the exe
        ' followed by icon index 0.
        Assert.Equal({"TargetPath=" & exe, "IconLocation=" & exe & ",0"}, File.ReadAllLines(Path.Combine(_programs, "Gartelor", "TraceDrawer.lnk")))
    End Sub

    <Fact>
    Public Sub UninstallRemovesShortcutAndEmptyFolder()
        Run(_source, _install)
        Run(_source, _install, "-u")
        Assert.False(Directory.Exists(Path.Combine(_programs, "Gartelor")))
    End Sub

    <Fact>
    Public Sub OneArgumentIsRefused()
        Assert.Contains("Wrong number of arguments", Run(_source))
        ' With only one argument, nothing may be copied.
        Assert.Empty(Directory.GetFiles(_install))
    End Sub

    <Fact>
    Public Sub IniPathNamesTheShortcutFolder()
        ' The ini beside the test assembly renames the shortcut folder through its [start menu]
        ' path. Deleting it in Finally keeps the other tests on the default folder.
        Dim ini As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TDConfiguration.ini")
        File.WriteAllLines(ini, {"[start menu]", "path = TraceDrawer Tools"})
        Try
            Run(_source, _install)
        Finally
            File.Delete(ini)
        End Try
        Assert.True(File.Exists(Path.Combine(_programs, "TraceDrawer Tools", "TraceDrawer.lnk")))
    End Sub
End Class
