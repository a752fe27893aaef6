''' <summary>
''' Runs a small command interpreter in one of two modes. If a first command-line argument is given,
''' each line of that script file is run in turn. If there is none, reading the argument throws, and
''' that exception opens an interactive prompt loop instead. Every line goes to RunCom, which splits
''' it on spaces and expands %NAME% tokens through SearchForVar. RunCom then splits at &amp; or
''' &amp;&amp; and recurses, or dispatches the first token by its position in comname. The shared
''' fields carry state between calls: reecho, the scratch buffer out that RunCom resets after each
''' token, and a log in the temp directory that Write appends to.
''' </summary>
Module Module1
    Public temp As String = IO.Path.GetTempPath()
    ''' <summary>
    ''' Write opens this file in append mode, so each run adds to the log rather than replacing it.
    ''' </summary>
    Public logFile As String = temp & "\ebs.log"
    ''' <summary>
    ''' These three numbers and debug are joined by GetFullVersion, for example v0.0.2504- followed
    ''' by the debug text.
    ''' </summary>
    Public major As Integer = 0
    Public minor As Integer = 0
    Public build As Integer = 2504
    Public debug As String = "batreader_debug_unstable_2504-2141"
    ''' <summary>
    ''' exitmode ends the prompt loop. exitcode is only reported when the session ends.
    ''' </summary>
    Dim exitmode As Boolean = False
    Dim exitcode As Integer = 0
    ''' <summary>
    ''' The position of a name in this array is the Case number RunCom dispatches on (echo 0, help
    ''' 1, cd 2, ls 3, start 4, dir 5). Reordering it changes which branch a command runs, and
    ''' matching is case-sensitive.
    ''' </summary>
    Dim comname As String() = {"echo", "help", "cd", "ls", "start", "dir"}
    ''' <summary>
    ''' out holds "X" when it has no value. SearchForVar seeds it from its argument only in that
    ''' state and keeps it across its own recursion, so RunCom must reset it after each token or the
    ''' next token would get the previous result.
    ''' </summary>
    Dim out As String = "X"
    ''' <summary>
    ''' When True, script lines not starting with "@" are shown with the prompt text before they
    ''' run. Left gives "" for an empty line, so empty lines are shown too.
    ''' </summary>
    Dim reecho As Boolean = False
    Public Function GetFullVersion() As String
        Return "v" & major & "." & minor & "." & build & "-" & debug
    End Function
    ''' <summary>
    ''' The mode is chosen by exception. An IndexOutOfRangeException raised anywhere in the script
    ''' path also lands in the interactive handler, while any other exception is logged and shown in
    ''' a message box.
    ''' </summary>
    Sub Main()
        Try
            ' Index 0 of GetCommandLineArgs is the program itself, so index 1 is the first user
            ' argument. With no argument the indexing throws before the Is Nothing test is
            ' reached.
            If Not Environment.GetCommandLineArgs()(1) Is Nothing Then
                Dim SR As System.IO.StreamReader
                SR = System.IO.File.OpenText(Environment.GetCommandLineArgs()(1))
                Dim RL As String
                ' Peek returns -1 at end of stream. Each line is logged with a prefix and then
                ' run, and script lines get no per-line Catch.
                Do While SR.Peek <> -1
                    RL = SR.ReadLine
                    Write("BatRead # " & RL, False)
                    If Left(RL, 1) <> "@" AndAlso reecho Then
                        Console.WriteLine("ebs: " & Environment.CurrentDirectory & " ! " & RL)
                    End If
                    RunCom(RL)
                Loop
                SR.Close()
            End If
        Catch ex As IndexOutOfRangeException
            ' This is set for the process only, so %ebs% expands to the major version inside
            ' commands typed at this prompt.
            Environment.SetEnvironmentVariable("ebs", major)
            ' Passing False writes the banner to the log only, not to the console.
            Write("=== Extended Batch Script (EBS) interpreter " & GetFullVersion() & " [" & Now.ToString("dd/MM/yyyy HH:mm:ss") & "] ===", False)
            Do While Not exitmode
                Console.ForegroundColor = ConsoleColor.Green
                Console.Write("ebs: ")
                Console.ForegroundColor = ConsoleColor.Blue
                Console.Write(Environment.CurrentDirectory)
                Console.ForegroundColor = ConsoleColor.Red
                Console.Write(" ! ")
                Console.ResetColor()
                Dim cmd As String = Console.ReadLine
                ' exit is recognised only at this prompt. A script line "exit" reaches RunCom and
                ' is reported as an unknown command.
                ' End of input (ReadLine gives Nothing) ends the session like exit.
                If cmd = "exit" OrElse cmd Is Nothing Then
                    exitmode = True
                    exitcode = 0
                ElseIf cmd = "@echo on" Then
                    reecho = True
                ElseIf cmd = "@echo off" Then
                    reecho = False
                Else
                    ' This loop runs inside a Catch, so the outer handler cannot see its failures.
                    Try
                        RunCom(cmd)
                    Catch comex As Exception
                        ' A failing command is logged and shown in a message box, and the loop
                        ' then goes on to the next prompt.
                        Write(comex.ToString, False)
                        MsgBox(comex.ToString)
                    End Try
                End If
                Console.Write(vbCrLf)
            Loop
            ' Passing True prints the final status as well as logging it. ReadKey(True) then waits
            ' for a key without echoing it.
            Write("EBS ended with status " & exitcode, True)
            Console.ReadKey(True)
        Catch ex As Exception
            Write(ex.ToString, False)
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each call opens, appends and closes the log, so every message is on disk once the call
    ''' returns. Any failure to open the log goes back to the caller.
    ''' </summary>
    Public Sub Write(ByVal text As String, Optional ByVal writeToConsole As Boolean = False)
        Dim sWrite As IO.StreamWriter
        sWrite = My.Computer.FileSystem.OpenTextFileWriter(logFile, True)
        sWrite.WriteLine(text)
        sWrite.Close()
        If writeToConsole Then
            Console.WriteLine(text)
        End If
    End Sub

    ''' <summary>
    ''' Each pass replaces one %NAME% pair and then recurses on out until fewer than two % remain.
    ''' The recursive call's return value is unused because out is shared. For %A%x%B% with A=1 and
    ''' B=2, the first pass gives 1x%B%, the recursive pass gives 1x2, and that is returned.
    ''' </summary>
    Public Function SearchForVar(ByVal token As String) As String
        If out = "X" Then
            out = token
        End If
        ' Both tests use And, so both run. A single % leaves the token unchanged.
        If GetNthIndex(out, "%", 1) >= 0 And GetNthIndex(out, "%", 2) >= 0 Then
            ' Mid is 1-based. Adding 2 to the 0-based index of the first % starts just after it,
            ' and the length is the distance to the second %. For %PATH%, the indexes are 0 and 5,
            ' so the start is 2, the length is 4, and the name is PATH.
            Dim varName As String = Mid(out, GetNthIndex(out, "%", 1) + 2, GetNthIndex(out, "%", 2) - GetNthIndex(out, "%", 1) - 1)
            Dim result As String = ""
            Try
                ' The name is replaced as plain text. An undefined variable gives Nothing as the
                ' replacement, which removes its %NAME% and keeps the rest of the token.
                result = out.Replace("%" & varName & "%", Environment.GetEnvironmentVariable(varName))
            Catch ex As Exception
            End Try
            ' If Replace threw, result is still "" here and the whole token becomes empty.
            out = result
            SearchForVar(out)
        End If
        Return out
    End Function
    ''' <summary>
    ''' Returns the 0-based position of the nth occurrence of t, or -1 if there are fewer than n.
    ''' For "a%b%" with n=2 the result is 3. An n of 0 or below also gives -1.
    ''' </summary>
    Public Function GetNthIndex(ByVal s As String, ByVal t As Char, ByVal n As Integer) As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To s.Length - 1
            If s.Chars(i) = t Then
                count += 1
                If count = n Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    Public Sub RunCom(ByVal comline As String)
        If comline = "@echo on" Then
            reecho = True
        ElseIf comline = "@echo off" Then
            reecho = False
        Else
            ' Splits on single spaces, so "echo  a" gives echo, an empty token, and a.
            Dim arg() As String = comline.Split({" "c})
            For i = 0 To arg.Length - 1
                arg(i) = SearchForVar(arg(i))
                out = "X"
            Next
            ' The test is > 0, so an operator as the first token is not a separator and falls
            ' through to be reported as an unknown command. & is checked first, so a line
            ' containing both operators splits at the first &.
            If Array.IndexOf(arg, "&") > 0 Then
                Dim temparg As String = ""
                For i = 0 To Array.IndexOf(arg, "&") - 1
                    temparg = temparg & arg(i) & " "
                Next
                ' The left part is rebuilt and run again through RunCom, so its tokens are
                ' expanded a second time. Further operators on the right are handled by the
                ' recursive calls below.
                RunCom(temparg)
                If arg.Length > Array.IndexOf(arg, "&") Then
                    temparg = ""
                    ' The loop runs up to arg.Length, one past the last index. The empty Catch
                    ' absorbs that final step, so the right part is every token after the
                    ' operator. For echo a & echo b, the left part is "echo a " and the right part
                    ' is "echo b ".
                    For i = Array.IndexOf(arg, "&") + 1 To arg.Length
                        Try
                            temparg = temparg & arg(i) & " "
                        Catch ex As Exception
                        End Try
                    Next
                    RunCom(temparg)
                End If
            ElseIf Array.IndexOf(arg, "&&") > 0 Then
                Dim temparg As String = ""
                For i = 0 To Array.IndexOf(arg, "&&") - 1
                    temparg = temparg & arg(i) & " "
                Next
                RunCom(temparg)
                If arg.Length > Array.IndexOf(arg, "&&") Then
                    temparg = ""
                    For i = Array.IndexOf(arg, "&&") + 1 To arg.Length
                        Try
                            temparg = temparg & arg(i) & " "
                        Catch ex As Exception
                        End Try
                    Next
                    RunCom(temparg)
                End If
            Else
                ' IndexOf gives -1 for a name not in comname, which goes to Case Else.
                Select Case Array.IndexOf(comname, arg(0))
                    Case 0
                        Try
                            ' The loop overruns by one, and the outer Catch ends it after the last
                            ' token is printed. On the last token, arg(i + 1) throws inside the
                            ' inner Try, so no space follows it. For echo a \n b, the output is "a
                            ' " followed by a line break and then "b".
                            For i = 1 To arg.Length
                                If arg(i) = "\n" Then
                                    Console.Write(vbCrLf)
                                Else
                                    Console.Write(arg(i))
                                    Try
                                        If Not arg(i + 1) Is Nothing Then
                                            Console.Write(" ")
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                        Console.Write(vbCrLf)
                    Case 1
                        Console.WriteLine("EBS-basic - EBS command line interpreter " & GetFullVersion())
                        Console.WriteLine(vbCrLf & "List of built-in commands:
cd <new path>            - Move to specified path. Will return current path if <new path> is empty or invalid
ls <path>                - List folders & files from specified directory. If <path> is empty or invalid, it will list currend directory
echo <text>              - Print text to console window. Able to read newline escapes (\n)(need to put space before and after it)
start <process OR file>  - Start specified process or open file in it's default program
help                     - Show this help page
exit                     - Close EBS-basic, will print exit code 0, you'll have to press any key to exit

You can execute multiple commands by using & and && operators (they need to pe separated from real commands by spaces)")
                    Case 2
                        Try
                            ' A missing argument or an invalid path throws, and the current
                            ' directory is printed instead. Relative paths resolve against the
                            ' current directory.
                            Environment.CurrentDirectory = arg(1)
                        Catch ex As Exception
                            Console.WriteLine(Environment.CurrentDirectory)
                        End Try
                    Case 3
                        ' Directories print in cyan with a trailing "/", then files in the default
                        ' color. A missing or invalid path falls back to the current directory.
                        Console.ForegroundColor = ConsoleColor.Cyan
                        Try
                            For Each dirName In System.IO.Directory.GetDirectories(arg(1))
                                Console.WriteLine(System.IO.Path.GetFileName(dirName) & "/")
                            Next dirName
                        Catch ex As Exception
                            For Each dirName In System.IO.Directory.GetDirectories(Environment.CurrentDirectory)
                                Console.WriteLine(System.IO.Path.GetFileName(dirName) & "/")
                            Next dirName
                        End Try
                        Console.ResetColor()
                        Try
                            For Each fileName In System.IO.Directory.GetFiles(arg(1))
                                Console.WriteLine(System.IO.Path.GetFileName(fileName))
                            Next fileName
                        Catch ex As Exception
                            For Each fileName In System.IO.Directory.GetFiles(Environment.CurrentDirectory)
                                Console.WriteLine(System.IO.Path.GetFileName(fileName))
                            Next fileName
                        End Try
                    Case 4
                        Try
                            Dim temparg As String = ""
                            ' Tokens from the third one on become the argument string, each
                            ' followed by a space.
                            For i = 2 To arg.Length - 1
                                temparg = temparg & arg(i) & " "
                            Next
                            ' Unquotes a quoted path, which may contain spaces. For start "C:\My
                            ' App\a.exe" x, arg(1) becomes C:\My App\a.exe and the arguments
                            ' become " x ". Only an opening quote as the first character of arg(1)
                            ' counts.
                            If GetNthIndex(arg(1) & " " & temparg, """", 1) = 0 And GetNthIndex(arg(1) & " " & temparg, """", 2) > 0 Then
                                temparg = arg(1) & " " & temparg
                                arg(1) = temparg.Substring(1, GetNthIndex(temparg, """", 2) - 1)
                                temparg = temparg.Substring(GetNthIndex(temparg, """", 2) + 1)
                            End If
                            Process.Start(arg(1), temparg)
                        Catch ex As IO.FileNotFoundException
                            Write("! in EBSCOM input stream: '" & comline & "':", False)
                            Write("     Error: Cannot start process '" & arg(1) & "' (File not found) !", True)
                        Catch ex As ComponentModel.Win32Exception
                            Write("! in EBSCOM input stream: '" & comline & "':", False)
                            Write("     Error: Cannot start process '" & arg(1) & "' (File not found) !", True)
                        Catch ex As IndexOutOfRangeException
                            Write("! in EBSCOM input stream: '" & comline & "':", False)
                            Write("     Error: Cannot start null process !", False)
                            Console.WriteLine("Start: no process name given")
                        Catch ex As IO.IOException
                            Write("! in EBSCOM input stream: '" & comline & "':", False)
                            Write("     Error: Cannot start process '" & arg(1) & "' (Input/Output error) !", True)
                        Catch ex As Exception
                            Write("! in EBSCOM input stream: '" & comline & "':", False)
                            Write("     Error: Cannot start process '" & arg(1) & "' (" & ex.Message & ") !", True)
                        End Try
                    Case 5
                        Console.ForegroundColor = ConsoleColor.Cyan
                        ' A first pass finds the largest file length so that the size column can
                        ' be sized to its digits.
                        Dim maxSize As Long = 0
                        Dim sizeWidth As Integer

                        Try
                            For Each fl In System.IO.Directory.GetFiles(arg(1))
                                If maxSize < FileLen(fl) Then
                                    maxSize = FileLen(fl)
                                End If
                            Next fl
                        Catch ex As Exception
                            For Each fl In System.IO.Directory.GetFiles(Environment.CurrentDirectory)
                                If maxSize < FileLen(fl) Then
                                    maxSize = FileLen(fl)
                                End If
                            Next fl
                        End Try
                        sizeWidth = maxSize.ToString.Length
                        ' Seven is the width of "<DIR>  ", so directory and file rows line up when
                        ' the sizes are short.
                        If sizeWidth < 7 Then
                            sizeWidth = 7
                        End If
                        Try
                            For Each dirName In System.IO.Directory.GetDirectories(arg(1))
                                Dim lastWrite As Date = System.IO.File.GetLastWriteTime(dirName)
                                Console.Write(lastWrite.ToString("dd.MM.yyyy  HH:mm    <DIR>  "))
                                ' Runs digits(maxSize) - 7 times, which is never when the sizes
                                ' have 7 digits or fewer. A 9-digit largest size adds 2 spaces to
                                ' widen the <DIR> column.
                                For i = 0 To maxSize.ToString.Length - 8
                                    Console.Write(" ")
                                Next i
                                Console.WriteLine(System.IO.Path.GetFileName(dirName))
                            Next dirName
                        Catch ex As Exception
                            For Each dirName In System.IO.Directory.GetDirectories(Environment.CurrentDirectory)
                                Dim lastWrite As Date = System.IO.File.GetLastWriteTime(dirName)
                                Console.Write(lastWrite.ToString("dd.MM.yyyy  HH:mm    <DIR>  "))
                                For i = 0 To maxSize.ToString.Length - 8
                                    Console.Write(" ")
                                Next i
                                Console.WriteLine(System.IO.Path.GetFileName(dirName))
                            Next dirName
                        End Try
                        Console.ResetColor()
                        Try
                            For Each fileName In System.IO.Directory.GetFiles(arg(1))
                                Dim lastWrite As Date = System.IO.File.GetLastWriteTime(fileName)
                                Console.Write(lastWrite.ToString("dd.MM.yyyy  HH:mm  "))
                                ' Runs sizeWidth - digits + 1 times. With width 7 and a size of
                                ' 42, that is 6 spaces, so the prefix reaches 27 characters. With
                                ' the space before the name, file names start at column 28, the
                                ' same as directory names after "<DIR>  ".
                                For i = 0 To sizeWidth - FileLen(fileName).ToString.Length
                                    Console.Write(" ")
                                Next i
                                Console.WriteLine(FileLen(fileName) & " " & System.IO.Path.GetFileName(fileName))
                            Next fileName
                        Catch ex As Exception
                            For Each fileName In System.IO.Directory.GetFiles(Environment.CurrentDirectory)
                                Dim lastWrite As Date = System.IO.File.GetLastWriteTime(fileName)
                                Console.Write(lastWrite.ToString("dd.MM.yyyy  HH:mm  "))
                                For i = 0 To sizeWidth - FileLen(fileName).ToString.Length
                                    Console.Write(" ")
                                Next i
                                Console.WriteLine(FileLen(fileName) & " " & System.IO.Path.GetFileName(fileName))
                            Next fileName
                        End Try
                    Case Else
                        ' Unknown commands are shown in red on the console, and the details are
                        ' written to the log only.
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.Write("Unknown command: ")
                        Console.ResetColor()
                        Console.WriteLine(arg(0))
                        Write("! in EBSCOM input stream: '" & comline & "':", False)
                        Write("     Error: Cannot find command named '" & arg(0) & "' !", False)
                End Select
            End If
        End If
    End Sub
End Module
