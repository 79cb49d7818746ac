' Checks whether a required .NET runtime is present and, if it is not, offers to launch its
' installer. On load it reads a Name=Value settings file beside the executable and takes the
' dotnet path from the 64-bit entry, falling back to the 32-bit one. It runs that dotnet with
' --list-runtimes and compares the version on each line naming the runtime against the configured
' minimum. The result sets the label and Button1's caption, and the caption is the state
' Button1_Click reads to decide between closing and starting the installer. A missing file, a
' missing key or a dotnet that will not start shows a message box and ends the program.
Imports System.IO

Public Class Form1
    '実行ファイルのあるフォルダパス
    Public strExePath As String
    '初期化情報を含むinitファイルのパス
    Public strInitPath As String
    '初期化情報ファイルクラス
    Public initInfo As InitFile
    'dotnet.exe のフルパス
    Public strDotNetExePath As String

    '初期化情報ファイルに対するクラス
    Public Class InitFile
        ''' <summary>
        ''' Holds the entries read from the file; the default comparer makes keys case-sensitive,
        ''' and Add throws if the file repeats a name.
        ''' </summary>
        Private m_initInfo As New System.Collections.Generic.Dictionary _
            (Of String, String)
        Private m_initFilePath As String
        Public ReadOnly Property initFilePath() As String
            Get
                Return m_initFilePath
            End Get
        End Property

        'コンストラクタ
        '書式は
        'Name=Value
        Public Sub New(ByVal filePath As String)
            Dim name, value As String
            Dim i As Integer

            ' An empty path marks the file as absent for Form1_Load, and the dictionary then stays
            ' empty.
            m_initFilePath = filePath
            If Not System.IO.File.Exists(filePath) Then
                m_initFilePath = ""
                Exit Sub
            End If

            'ファイル読み込み
            Dim fStrm As System.IO.StreamReader = Nothing
            ' If the read fails, this empty string splits into one line with no "=", so no entries
            ' are added.
            Dim contents As String = ""
            Try
                fStrm = New System.IO.StreamReader(filePath)
                contents = fStrm.ReadToEnd()
            Catch ex As Exception
                MsgBox("initファイル " & filePath & " の読み込みでエラーが発生しました: " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "RalriNia")
            Finally
                If fStrm IsNot Nothing Then
                    fStrm.Close()
                End If
            End Try

            '各項目をデータクラスに格納
            For Each lineStr As String In contents.Split(ControlChars.Lf)
                name = ""
                value = ""

                ' Splits at the first "=" only, so "Key = a=b" gives name "Key" and value "a=b";
                ' lines without "=" are skipped.
                i = lineStr.IndexOf("=")
                If i >= 0 Then
                    name = lineStr.Substring(0, i).Trim()
                    value = lineStr.Substring(i + 1).Trim()
                    m_initInfo.Add(name, value)
                End If
            Next lineStr
        End Sub

        Public Function GetValue(ByVal name As String, ByVal def As String) _
            As String
            Dim value As String = ""

            If m_initInfo.TryGetValue(name, value) Then
                Return value
            Else
                Return def
            End If
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As String)
            ' Replaces an existing value or adds a new key, so it never throws on duplicates the
            ' way Add does.
            If m_initInfo.ContainsKey(name) Then
                m_initInfo(name) = value
            Else
                m_initInfo.Add(name, value)
            End If
        End Sub

        Public Sub SaveToFile()
            Dim fStrm As System.IO.StreamWriter = Nothing
            Try
                ' Overwrites the whole file in UTF-8, writing one Name=Value line per entry in
                ' dictionary enumeration order.
                fStrm = New System.IO.StreamWriter _
                    (m_initFilePath, False, System.Text.Encoding.UTF8)
                For Each itm As KeyValuePair(Of String, String) In m_initInfo
                    fStrm.WriteLine("{0}={1}", itm.Key, itm.Value)
                Next itm
            Catch ex As Exception
                MsgBox("initファイル " + m_initFilePath _
                    & " の書き込みでエラーが発生しました: " & vbCrLf & ex.Message, _
                    MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "RalriNia")
            Finally
                If fStrm IsNot Nothing Then
                    fStrm.Close()
                End If
            End Try
        End Sub
    End Class

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strDotNetName As String
        Dim strMinimumVer As String
        Dim strCurVer As String

        strExePath = System.Windows.Forms.Application.StartupPath
        ' A trailing backslash is ensured so the file name can be appended directly.
        If Microsoft.VisualBasic.Right(strExePath, 1) <> "\" Then strExePath = strExePath & "\"
        strInitPath = strExePath & "RalriNia.ini"
        initInfo = New InitFile(strInitPath)
        ' An empty initFilePath is how InitFile reports that the file does not exist.
        If initInfo.initFilePath = "" Then
            MsgBox("初期化情報ファイル " & strInitPath & " が存在しません。", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "RalriNia")
            End
        End If

        '.NET ランタイムのフルパスを取得
        strDotNetExePath = initInfo.GetValue("DotNetExePath64", "")
        ' A blank or nonexistent 64-bit path falls back to the 32-bit path; if both fail, it goes
        ' straight to the install prompt without running anything.
        If strDotNetExePath = "" OrElse IO.File.Exists(strDotNetExePath) = False Then
            strDotNetExePath = initInfo.GetValue("DotNetExePath32", "")
            If strDotNetExePath = "" OrElse IO.File.Exists(strDotNetExePath) = False Then
                GoTo NEED_VERUP
            End If
        End If

        ' Create a new Process object.
        Dim myProcess As New Process
        'call dotnet.exe --list-runtimes
        myProcess.StartInfo.FileName = strDotNetExePath
        myProcess.StartInfo.Arguments = "--list-runtimes"
        ' Shell execute must be off for standard output to be redirected.
        myProcess.StartInfo.UseShellExecute = False
        myProcess.StartInfo.RedirectStandardOutput = True
        myProcess.StartInfo.CreateNoWindow = True
        Try
            myProcess.Start()
        Catch ex As Exception
            MsgBox("dotnet.exe を実行できません： " & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "RalriNia")
            myProcess.Close()
            End
        End Try

        'コマンド結果を取得
        Dim ret As String = myProcess.StandardOutput.ReadToEnd
        ' Output is read to the end before waiting, so the child cannot block on a full output
        ' pipe.
        myProcess.WaitForExit()
        myProcess.Close()

        ' iniファイルから、確認する.NET環境の情報を取得する
        strDotNetName = initInfo.GetValue("DotNetName", "")
        strMinimumVer = initInfo.GetValue("MinimumVer", "")
        ' Each line may keep a trailing CR, but version extraction stops at the second space, so
        ' the CR does not reach the version.
        Dim strArray() As String = ret.Split(ControlChars.Lf)
        If strDotNetName = "" Then
            MsgBox("initファイルに DotNetName が指定されていません。", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "RalriNia")
            End
        End If
        If strMinimumVer = "" Then
            MsgBox("initファイルに MinimumVer が指定されていません。", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "RalriNia")
            End
        End If

        'dotnet.exeのリストから同じ名前かつバージョンがiniファイルに示されたバージョンより古くない場合は終り
        strCurVer = ""
        For Each s As String In strArray
            ' DotNetName is matched as a substring anywhere in the line.
            If s.IndexOf(strDotNetName) >= 0 Then
                Dim i As Integer

                ' For "Microsoft.NETCore.App 6.0.5 [path]", i is the first space and j the second;
                ' Substring yields " 6.0.5", which Trim reduces to "6.0.5". Lines without a second
                ' space are skipped.
                i = s.IndexOf(" ")
                If i >= 0 Then
                    Dim j As Integer

                    j = s.IndexOf(" ", i + 1)
                    If j >= 0 Then
                        strCurVer = s.Substring(i, j - i).Trim()
                        ' The first matching line that meets the minimum ends the search; if no
                        ' line does, the loop falls through to NEED_VERUP.
                        If Not NeedVerUp(strCurVer, strMinimumVer) Then GoTo NO_NEED_VERUP
                    End If
                End If
            End If
        Next s

' This point is reached either by the GoTo when no dotnet path is usable or when the loop finishes
' without a match.
NEED_VERUP:
        'インストールされてるランタイムのバージョンが古い、あるいはインストールされていない場合のGUI動作
        Label2.Text = "お使いの環境には所定のバージョンの .NET ランタイムをインストールする必要があります。" & vbCrLf & vbCrLf & _
                "下の [インストール] ボタンをクリックすると、.NET ランタイムをダウンロードする Microsoft の Web ページが開きます。" & vbCrLf & vbCrLf & _
                "ファイルをダウンロードしてから、それを実行し、インストーラーの [インストール] ボタンをクリックしてインストールしてください。" & vbCrLf & vbCrLf & _
                "もしインストーラに [アンインストール] ボタンが表示された場合は、ランタイムが既にインストールされていますので、[閉じる] ボタンをクリックして処理を取り消してください。"
        ' Button1_Click relies on this exact caption to start the installer.
        Button1.Text = "インストール"
        Beep()
        Activate()
        Exit Sub

NO_NEED_VERUP:
        'すでにインストールされている場合のGUI動作
        Label2.Text = "お使いの環境には必要な .NET ランタイムがインストールされています。" & vbCrLf & vbCrLf & _
                "[閉じる] をクリックして終了してください。"
        ' Button1_Click relies on this exact caption to end the program.
        Button1.Text = "閉じる"
        Beep()
        Activate()
        Exit Sub
    End Sub

    ' curVerがminVerより古い場合はTrue、新しい場合（同じ場合も）Falseを返す
    Private Function NeedVerUp(ByVal curVer As String, ByVal minVer As String) As Boolean
        Dim strArray() As String
        Dim mainVer As Integer
        Dim subVer As Integer
        Dim revVer As Integer

        ' Val reads only the leading digits of each part, and parts after the third are ignored.
        ' For example, "6.0.5" encodes below as 6*10000000 + 0*10000 + 5 = 60000005, and "6"
        ' encodes as 60000000.
        strArray = curVer.Split(".")
        If strArray.Length = 1 Then
            mainVer = Val(strArray(0))
            subVer = 0
            revVer = 0
        ElseIf strArray.Length = 2 Then
            mainVer = Val(strArray(0))
            subVer = Val(strArray(1))
            revVer = 0
        ElseIf strArray.Length >= 3 Then
            mainVer = Val(strArray(0))
            subVer = Val(strArray(1))
            revVer = Val(strArray(2))
        End If
        Dim curVerNum As Integer = mainVer * 10000000 + subVer * 10000 + revVer

        strArray = minVer.Split(".")
        If strArray.Length = 1 Then
            mainVer = Val(strArray(0))
            subVer = 0
            revVer = 0
        ElseIf strArray.Length = 2 Then
            mainVer = Val(strArray(0))
            subVer = Val(strArray(1))
            revVer = 0
        ElseIf strArray.Length >= 3 Then
            mainVer = Val(strArray(0))
            subVer = Val(strArray(1))
            revVer = Val(strArray(2))
        End If
        Dim minVerNum As Integer = mainVer * 10000000 + subVer * 10000 + revVer
        ' An equal version counts as new enough, so no update is needed.
        If curVerNum >= minVerNum Then
            Return False
        Else
            Return True
        End If
    End Function

    '「閉じる」「インストール」ボタンをクリック
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' End terminates the application at once, without any further form events.
        If Button1.Text = "閉じる" Then End

        If Button1.Text = "インストール" Then
            Dim strInstallerPath As String = ""

            ' The installer key depends on the bitness of the OS, not of this process.
            If Environment.Is64BitOperatingSystem Then
                strInstallerPath = initInfo.GetValue("64bitInstaller", "")
            Else
                strInstallerPath = initInfo.GetValue("32bitInstaller", "")
            End If
            If strInstallerPath = "" Then
                MsgBox("ランタイムのインストーラーがiniファイルに指定されていないようです。", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "RalriNia")
                End
            End If

            'インストーラをバックグラウンドで起動
            Dim myProcess As New Process
            myProcess.StartInfo.FileName = strInstallerPath
            ' Shell execute lets the configured value be a file or a URL, which is opened with its
            ' default handler.
            myProcess.StartInfo.UseShellExecute = True
            myProcess.StartInfo.CreateNoWindow = True
            Try
                myProcess.Start()
            Catch ex As Exception
                MsgBox("ランタイムのダウンロードサイトを表示できません： " & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "RalriNia")
                myProcess.Close()
                End
            End Try
            ' Close only releases the handle; the installer keeps running and is not waited on.
            myProcess.Close()
        End If

        ' Once the installer has been launched, the next click closes the program.
        Button1.Text = "閉じる"
    End Sub
End Class
