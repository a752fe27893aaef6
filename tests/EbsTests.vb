''' <summary>
''' Runs the ebsbasic interpreter as a separate mono process and checks it end to end. Each test
''' builds files in a per-instance temporary folder, then sends a script or prompt input through Run
''' and checks standard output and the ebs.log file that Log reads. xUnit creates a new class
''' instance for each test, so each test gets its own fresh folder, which Dispose deletes
''' recursively afterwards. Because Run points TMPDIR at that folder, the interpreter writes its log
''' there.
''' </summary>
Public Class EbsTests
    Implements IDisposable
    ''' <summary>
    ''' The full path appears in the interpreter's prompt text ("ebs: &lt;dir&gt; ! "), so several
    ''' expected strings embed it.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateTempSubdirectory("ebs").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Runs the built ebsbasic.exe under mono in a fresh folder, which is also its TMPDIR. A script
    ''' is written to t.ebs and passed as the argument; without one the prompt reads the input.
    ''' Returns standard output without carriage returns.
    ''' </summary>
    Private Function Run(script As String, Optional input As String = "", Optional vars As Dictionary(Of String, String) = Nothing) As String
        Dim psi As New ProcessStartInfo("mono") With {.WorkingDirectory = dir, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/ebsbasic.exe"))
        If script IsNot Nothing Then
            File.WriteAllText(Path.Combine(dir, "t.ebs"), script)
            psi.ArgumentList.Add("t.ebs")
        End If
        psi.Environment("TMPDIR") = dir
        psi.Environment("MONO_IOMAP") = "all"
        ' Removing DISPLAY leaves the child without a graphical display setting.
        psi.Environment.Remove("DISPLAY")
        If vars IsNot Nothing Then
            For Each v In vars
                psi.Environment(v.Key) = v.Value
            Next
        End If
        Using p = Process.Start(psi)
            ' Reading starts before any input is written, so a child that fills its output pipe
            ' cannot stall while the test is still writing or waiting.
            Dim output = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            ' After 30 seconds the whole process tree is killed, which closes the pipe so that
            ' output.Result can finish with whatever was printed.
            If Not p.WaitForExit(30000) Then p.Kill(True)
            ' Removing carriage returns lets every expectation use vbLf alone.
            Return output.Result.Replace(vbCr, "")
        End Using
    End Function

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(dir, "ebs.log"))
    End Function

    <Fact>
    Sub ScriptRunsLinesInOrderAndEchoesThemAfterEchoOn()
        Dim lines = {"echo a", "@echo on", "echo b", "@echo off", "", "echo c"}
        Dim out = Run(String.Join(vbLf, lines) & vbLf)
        ' Only "echo b" is preceded by the prompt line, since echoing is on just around it; the
        ' empty line yields "Unknown command: " with an empty name.
        Assert.Equal("a" & vbLf & "ebs: " & dir & " ! echo b" & vbLf & "b" & vbLf & "Unknown command: " & vbLf & "c" & vbLf, out)
        ' Every script line is logged in order, including the @echo lines and the empty one.
        Assert.Equal(lines.Select(Function(l) "BatRead # " & l), Log().Split(vbLf).Where(Function(l) l.StartsWith("BatRead # ")))
    End Sub

    <Fact>
    Sub PromptRunsInputUntilExitOrEndOfInput()
        ' The "x" after exit is never run; %ebs% expands to 0 here.
        Dim out = Run(Nothing, "echo %ebs%" & vbLf & "exit" & vbLf & "x")
        Assert.Contains("ebs: " & dir & " ! 0" & vbLf, out)
        Assert.Contains("EBS ended with status 0", out)
        ' With no exit, end of input still ends with status 0, after an empty line and one more
        ' prompt.
        Assert.EndsWith("hi" & vbLf & vbLf & "ebs: " & dir & " ! " & vbLf & "EBS ended with status 0" & vbLf, Run(Nothing, "echo hi"))
        Assert.Matches("=== Extended Batch Script \(EBS\) interpreter v0\.0\.2504-batreader_debug_unstable_2504-2141 \[.+\] ===", Log())
    End Sub

    <Fact>
    Sub EchoJoinsWordsAndExpandsVariables()
        Dim vars As New Dictionary(Of String, String) From {{"EBS_A", "hi"}, {"EBS_B", "yo"}, {"EBS(C)", "p"}}
        ' The literal \n starts a new output line and leaves the trailing space in "x hi "; an
        ' undefined variable expands to nothing, so a%EBS_NOSUCH%b gives "ab".
        Dim out = Run("echo x %EBS_A% \n %EBS_A%%EBS_B% a%EBS_NOSUCH%b %EBS(C)% end", vars:=vars)
        Assert.Equal("x hi " & vbLf & "hiyo ab p end" & vbLf, out)
    End Sub

    <Fact>
    Sub HelpShowsVersionAndCommands()
        Dim out = Run("help")
        Assert.StartsWith("EBS-basic - EBS command line interpreter v0.0.2504-batreader_debug_unstable_2504-2141" & vbLf & vbLf & "List of built-in commands:", out)
        Assert.Contains("start <process OR file>  - Start specified process", out)
    End Sub

    <Fact>
    Sub CdMovesAndPrintsCurrentFolder()
        Dim subdir = Directory.CreateDirectory(Path.Combine(dir, "sub")).FullName
        Dim out = Run("cd sub" & vbLf & "cd" & vbLf & "cd nosuch" & vbLf & "cd" & vbLf)
        ' Four commands print three copies of the subfolder path, so "cd nosuch" leaves the
        ' current folder unchanged.
        Assert.Equal(String.Concat(Enumerable.Repeat(subdir & vbLf, 3)), out)
    End Sub

    <Fact>
    Sub LsListsFoldersThenFiles()
        Directory.CreateDirectory(Path.Combine(dir, "f", "zdir"))
        File.WriteAllText(Path.Combine(dir, "f", "afile.txt"), "")
        Dim lines = Run("ls f" & vbLf & "ls nosuch").Split(vbLf, StringSplitOptions.RemoveEmptyEntries)
        ' Folders come before files and end in "/"; "ls nosuch" falls back to the current folder,
        ' listing f/ and then the two files.
        Assert.Equal({"zdir/", "afile.txt", "f/"}, lines.Take(3))
        Assert.Equal({"ebs.log", "t.ebs"}, lines.Skip(3).OrderBy(Function(l) l, StringComparer.Ordinal))
    End Sub

    <Fact>
    Sub DirAlignsSizesAndNames()
        Directory.CreateDirectory(Path.Combine(dir, "f", "sub"))
        File.WriteAllText(Path.Combine(dir, "f", "five"), "12345")
        File.WriteAllText(Path.Combine(dir, "f", "big"), New String("x"c, 1234))
        ' The first two whitespace-separated fields of each row are collapsed to D so they are
        ' ignored; sizes sit right-aligned in a ten-character column, e.g. 1234 gets six leading
        ' spaces and 5 gets nine.
        Dim rows = Regex.Replace(Run("dir f" & vbLf & "dir nosuch"), "(?m)^\S+  \S+", "D").Split(vbLf)
        Assert.Equal("D    <DIR>  sub", rows(0))
        Assert.Contains("D         5 five", rows.Take(3))
        Assert.Contains("D      1234 big", rows.Take(3))
        ' "dir nosuch" lists the current folder, where f comes first.
        Assert.Equal("D    <DIR>  f", rows(3))
    End Sub

    <Fact>
    Sub StartRunsProgramsWithArguments()
        Dim app = Path.Combine(Directory.CreateDirectory(Path.Combine(dir, "my app")).FullName, "x.sh")
        Dim got = Path.Combine(dir, "got.txt")
        Dim made = {Path.Combine(dir, "made.txt"), Path.Combine(dir, "made2.txt")}
        File.WriteAllText(app, "#!/bin/sh" & vbLf & "echo ""$1"" > '" & got & "'" & vbLf)
        File.SetUnixFileMode(app, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)
        ' The commands cover quoted and unquoted names, a quoted path containing a space, a
        ' missing program and no name at all.
        Dim out = Run("start touch ""made.txt""" & vbLf & "start ""touch"" made2.txt" & vbLf & "start """ & app & """ arg" & vbLf & "start nosuch" & vbLf & "start" & vbLf)
        Assert.Contains("Error: Cannot start process 'nosuch' (File not found) !", out)
        Assert.Contains("Start: no process name given", out)
        ' Started programs run independently of the interpreter, so this polls up to 100 times at
        ' 100 ms for their files.
        For i = 1 To 100
            If made.All(AddressOf File.Exists) AndAlso File.Exists(got) AndAlso New FileInfo(got).Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.All(made, Sub(f) Assert.True(File.Exists(f)))
        Assert.Equal("arg" & vbLf, File.ReadAllText(got))
    End Sub

    <Fact>
    Sub AmpersandsRunLeftThenRight()
        Dim out = Run("echo l1 & echo r1" & vbLf & "echo l2 && echo r2" & vbLf & "echo x & echo y && echo z")
        ' Both & and && run the left command and then the right one here, including when they are
        ' chained.
        Assert.Equal({"l1", "r1", "l2", "r2", "x", "y", "z"}, out.Split(vbLf, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()))
    End Sub

    <Fact>
    Sub UnknownCommandIsReportedAndLogged()
        ' The output names only the first word, while the log keeps the whole input line.
        Assert.Equal("Unknown command: foo" & vbLf, Run("foo bar"))
        Assert.Contains("! in EBSCOM input stream: 'foo bar':", Log())
        Assert.Contains("Error: Cannot find command named 'foo' !", Log())
    End Sub
End Class
