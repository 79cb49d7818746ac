' RalriNia's tests, as a console program: each opens Form1 as the program does, on a RalriNia.ini
' written beside this exe (Application.StartupPath), and ends with "N passed, N failed".
Module Tests
    ReadOnly Dir As String = Application.StartupPath
    Const Installed As String = "インストールされています"
    Const Needed As String = "インストールする必要があります"

    Function Main(ByVal args() As String) As Integer
        ' Any command-line argument turns this run into the child process that CloseEndsProgram
        ' starts, so the child skips the test loop.
        If args.Length > 0 Then Return ClickCloseAndReturn()
        Dim passed As Integer = 0, failed As Integer = 0
        ' Each test runs in turn; any exception, whether from Check or elsewhere, counts as one
        ' failure and the loop goes on to the next test.
        For Each test As Action In New Action() {AddressOf Start, AddressOf RuntimeCheck, _
                AddressOf Install, AddressOf CloseEndsProgram, AddressOf SettingsFile}
            Try
                test()
                passed += 1
            Catch ex As Exception
                failed += 1
                Console.WriteLine("FAIL " & test.Method.Name & ": " & ex.Message)
            End Try
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        ' The return value of Main becomes the process exit code: 0 only when every test passed.
        Return If(failed = 0, 0, 1)
    End Function

    Sub Check(ByVal ok As Boolean, ByVal what As String)
        If Not ok Then Throw New Exception(what)
    End Sub

    ' Writes RalriNia.ini (CRLF line ends) beside this exe and shows Form1, so that Form1_Load reads it.
    Function Open(ByVal ParamArray settings() As String) As Form1
        ' Each call overwrites the same RalriNia.ini, so the form sees only the settings of the
        ' current test.
        File.WriteAllText(Path.Combine(Dir, "RalriNia.ini"), String.Join(vbCrLf, settings) & vbCrLf)
        Dim f As New Form1
        f.Show()
        Return f
    End Function

    ' Writes an executable shell script beside this exe and returns its path.
    Function Script(ByVal name As String, ByVal body As String) As String
        Dim p As String = Path.Combine(Dir, name)
        ' The shebang line ends in LF only, so sh reads the interpreter path cleanly.
        File.WriteAllText(p, "#!/bin/sh" & vbLf & body & vbLf)
        ' Waiting for chmod ensures the script is executable before any test runs it.
        Process.Start("chmod", "+x " & p).WaitForExit()
        Return p
    End Function

    Function FakeDotNet() As String
        ' The script prints two lines in the form "name version [path]". Only the
        ' Microsoft.NETCore.App line, at version 6.10.0, matches the DotNetName the tests set.
        Return Script("dotnet", "printf 'Microsoft.AspNetCore.App 9.0.0 [/x]\nMicrosoft.NETCore.App 6.10.0 [/x]\n'")
    End Function

    Function Button(ByVal f As Form1) As Button
        Return f.Controls("Button1")
    End Function

    Sub Start()
        Using f As Form1 = Open("DotNetName=Microsoft.NETCore.App", "MinimumVer=6.0")
            Check(f.Text = "RalriNia" AndAlso f.Controls("Label1").Text = ".NET ランタイムの確認", "title and heading")
        End Using
    End Sub

    Sub RuntimeCheck()
        Dim dotnet As String = FakeDotNet()
        ' The test never creates this path, so it acts as an absent executable.
        Dim missing As String = Path.Combine(Dir, "no-dotnet")
        ' DotNetExePath64, DotNetExePath32, MinimumVer, whether the runtime counts as installed
        For Each c As Object() In New Object()() {
                New Object() {dotnet, "", "6.9", True},
                New Object() {dotnet, "", "6.10.0", True},
                New Object() {dotnet, "", "6.10.1", False},
                New Object() {dotnet, "", "7", False},
                New Object() {missing, dotnet, "6.9", True},
                New Object() {"", missing, "6.9", False}}
            ' The cases expect versions to be compared by number: 6.10.0 meets 6.9, though
            ' "6.10.0" sorts before "6.9" as text. 6.10.1 and 7 do not meet it. With the 64-bit
            ' path missing, the fake 32-bit one still counts.
            Using f As Form1 = Open("DotNetExePath64=" & c(0), "DotNetExePath32=" & c(1), _
                    "DotNetName=Microsoft.NETCore.App", "MinimumVer=" & c(2))
                Dim what As String = String.Join(" ", c)
                Check(f.Controls("Label2").Text.Contains(If(c(3), Installed, Needed)), what)
                Check(Button(f).Text = If(c(3), "閉じる", "インストール"), what)
            End Using
        Next
    End Sub

    Sub Install()
        Dim marker As String = Path.Combine(Dir, "installer-started")
        ' Deleting the marker keeps a leftover from an earlier run from passing the test.
        File.Delete(marker)
        Dim installer As String = Script("installer", "touch '" & marker & "'")
        ' The 32-bit installer is /bin/true, which leaves no marker, so a marker proves the 64-bit
        ' entry was run.
        Using f As Form1 = Open("DotNetName=Microsoft.NETCore.App", "MinimumVer=6.0", _
                "64bitInstaller=" & installer, "32bitInstaller=/bin/true")
            Button(f).PerformClick()
            ' The installer runs as a separate process, so this polls for up to 50 × 100 ms = 5
            ' seconds.
            For i As Integer = 1 To 50
                If File.Exists(marker) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Check(File.Exists(marker), "64bitInstaller was not started")
            Check(Button(f).Text = "閉じる", "button after install: " & Button(f).Text)
        End Using
    End Sub

    ' 閉じる ends the whole process, so it is clicked in a child run of this exe.
    Sub CloseEndsProgram()
        Dim child As Process = Process.Start("mono", """" & Reflection.Assembly.GetEntryAssembly().Location & """ close")
        child.WaitForExit()
        ' Exit code 0 shows the click ended the process; if the click returned, Main would exit
        ' with 3.
        Check(child.ExitCode = 0, "exit code " & child.ExitCode)
    End Sub

    Function ClickCloseAndReturn() As Integer
        ' The form is never disposed, because the click is expected to end the process.
        Dim f As Form1 = Open("DotNetExePath64=" & FakeDotNet(), "DotNetName=Microsoft.NETCore.App", "MinimumVer=6.0")
        Button(f).PerformClick()
        Return 3
    End Function

    Sub SettingsFile()
        Check(New Form1.InitFile(Path.Combine(Dir, "none.ini")).initFilePath = "", "a missing file keeps a path")
        Dim p As String = Path.Combine(Dir, "saved.ini")
        File.WriteAllText(p, "A=0" & vbCrLf)
        Dim ini As New Form1.InitFile(p)
        Check(ini.GetValue("A", "") = "0" AndAlso ini.GetValue("C", "def") = "def", "GetValue")
        ini.SetValue("A", "1")
        ' A value containing '=' checks that reading back splits each line only at its first '='.
        ini.SetValue("B", "x=y")
        ini.SaveToFile()
        ' A fresh instance reads from disk, so the checks cover what SaveToFile wrote.
        Dim back As New Form1.InitFile(p)
        Check(back.GetValue("A", "") = "1" AndAlso back.GetValue("B", "") = "x=y", "read back: " & File.ReadAllText(p))
    End Sub
End Module
