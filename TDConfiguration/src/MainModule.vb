''' <summary>
''' Copies every file from the source folder in the first argument into the install folder in the
''' second argument, marks each copy read-only, and then creates a start menu shortcut to the
''' installed executable. With a "-u" flag it instead deletes that shortcut and then removes its
''' folder if the folder holds no files. Main calls GetConfigString to get the shortcut's folder
''' name from an ini file beside the running program, and falls back to a built-in name. The
''' shortcut itself is made through the late-bound WScript.Shell object.
''' </summary>
Module MainModule
    ''' <summary>
    ''' Scans the file line by line and returns the trimmed text after "=" on the first line whose
    ''' trimmed key matches exactly, case-sensitively. For example, with key "path", the line " path
    ''' = Tools " gives "Tools". Lines with no "=" or with more than one are skipped. If no line
    ''' matches, the default is returned.
    ''' </summary>
    Function GetConfigString(ByVal filename As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim line, keyAndValue() As String
        Dim file As System.IO.StreamReader

        Try
            file = New System.IO.StreamReader(filename)
            While file.Peek <> file.EndOfStream
                line = file.ReadLine
                keyAndValue = line.Trim.Split(New Char() {"="c})
                If keyAndValue.Length = 2 Then
                    If keyAndValue(0).Trim.Equals(key) Then
                        defaultValue = keyAndValue(1).Trim
                        Exit While
                    End If
                End If
            End While
            Return defaultValue
        Catch ex As Exception
            ' A missing or unreadable file returns Nothing, not the default, so callers must check
            ' for Nothing.
            Return Nothing
        Finally
            If file IsNot Nothing Then file.Close()
        End Try
    End Function

    Sub Main(ByVal CmdArgs() As String)
        Dim logMode As Boolean = False
        Dim uninstallMode As Boolean = False
        ' The flags are only recognised as the third or fourth argument, in either order.
        If (CmdArgs.Length > 2 AndAlso CmdArgs(2).Equals("-v")) OrElse (CmdArgs.Length > 3 AndAlso CmdArgs(3).Equals("-v")) Then
            logMode = True
        End If
        If (CmdArgs.Length > 2 AndAlso CmdArgs(2).Equals("-u")) OrElse (CmdArgs.Length > 3 AndAlso CmdArgs(3).Equals("-u")) Then
            uninstallMode = True
        End If

        If uninstallMode Then Console.Out.WriteLine("Uninstalling TracDrawer...") Else Console.Out.WriteLine("Configuring TraceDrawer installation...")
        If logMode Then
            Console.Out.WriteLine("Log mode!")
            Console.Out.WriteLine("")
            Console.Out.WriteLine("Arguments:")
            For Each arg As String In CmdArgs
                Console.Out.WriteLine("->" + arg + "<-")
            Next
        End If
        Console.Out.WriteLine("")

        ' This check runs after the arguments are logged, so a short argument list still shows up
        ' in log mode.
        If CmdArgs.Length < 2 Then
            Console.Out.WriteLine("Wrong number of arguments")
            Console.Out.WriteLine("Exiting!")
            Threading.Thread.Sleep(2000)
            Exit Sub
        End If

        If uninstallMode Then
            ' Just try to remove it
        Else
            ' If the source folder is missing, copying is skipped without a message and the
            ' shortcut step still runs.
            If System.IO.Directory.Exists(CmdArgs(0)) Then
                Console.Out.WriteLine("Copying files to : " + CmdArgs(1))
                For Each cpyFile As String In System.IO.Directory.GetFiles(CmdArgs(0))
                    ' A copy left read-only by an earlier run would make the overwriting copy
                    ' fail, so its attribute is reset first.
                    If System.IO.File.Exists(IO.Path.Combine(CmdArgs(1), IO.Path.GetFileName(cpyFile))) Then
                        System.IO.File.SetAttributes(IO.Path.Combine(CmdArgs(1), IO.Path.GetFileName(cpyFile)), IO.FileAttributes.Normal)
                    End If
                    System.IO.File.Copy(cpyFile, IO.Path.Combine(CmdArgs(1), IO.Path.GetFileName(cpyFile)), True)
                    System.IO.File.SetAttributes(IO.Path.Combine(CmdArgs(1), IO.Path.GetFileName(cpyFile)), IO.FileAttributes.ReadOnly)
                    Console.Out.WriteLine(String.Format("Copied: {0}", IO.Path.GetFileName(cpyFile)))
                Next
            End If
        End If
        Console.Out.WriteLine("")

        ' GetConfigString returns Nothing only when the ini file cannot be read, and the fallback
        ' below covers that case.
        Dim storeFolder As String = GetConfigString(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TDConfiguration.ini"), "path", "Gartelor")
        If (storeFolder Is Nothing) Then
            storeFolder = "Gartelor"
            If logMode Then Console.Out.WriteLine("Default start menu path: Gartelor")
        End If
        If logMode Then Console.Out.WriteLine("Config start menu path: " + storeFolder)

        Dim myShell, shortcut As Object
        Dim lnkFile As String


        myShell = CreateObject("WScript.Shell")
        ' Builds the shortcut path as AllUsersPrograms\storeFolder\TraceDrawer.lnk.
        lnkFile = IO.Path.Combine(IO.Path.Combine(myShell.SpecialFolders("AllUsersPrograms"), storeFolder), "TraceDrawer.lnk")
        If uninstallMode Then
            If IO.File.Exists(lnkFile) Then
                Console.Out.WriteLine("Removing start menu short cut")
                IO.File.Delete(lnkFile)
            End If
            If IO.Directory.Exists(IO.Path.GetDirectoryName(lnkFile)) Then
                ' Only files are counted, so a folder that holds only subfolders counts as empty,
                ' and the non-recursive Delete would then throw.
                If IO.Directory.GetFiles(IO.Path.GetDirectoryName(lnkFile)).Length < 1 Then
                    Console.Out.WriteLine("Removing start menu directory: " + IO.Path.GetDirectoryName(lnkFile))
                    IO.Directory.Delete(IO.Path.GetDirectoryName(lnkFile))
                End If
            End If
        Else
            ' The shortcut is only made when the executable really exists in the install folder.
            If IO.File.Exists(IO.Path.Combine(CmdArgs(1), "TraceDrawer.exe")) Then
                If Not IO.Directory.Exists(IO.Path.GetDirectoryName(lnkFile)) Then
                    Console.Out.WriteLine("Creating start menu directory: ")
                    Console.Out.WriteLine(IO.Path.GetDirectoryName(lnkFile))
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(lnkFile))
                    Console.Out.WriteLine("")
                End If

                Console.Out.WriteLine("Creating start menu short cut")
                shortcut = myShell.CreateShortcut(lnkFile)
                shortcut.TargetPath = IO.Path.Combine(CmdArgs(1), "TraceDrawer.exe")
                ' The ",0" suffix picks the first icon in the executable.
                shortcut.IconLocation = IO.Path.Combine(CmdArgs(1), "TraceDrawer.exe") & "," & 0
                shortcut.Save()
            End If
        End If

        Console.Out.WriteLine("")
        Console.Out.WriteLine("Finished!")
        ' Waits two seconds so the output can be read before the console window closes.
        Threading.Thread.Sleep(2000)
        If logMode Then
            Console.Out.WriteLine("Press any key to exit...")
            Console.ReadKey(True)
        End If
    End Sub

End Module
