Imports Ionic.Zip

''' <summary>
''' Applying an update package: frmMain shown by a process whose command line carries the package,
''' the subject letter, the version and the year, as the web updater starts it; frmMain opens
''' frmConfirm2nd, which opens frmOverwrite for each file that exists.
''' </summary>
Public Class PackageTests

    ''' <summary>
    ''' Windows() only finds windows whose name contains "Xam", and Press tells the forms apart by
    ''' these full titles.
    ''' </summary>
    Private Const MainTitle As String = "Xamアップデート"
    Private Const ConfirmTitle As String = "Xamアップデート [アップデートの開始]"
    Private Const OverwriteTitle As String = "Xamアップデート [上書きの確認]"
    ''' <summary>
    ''' MachineValue and SetMachineValue lowercase the key, so "INFO" reaches the same folder as
    ''' "info".
    ''' </summary>
    Private Const InfoKey As String = "software\lanrilor\xam2024\mathematics\INFO"
    Private Const Completed As String = "アップデート完了しました。"
    Private Const Restarts As String = "Xam2024数学を起動します。"

    ''' <summary>Lays out the product and the host, and builds the package beside the host.</summary>
    Private Shared Function LayOut(sandbox As Sandbox, ParamArray entries As String()) As String
        ' Each entry's content is "new " followed by its own name, so an assertion can tell which
        ' entry reached which file.
        sandbox.LayOutProduct("2024", "M")
        Dim host As String = sandbox.CopyProgram("tests/FrmMainHost/bin/Release/net48", "host")
        ' Shift_JIS is used for every entry name, so names such as 問題.doc keep their characters.
        Using zip As New ZipFile(Text.Encoding.GetEncoding("shift_jis"))
            zip.AlternateEncoding = Text.Encoding.GetEncoding("shift_jis")
            zip.AlternateEncodingUsage = ZipOption.Always
            zip.Password = "ZIP_PASSWORD_PLACEHOLDER"
            For Each entry As String In entries
                zip.AddEntry(entry, "new " & entry)
            Next
            ' The package lies beside the host under the name that the first command-line argument
            ' gives.
            zip.Save(Path.Combine(host, "update.zip"))
        End Using
        Return host
    End Function

    Private Shared Function Start(sandbox As Sandbox, host As String, arguments As String) As GuiRun
        Return New GuiRun(sandbox, Path.Combine(host, "FrmMainHost.exe"), arguments)
    End Function

    ''' <summary>次へ on frmMain, then ＯＫ on frmConfirm2nd.</summary>
    Private Shared Sub StartUpdate(run As GuiRun)
        ' Return takes 次へ on frmMain; on frmConfirm2nd Return alone is cancel, so Tab comes first
        ' to reach ＯＫ.
        run.Press(MainTitle, "Return")
        run.Press(ConfirmTitle, "Tab", "Return")
    End Sub

    ''' <summary>アップデートしない on frmMain, confirmed; Xam is restarted.</summary>
    Private Shared Sub Decline(run As GuiRun)
        ' Tab moves from 次へ to アップデートしない; the confirmation is then accepted and the restart
        ' message closed.
        run.Press(MainTitle, "Tab", "Return")
        run.Answer("アップデートせずに終了しますか？", "Return")
        run.Answer(Restarts, "Return")
        run.WaitForExit()
    End Sub

    ''' <summary>
    ''' Writing "old" lets an assertion tell a kept file from one the package replaced.
    ''' </summary>
    Private Shared Function Existing(sandbox As Sandbox, relativePath As String) As String
        Dim file As String = Path.Combine(sandbox.Product, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "old")
        Return file
    End Function

    ''' <summary>
    ''' Arguments are package, subject, version and year: the first case lacks the year, the second
    ''' names a missing package, the third a subject that is not installed, and the fourth a version
    ''' equal to the ProductVersion set below.
    ''' </summary>
    <Theory>
    <InlineData("update.zip M 2.0.0.1", "アップデートできません。")>
    <InlineData("missing.zip M 2.0.0.1 2024", "アップデートできません。")>
    <InlineData("update.zip P 2.0.0.1 2024", "Xam2024物理がインストールされていません。" & vbCrLf & "インストールしてから実行してください。")>
    <InlineData("update.zip M 2.0.0.0 2024", "すでにアップデート済みです。")>
    Public Sub EachRefusalGivesItsMessage(arguments As String, message As String)
        Using sandbox As New Sandbox
            Dim host As String = LayOut(sandbox, "txt/a.txt")
            sandbox.SetMachineValue(InfoKey, "ProductVersion", "2.0.0.0")
            Using run = Start(sandbox, host, arguments)
                run.Answer(message, "Return")
                run.WaitForExit()
            End Using
            Assert.Empty(sandbox.Started())
            Assert.False(File.Exists(Path.Combine(sandbox.Product, "Data/txt/a.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub DecliningClosesAndRestartsXam()
        Using sandbox As New Sandbox
            Dim host As String = LayOut(sandbox, "txt/a.txt")
            sandbox.SetMachineValue(InfoKey, "ProductVersion", "2.0.0.9")
            Using run = Start(sandbox, host, "update.zip M 2.0.0.10 2024")
                Decline(run)
            End Using
            ' Declining starts only the product program, with noupdate.
            Assert.Equal({"Xam24M_S.exe noupdate"}, sandbox.Started())
            Assert.False(File.Exists(Path.Combine(sandbox.Product, "Data/txt/a.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub EachEntryLandsInItsFolder()
        Dim dataEntries = {"ichitaro/i.jtd", "info/i.txt", "pdf/p.pdf", "txt/t.txt", "txt0/t0.txt", "word/w.doc", "voice/v.wav"}
        Using sandbox As New Sandbox
            Dim host As String = LayOut(sandbox, {"db/x.mdb", "template/sub/問題.doc", "bin/prog.dll", "FrmMainHost.exe", "txt/../../evil.txt"}.Concat(dataEntries).ToArray())
            ' No overwrite dialog is answered in this test, so these existing database and Install
            ' files are replaced without one.
            Existing(sandbox, "Database/x.mdb")
            Existing(sandbox, "Install/bin/prog.dll")
            Using run = Start(sandbox, host, "update.zip M 2.0.0.1 2024")
                StartUpdate(run)
                run.Answer(Completed, "Return")
                run.Answer(Restarts, "Return")
                run.WaitForExit()
            End Using
            Assert.Equal("new db/x.mdb", File.ReadAllText(Path.Combine(sandbox.Product, "Database/x.mdb")))
            Assert.Equal("new template/sub/問題.doc", File.ReadAllText(Path.Combine(sandbox.Product, "Template/sub/問題.doc")))
            For Each entry In dataEntries
                Assert.Equal("new " & entry, File.ReadAllText(Path.Combine(sandbox.Product, "Data", entry)))
            Next
            Assert.Equal("new bin/prog.dll", File.ReadAllText(Path.Combine(sandbox.Install, "bin/prog.dll")))
            Assert.Equal("new FrmMainHost.exe", File.ReadAllText(Path.Combine(sandbox.Install, "ToDo/FrmMainHost.exe")))
            Assert.False(File.Exists(Path.Combine(sandbox.Product, "evil.txt")))
            Assert.Equal("2.0.0.1", sandbox.MachineValue(InfoKey, "ProductVersion"))
            ' After a successful run, caclsmdb.exe is started with subject and year before the
            ' product program.
            Assert.Equal({"caclsmdb.exe M 2024", "Xam24M_S.exe noupdate"}, sandbox.Started())
        End Using
    End Sub

    <Fact>
    Public Sub CancelBeforeOkExtractsNothingAndReturnsToTheMainForm()
        Using sandbox As New Sandbox
            Dim host As String = LayOut(sandbox, "txt/a.txt")
            Using run = Start(sandbox, host, "update.zip M 2.0.0.1 2024")
                run.Press(MainTitle, "Return")
                run.Press(ConfirmTitle, "Return")
                Decline(run)
            End Using
            Assert.False(File.Exists(Path.Combine(sandbox.Product, "Data/txt/a.txt")))
            ' No ProductVersion was set for this run, and none may be written when nothing was
            ' extracted.
            Assert.Null(sandbox.MachineValue(InfoKey, "ProductVersion"))
        End Using
    End Sub

    <Fact>
    Public Sub AnErrorShowsItsMessageWritesNoVersionAndLeavesTheMainFormOpen()
        Using sandbox As New Sandbox
            Dim host As String = LayOut(sandbox)
            ' This package uses a different password, so extraction fails with the zip library's
            ' own message.
            Using zip As New ZipFile With {.Password = "another password"}
                zip.AddEntry("db/x.mdb", "new")
                zip.Save(Path.Combine(host, "update.zip"))
            End Using
            Using run = Start(sandbox, host, "update.zip M 2.0.0.1 2024")
                StartUpdate(run)
                run.Answer("The password did not match.", "Return")
                Decline(run)
            End Using
            Assert.False(File.Exists(Path.Combine(sandbox.Product, "Database/x.mdb")))
            Assert.Null(sandbox.MachineValue(InfoKey, "ProductVersion"))
            Assert.Equal({"Xam24M_S.exe noupdate"}, sandbox.Started())
        End Using
    End Sub

    <Fact>
    Public Sub EachOverwriteChoiceAppliesToItsFile()
        Using sandbox As New Sandbox
            ' Six entries but only four dialogs are pressed below: the fourth choice has its
            ' checkbox ticked, which carries it on to e.txt and f.doc.
            Dim host As String = LayOut(sandbox, "template/a.doc", "template/b.doc", "txt/c.txt", "txt/d.txt", "txt/e.txt", "template/sub/f.doc")
            Dim a = Existing(sandbox, "Template/a.doc"), b = Existing(sandbox, "Template/b.doc")
            Dim c = Existing(sandbox, "Data/txt/c.txt"), d = Existing(sandbox, "Data/txt/d.txt"), e = Existing(sandbox, "Data/txt/e.txt")
            Dim f = Existing(sandbox, "Template/sub/f.doc")
            Using run = Start(sandbox, host, "update.zip M 2.0.0.1 2024")
                StartUpdate(run)
                ' Return overwrites a.doc without a backup, Tab-Return keeps a backup as .001, and
                ' Tab-Tab-Return leaves c.txt as it was.
                run.Press(OverwriteTitle, "Return")
                run.Press(OverwriteTitle, "Tab", "Return")
                run.Press(OverwriteTitle, "Tab", "Tab", "Return")
                ' Four Tabs reach the checkbox, space ticks it, and three shift+Tabs return to the
                ' second button, the backup choice.
                run.Press(OverwriteTitle, "Tab", "Tab", "Tab", "Tab", "space", "shift+Tab", "shift+Tab", "shift+Tab", "Return")
                run.Answer(Completed, "Return")
                run.Answer(Restarts, "Return")
                run.WaitForExit()
            End Using
            Assert.Equal("new template/a.doc", File.ReadAllText(a))
            Assert.False(File.Exists(a & ".001"))
            Assert.Equal("new template/b.doc", File.ReadAllText(b))
            Assert.Equal("old", File.ReadAllText(b & ".001"))
            Assert.Equal("old", File.ReadAllText(c))
            Assert.False(File.Exists(c & ".001"))
            For Each later In {d, e}
                Assert.Equal("new txt/" & Path.GetFileName(later), File.ReadAllText(later))
                Assert.Equal("old", File.ReadAllText(later & ".001"))
            Next
            Assert.Equal("new template/sub/f.doc", File.ReadAllText(f))
            Assert.Equal("old", File.ReadAllText(f & ".001"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelInTheOverwriteDialogStopsTheRunAndTheFormCanStartAgain()
        Using sandbox As New Sandbox
            Dim host As String = LayOut(sandbox, "template/a.doc", "template/b.doc")
            Dim a = Existing(sandbox, "Template/a.doc"), b = Existing(sandbox, "Template/b.doc")
            ' With b.doc.001 already taken, the backup after the restart has to go to .002.
            File.WriteAllText(b & ".001", "older")
            Using run = Start(sandbox, host, "update.zip M 2.0.0.1 2024")
                StartUpdate(run)
                ' The fourth button cancels at the first dialog, for a.doc, before any file is
                ' written.
                run.Press(OverwriteTitle, "Tab", "Tab", "Tab", "Return")
                run.Answer("キャンセルされました。", "Return")
                Assert.Equal("old", File.ReadAllText(a))
                Assert.Equal("old", File.ReadAllText(b))
                Assert.Null(sandbox.MachineValue(InfoKey, "ProductVersion"))
                ' The keyboard focus is gone from the reset form, so its ＯＫ is clicked.
                run.Click(ConfirmTitle, 0.4, 0.8)
                ' The same backup-for-all choice is made, so a.doc gets .001 and b.doc gets .002.
                run.Press(OverwriteTitle, "Tab", "Tab", "Tab", "Tab", "space", "shift+Tab", "shift+Tab", "shift+Tab", "Return")
                run.Answer(Completed, "Return")
                run.Answer(Restarts, "Return")
                run.WaitForExit()
            End Using
            Assert.Equal("old", File.ReadAllText(a & ".001"))
            Assert.Equal("old", File.ReadAllText(b & ".002"))
            Assert.Equal("new template/b.doc", File.ReadAllText(b))
            Assert.Equal("2.0.0.1", sandbox.MachineValue(InfoKey, "ProductVersion"))
        End Using
    End Sub

End Class
