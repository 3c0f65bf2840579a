''' <summary>
''' The update from setup media: XamUpdate.exe run from a folder with setup.ini and setupfiles/, into
''' the stand-in Xam 2024 Mathematics that the sandbox lays out.
''' </summary>
Public Class MediaUpdateTests

    ''' <summary>
    ''' Answer turns each vbCrLf in these texts into vbLf before comparing them with the text read
    ''' from Mono's trace, so the two-line messages are written here with vbCrLf.
    ''' </summary>
    Private Const Question As String = "アップデートを実行します。よろしいですか？"
    Private Const SettingsError As String = "設定ファイルに問題があります。" & vbCrLf & "アップデートを終了します。"
    Private Const NotInstalled As String = "イグザムがインストールされていません。" & vbCrLf & "アップデートを終了します。"
    Private Const Newer As String = "コピー先のプログラムのほうが新しいバージョンです。" & vbCrLf & "アップデートを終了します。"

    ''' <summary>Lays out the product and the media, with one file in each setupfiles folder.</summary>
    Private Shared Function LayOut(sandbox As Sandbox, Optional programVer As String = "2.1") As String
        sandbox.LayOutProduct("2024", "M")
        ' XamUpdate.exe has to run from the folder that holds setup.ini and setupfiles/, so the
        ' build output is copied there.
        Dim media As String = sandbox.CopyProgram("src/bin/Release/net48", "media")
        File.WriteAllText(Path.Combine(media, "setup.ini"),
            "[setup]" & vbCrLf & "VerCheck=Yes" & vbCrLf & "XamProgramVer=" & programVer & vbCrLf &
            "WebUpdateVer=2.0.0.0" & vbCrLf & "Product=XAM24M" & vbCrLf)
        ' The backslash becomes "/" so that this process creates InstallDir/sub on Linux, where
        ' "\" is an ordinary character in a file name.
        For Each folder In {"InstallDir\sub", "TempDir", "DatabaseDir"}
            Directory.CreateDirectory(Path.Combine(media, "setupfiles", folder.Replace("\", "/")))
        Next
        ' Each setupfiles folder gets one file with its own content, so each destination folder
        ' can be checked.
        File.WriteAllText(Path.Combine(media, "setupfiles/InstallDir/sub/new.txt"), "new")
        File.WriteAllText(Path.Combine(media, "setupfiles/InstallDir/readme.txt"), "media")
        File.WriteAllText(Path.Combine(media, "setupfiles/TempDir/t.doc"), "template")
        File.WriteAllText(Path.Combine(media, "setupfiles/DatabaseDir/d.mdb"), "database")
        Return media
    End Function

    Private Shared Function Start(sandbox As Sandbox, media As String) As GuiRun
        Return New GuiRun(sandbox, Path.Combine(media, "XamUpdate.exe"), "")
    End Function

    ''' <summary>
    ''' One file from each of the three folders is checked, and no program may have been started.
    ''' </summary>
    Private Shared Sub AssertNothingCopied(sandbox As Sandbox)
        Assert.False(File.Exists(Path.Combine(sandbox.Install, "readme.txt")))
        Assert.False(File.Exists(Path.Combine(sandbox.Product, "Template/t.doc")))
        Assert.False(File.Exists(Path.Combine(sandbox.Product, "Database/d.mdb")))
        Assert.Empty(sandbox.Started())
    End Sub

    <Fact>
    Public Sub OkCopiesTheThreeFoldersIntoTheInstalledOnes()
        Using sandbox As New Sandbox
            Dim media As String = LayOut(sandbox)
            ' readme.txt already exists and must be overwritten, while keep.txt exists only in the
            ' installed folder and must survive, so the copy merges into the folder rather than
            ' replacing it.
            File.WriteAllText(Path.Combine(sandbox.Install, "readme.txt"), "installed")
            File.WriteAllText(Path.Combine(sandbox.Install, "keep.txt"), "only here")
            Using run = Start(sandbox, media)
                ' Return presses the dialog's default button, which the test takes to be OK.
                run.Answer(Question, "Return")
                run.Answer("プログラムのアップデートが完了しました。" & vbCrLf &
                    "データのアップデートがある場合はまだ完了していません。" & vbCrLf &
                    "もう一度Webアップデートをご確認ください。", "Return")
                run.WaitForExit()
            End Using
            ' InstallDir lands in Install, TempDir in Template and DatabaseDir in Database, each
            ' keeping its subfolders.
            Assert.Equal("new", File.ReadAllText(Path.Combine(sandbox.Install, "sub/new.txt")))
            Assert.Equal("media", File.ReadAllText(Path.Combine(sandbox.Install, "readme.txt")))
            Assert.Equal("only here", File.ReadAllText(Path.Combine(sandbox.Install, "keep.txt")))
            Assert.Equal("template", File.ReadAllText(Path.Combine(sandbox.Product, "Template/t.doc")))
            Assert.Equal("database", File.ReadAllText(Path.Combine(sandbox.Product, "Database/d.mdb")))
        End Using
    End Sub

    <Theory>
    <InlineData("setupfiles folder missing", SettingsError)>
    <InlineData("VerCheck=maybe", SettingsError)>
    <InlineData("XamProgramVer=1.2.3.4.5", SettingsError)>
    <InlineData("WebUpdateVer=2.x", SettingsError)>
    <InlineData("Product=XAM24A", SettingsError)>
    <InlineData("program file missing", NotInstalled)>
    <InlineData("web updater missing", NotInstalled)>
    <InlineData("template folder value missing", NotInstalled)>
    <InlineData("XamProgramVer=1.99.99.99", Newer)>
    <InlineData("WebUpdateVer=1.9", Newer)>
    <InlineData("installed version not four parts", SettingsError)>
    Public Sub EachRefusalShowsItsMessageAndCopiesNothing(problem As String, message As String)
        Using sandbox As New Sandbox
            Dim media As String = LayOut(sandbox)
            Dim ini As String = Path.Combine(media, "setup.ini")
            ' Named cases break the laid-out files; every other problem is an ini line that
            ' replaces the line with the same key, so "VerCheck=maybe" splits to "VerCheck" and
            ' replaces "VerCheck=Yes".
            Select Case problem
                Case "setupfiles folder missing"
                    Directory.Delete(Path.Combine(media, "setupfiles/DatabaseDir"), True)
                Case "program file missing"
                    File.Delete(Path.Combine(sandbox.Install, "Xam24M_S.exe"))
                Case "web updater missing"
                    File.Delete(Path.Combine(sandbox.Install, "WebUpdateM.exe"))
                Case "template folder value missing"
                    ' Mono keeps registry keys as lowercase folders, and dropping the line that
                    ' names TempDir removes that value.
                    Dim values As String = Path.Combine(sandbox.Dir, "registry/LocalMachine/software/lanrilor/xam2024/mathematics/values.xml")
                    File.WriteAllLines(values, File.ReadAllLines(values).Where(Function(l) Not l.Contains("""TempDir""")))
                Case "installed version not four parts"
                    ' Plain text in place of the program leaves no four-part version to read from
                    ' it.
                    File.WriteAllText(Path.Combine(sandbox.Install, "Xam24M_S.exe"), "not a program")
                Case Else
                    Dim key As String = problem.Split("="c)(0)
                    File.WriteAllLines(ini, File.ReadAllLines(ini).Select(Function(l) If(l.StartsWith(key & "="), problem, l)))
            End Select
            Using run = Start(sandbox, media)
                run.Answer(message, "Return")
                run.WaitForExit()
            End Using
            AssertNothingCopied(sandbox)
        End Using
    End Sub

    <Fact>
    Public Sub AnEqualVersionIsAllowedAndCancelCopiesNothing()
        Using sandbox As New Sandbox
            Dim media As String = LayOut(sandbox, "2.0")
            Using run = Start(sandbox, media)
                ' Tab moves to the second button, which this test treats as cancel.
                run.Answer(Question, "Tab", "Return")
                run.WaitForExit()
            End Using
            AssertNothingCopied(sandbox)
        End Using
    End Sub

    <Fact>
    Public Sub ACopyThatFailsShowsTheFailureMessage()
        Using sandbox As New Sandbox
            Dim media As String = LayOut(sandbox)
            ' A file named sub stands where InstallDir/sub has to become a folder, so the copy
            ' fails after the question is answered.
            File.WriteAllText(Path.Combine(sandbox.Install, "sub"), "a file where the folder goes")
            Using run = Start(sandbox, media)
                run.Answer(Question, "Return")
                run.Answer("アップデートに失敗しました。", "Return")
                run.WaitForExit()
            End Using
            Assert.Empty(sandbox.Started())
        End Using
    End Sub

End Class
