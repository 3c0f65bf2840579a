' Applies a downloaded update archive, after the user confirms, by unpacking it on a
' BackgroundWorker while this dialog shows progress and blocks closing until the work ends.
' btnOK_Click starts the worker. DoWork sends each entry to the database, template, data or
' program folder. zip_ExtractProgress handles overwrite prompts and counts entries, and marshals
' progress and timing text back to the UI through Invoke and delegates. RunWorkerCompleted reads
' the result, stores RESULT_OK, RESULT_ERROR or RESULT_CANCEL on the owning frmMain, then sets
' bFinished so the close is allowed.
Imports Ionic.Zip
Imports System.IO

Public Class frmConfirm2nd

    ''' <summary>
    ''' Set only just before a deliberate Close; FormClosing refuses every close while it is False.
    ''' </summary>
    Private bFinished As Boolean = False
    ''' <summary>
    ''' True from OK until the worker completes; it decides whether Cancel closes the dialog or asks
    ''' the worker to stop.
    ''' </summary>
    Private bBusy As Boolean = False
    Private preCursor As Cursor
    Private worker As System.ComponentModel.BackgroundWorker
    Private swTotal As Stopwatch
    ''' <summary>
    ''' Holds an "ever" overwrite choice made in the prompt, so later template and data entries use
    ''' that action without asking again; empty means ask.
    ''' </summary>
    Private sOverwriteMode As String
    ''' <summary>
    ''' Set from the overwrite prompt on the worker thread and checked at the top of the next loop
    ''' pass.
    ''' </summary>
    Private bIsCancel As Boolean
    ''' <summary>
    ''' nExtractTotal and nExtractCount drive the percentage; skipped entries are counted by hand
    ''' and extracted ones by the BeforeExtractEntry event.
    ''' </summary>
    Private nExtractTotal As Integer
    Private nExtractCount As Integer

    Private Declare Function GetSystemMenu Lib "USER32.DLL" (ByVal hWnd As IntPtr, ByVal bRevert As Integer) As IntPtr
    Private Declare Function RemoveMenu Lib "USER32.DLL" (ByVal hMenu As IntPtr, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer
    Private Shared SC_CLOSE As Integer = &HF060
    Private Shared MF_BYCOMMAND As Integer = &H0

    ''' <summary>
    ''' Taking Close off the system menu, together with the FormClosing check, leaves the buttons as
    ''' the only way to leave the dialog.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' システムメニューの「閉じる」を使用不能にする
        RemoveMenu(GetSystemMenu(Me.Handle, 0), SC_CLOSE, MF_BYCOMMAND)
    End Sub

    ''' <summary>
    ''' Closes made by the user are cancelled until the dialog has set bFinished itself.
    ''' </summary>
    Private Sub frmConfirm2nd_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        'キャンセルされたに変更無し
        If bFinished Then
            e.Cancel = False
        Else
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Hides the owner, so an owner must be set before this dialog is shown.
    ''' </summary>
    Private Sub frmConfirm2nd_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'OwnerのFormVisibleをメインフォームから変更
        Me.Owner.Visible = False
        Me.Text = MY_TITLE & " " & Me.Text

        Me.Activate()

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        If bBusy Then Return

        'メッセージ送信→抽出処理
        Me.lblCaption.Text = "アップデートを行っています。"

        'CURSOR変更
        Application.UseWaitCursor = Not Application.UseWaitCursor

        ' The wait cursor is toggled, not set, so it must be toggled back exactly once in
        ' RunWorkerCompleted.
        bBusy = True
        btnOK.Enabled = False
        btnCancel.Enabled = True
        lblProgress1.Text = ""
        lblProgress1.Visible = True
        lblProgress2.Text = ""
        lblProgress2.Visible = True
        ProgressBar1.Visible = True

        'バックグランドスタート
        BackgroundWorker1.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Before OK it ends the dialog with RESULT_CANCEL; during extraction it only requests a stop,
    ''' which DoWork notices at the start of the next entry.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        If Not bBusy Then
            'OKを押す前のキャンセルの場合
            CType(Me.Owner, frmMain).sResult = RESULT_CANCEL
            Me.bFinished = True
            Me.Close()
            Return
        End If

        BackgroundWorker1.CancelAsync()

    End Sub

    ''' <summary>
    ''' Runs on a worker thread and returns either RESULT_COMPLETE or the exception message through
    ''' e.Result; cancellation is signalled by e.Cancel instead.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        worker = CType(sender, System.ComponentModel.BackgroundWorker)

        'ダウンロードのスピード解析
        swTotal = New Stopwatch
        swTotal.Start()

        Try
            Dim sPath As String = ""
            Dim bMdbExist As Boolean = False

            ' Entry names are decoded as Shift_JIS so Japanese file names match the folder
            ' prefixes below.
            Using zip As ZipFile = New ZipFile(System.Text.Encoding.GetEncoding("shift_jis"))
                AddHandler zip.ExtractProgress, AddressOf zip_ExtractProgress
                Call zip.Initialize(SAVE_ZIPNAME)
                zip.Password = "ZIP_PASSWORD_PLACEHOLDER"
                ' With flattening, each entry lands directly in the folder passed to Extract, so
                ' sPath must already hold the entry's subfolder.
                zip.FlattenFoldersOnExtract = True

                ' The prompt choice and the counters start fresh for each run, because a cancelled
                ' run can be retried from the same dialog.
                sOverwriteMode = ""
                bIsCancel = False
                nExtractTotal = zip.Entries.Count
                nExtractCount = 0

                For i As Integer = 0 To zip.Entries.Count - 1

                    Dim entry As ZipEntry = zip.Entries.ElementAtOrDefault(i)

                    ' Leaving with Exit Sub still disposes the zip through Using, and e.Cancel
                    ' makes RunWorkerCompleted see Cancelled.
                    If worker.CancellationPending Or bIsCancel Then
                        e.Cancel = True
                        Exit Sub
                    End If

                    ' Directories and names of four characters or fewer are not extracted and only
                    ' advance the count.
                    If 4 < entry.FileName.Length And Not entry.IsDirectory Then

                        ' Any .mdb file goes straight to the database folder with overwrite,
                        ' whatever its folder in the archive, and later causes the helper program
                        ' to run.
                        If Path.GetExtension(entry.FileName).ToLower = ".mdb" Then

                            '特別なファイルはそのまま解凍
                            sPath = DBDIR_PATH & SeparatorToAppend(DBDIR_PATH)
                            entry.Extract(sPath, ExtractExistingFileAction.OverwriteSilently)
                            bMdbExist = True

                        ElseIf (1 = InStr(entry.FileName.ToLower, "template/")) Then

                            '特別なファイルはそのまま解凍
                            entry.FileName = entry.FileName.Substring("template/".Length)
                            ' The prefix is removed from FileName first, so "template/a/b.doc"
                            ' becomes "a/b.doc" and is extracted into TEMPDIR_PATH\a.
                            sPath = TEMPDIR_PATH & SeparatorToAppend(TEMPDIR_PATH) & Path.GetDirectoryName(entry.FileName).Replace("/", Path.DirectorySeparatorChar)

                            ' Both the target folder and the target file must resolve inside the
                            ' template folder; otherwise the entry is counted and skipped.
                            If Not IsUnderFolder(TEMPDIR_PATH & SeparatorToAppend(TEMPDIR_PATH), sPath) OrElse
                                    Not IsUnderFolder(TEMPDIR_PATH & SeparatorToAppend(TEMPDIR_PATH), Path.Combine(sPath, Path.GetFileName(entry.FileName))) Then
                                nExtractCount += 1
                                Continue For
                            End If

                            ' An "ever" choice short-circuits the prompt: backup copies the
                            ' current file before overwriting, and skip leaves the existing file
                            ' in place.
                            Select Case sOverwriteMode
                                Case MODE_OVERWRITE, MODE_OVERWRITEEVER
                                    'そのまま上書きモードの場合そのまま抽出
                                    entry.Extract(sPath, ExtractExistingFileAction.OverwriteSilently)
                                    Continue For
                                Case MODE_BACKUP, MODE_BACKUPEVER
                                    'バックアップモードの場合、一個バックアップをとる
                                    Call FileBackUp(Path.Combine(sPath, Path.GetFileName(entry.FileName)))
                                    entry.Extract(sPath, ExtractExistingFileAction.OverwriteSilently)
                                    Continue For
                                Case MODE_SKIP, MODE_SKIPEVER
                                    'スキップモードの場合、解凍しない
                                    entry.Extract(sPath, ExtractExistingFileAction.DoNotOverwrite)
                                    Continue For
                                Case Else

                            End Select
                            ' With no stored choice, an existing file raises
                            ' Extracting_ExtractEntryWouldOverwrite, where the user is asked.
                            entry.Extract(sPath, ExtractExistingFileAction.InvokeExtractProgressEvent)

                        ElseIf (1 = InStr(entry.FileName.ToLower, "ichitaro/")) Or
                                (1 = InStr(entry.FileName.ToLower, "info/")) Or
                                (1 = InStr(entry.FileName.ToLower, "pdf/")) Or
                                (1 = InStr(entry.FileName.ToLower, "txt/")) Or
                                (1 = InStr(entry.FileName.ToLower, "txt0/")) Or
                                (1 = InStr(entry.FileName.ToLower, "word/")) Or
                                (1 = InStr(entry.FileName.ToLower, "voice/")) Then

                            'データディレクトリ
                            sPath = DATADIR_PATH & SeparatorToAppend(DATADIR_PATH) & Path.GetDirectoryName(entry.FileName).Replace("/", Path.DirectorySeparatorChar)

                            ' Data entries keep their full relative path, prefix included, under
                            ' DATADIR_PATH; only the target folder is checked to be inside it.
                            If Not IsUnderFolder(DATADIR_PATH & SeparatorToAppend(DATADIR_PATH), sPath) Then
                                nExtractCount += 1
                                Continue For
                            End If

                            Select Case sOverwriteMode
                                Case MODE_OVERWRITE, MODE_OVERWRITEEVER
                                    'そのまま上書きモードの場合そのまま抽出
                                    entry.Extract(sPath, ExtractExistingFileAction.OverwriteSilently)
                                    Continue For
                                Case MODE_BACKUP, MODE_BACKUPEVER
                                    'バックアップモードの場合、一個バックアップをとる
                                    Call FileBackUp(Path.Combine(sPath, Path.GetFileName(entry.FileName)))
                                    entry.Extract(sPath, ExtractExistingFileAction.OverwriteSilently)
                                    Continue For
                                Case MODE_SKIP, MODE_SKIPEVER
                                    'スキップモードの場合、解凍しない
                                    entry.Extract(sPath, ExtractExistingFileAction.DoNotOverwrite)
                                    Continue For
                                Case Else

                            End Select
                            entry.Extract(sPath, ExtractExistingFileAction.InvokeExtractProgressEvent)

                        Else

                            'プログラムディレクトリ
                            sPath = PGDIR_PATH & SeparatorToAppend(PGDIR_PATH) & Path.GetDirectoryName(entry.FileName).Replace("/", Path.DirectorySeparatorChar)

                            ' Program files always overwrite silently and are never prompted.
                            If Not IsUnderFolder(PGDIR_PATH & SeparatorToAppend(PGDIR_PATH), sPath) Then
                                nExtractCount += 1
                                Continue For
                            End If

                            'プログラムでアップデートする実行ファイルは専用ディレクトリへ
                            If (Path.GetFileName(entry.FileName).ToLower = (Path.GetFileName(Application.ExecutablePath).ToLower)) Then
                                sPath = sPath & SeparatorToAppend(sPath) & "ToDo\"
                                bUpdateOwn = True
                            End If

                            entry.Extract(sPath, ExtractExistingFileAction.OverwriteSilently)

                        End If

                    Else

                        nExtractCount += 1

                    End If

                Next

                ' The helper program starts only after every entry has been handled, with the
                ' subject code and product year as arguments.
                If bMdbExist Then
                    Process.Start(PGDIR_PATH & SeparatorToAppend(PGDIR_PATH) & "caclsmdb.exe", MYSUBJECT_CD & " " & MYPRODUCT_YEAR)
                End If

            End Using

            ' Writes the new product version under HKEY_LOCAL_MACHINE; reaching this point needs
            ' write access there, and a failure comes back as an error message.
            Dim reg As Microsoft.Win32.RegistryKey
            'キーを開く
            reg = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\LANRILOR\Xam" & MYPRODUCT_YEAR & "\" & MYSUBJECT_NAME & "\INFO", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            'レジストリを追加または更新する
            reg.SetValue("ProductVersion", MYPRODUCT_VER, Microsoft.Win32.RegistryValueKind.String)
            'レジストリキーを閉じる
            reg.Close()

            'ExeのUpdateを行ったか
            If bUpdateOwn Then
                'スルー
            End If

            e.Result = RESULT_COMPLETE


        Catch ex As Exception
            ' Any failure, in extraction, the helper start or the registry write, ends the run as
            ' an error whose text is shown to the user.
            e.Result = ex.Message

        End Try

    End Sub

    ''' <summary>
    ''' Receives the percentage sent by zip_ExtractProgress, already on the UI thread.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged

        ProgressBar1.Value = e.ProgressPercentage

    End Sub

    ''' <summary>
    ''' Cancelled must be checked before e.Result, because reading Result of a cancelled run throws.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted

        swTotal.Stop()
        'CURSOR変更
        Application.UseWaitCursor = Not Application.UseWaitCursor

        'キャンセルの場合
        If e.Cancelled Then
            'メッセージ
            MsgBox("キャンセルされました。", vbInformation Or vbOKOnly, MY_TITLE)
            'メッセージ送信→抽出処理
            Me.lblCaption.Text = "アップデートを開始します。" & vbCrLf &
                                    "アップデートする合計サイズによって時間がかかる場合がございます。" & vbCrLf &
                                    "よろしいですか？"
            ' Puts the dialog back in its state before OK, so the user can retry or cancel; the
            ' form stays open.
            bBusy = False
            btnOK.Enabled = True
            lblProgress1.Text = ""
            lblProgress1.Visible = False
            lblProgress2.Text = ""
            lblProgress2.Visible = False
            ProgressBar1.Visible = False
            ProgressBar1.Value = 0
            Exit Sub
        End If

        '終了した場合
        Select Case e.Result.ToString
            ' Passing 1 of 1 makes the remaining time zero: with 40 s elapsed, 40*1\1-40 = 0.
            Case RESULT_COMPLETE
                '完了表示
                Invoke(New Progress1ShowDelegate(AddressOf Progress1Show), 1, 1)
                'メッセージ
                MsgBox("アップデート完了しました。", vbInformation Or vbOKOnly, MY_TITLE)
                'OKで終了
                CType(Me.Owner, frmMain).sResult = RESULT_OK
            Case Else
                'メッセージ
                MsgBox(e.Result.ToString, vbExclamation Or vbOKOnly, MY_TITLE)
                'ERROR（＝ＯＫ）で終了
                CType(Me.Owner, frmMain).sResult = RESULT_ERROR
        End Select

        bFinished = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Estimates the time left in whole seconds as elapsed*total\saved minus elapsed; for example
    ''' 20 s with 50 of 200 done gives 20*200\50-20 = 60, shown as 00:01:00. nEntriesSaved must be
    ''' nonzero.
    ''' </summary>
    Private Sub Progress1Show(nEntriesSaved As Integer, nEntriesTotal As Integer)

        '残りの秒数を算出 分＋秒
        Dim ts As New TimeSpan(0, 0, CInt((swTotal.ElapsedMilliseconds \ 1000) * nEntriesTotal \ nEntriesSaved - (swTotal.ElapsedMilliseconds \ 1000)))
        lblProgress1.Text = "残り時間：　" & ts.ToString

    End Sub

    ''' <summary>
    ''' Shows the elapsed time truncated to whole seconds.
    ''' </summary>
    Private Sub Progress2Show()

        '経過している秒数を算出 分＋秒
        Dim ts As New TimeSpan(0, 0, CInt(swTotal.ElapsedMilliseconds \ 1000))
        lblProgress2.Text = "経過時間：　" & ts.ToString

    End Sub

    ''' <summary>
    ''' These delegates let the worker-thread event handler run UI updates on the form's thread
    ''' through Invoke.
    ''' </summary>
    Public Delegate Sub CancelDisabledDelegate()
    Public Delegate Sub CancelEnabledDelegate()
    Public Delegate Sub Progress1ShowDelegate(nEntriesSaved As Integer, nEntriesTotal As Integer)
    Public Delegate Sub Progress2ShowDelegate()

    Public Sub CancelEnabled()
        btnCancel.Enabled = True
    End Sub

    Public Sub CancelDisabled()
        btnCancel.Enabled = False
    End Sub

    ''' <summary>
    ''' Raised by the zip library on the worker thread during Extract, so every control change goes
    ''' through Invoke.
    ''' </summary>
    Private Sub zip_ExtractProgress(sender As Object, e As ExtractProgressEventArgs)

        Select Case e.EventType

            ' Only happens for entries extracted with InvokeExtractProgressEvent onto an existing
            ' file.
            Case ZipProgressEventType.Extracting_ExtractEntryWouldOverwrite

                ' Cancel is disabled while the prompt is open and enabled again afterwards, so a
                ' stop cannot be requested in the middle of a decision.
                Invoke(New CancelDisabledDelegate(AddressOf CancelDisabled))

                'かぶっていた場合
                Dim sPath As String = Path.Combine(e.ExtractLocation, Path.GetFileName(e.CurrentEntry.FileName))
                Dim frm As New frmOverwrite
                frm.sMessage = "'" & sPath & "'はすでに存在します。" & vbCrLf & vbCrLf & "処理を指定してください。"
                frm.ShowDialog()
                frm.Dispose()

                ' The dialog's choice is read from pb_sResult; plain choices affect this entry
                ' only, while the "ever" ones are also stored in sOverwriteMode.
                Select Case pb_sResult
                    Case MODE_OVERWRITE
                        e.CurrentEntry.ExtractExistingFile =
                                ExtractExistingFileAction.OverwriteSilently
                    Case MODE_OVERWRITEEVER
                        sOverwriteMode = MODE_OVERWRITEEVER
                        e.CurrentEntry.ExtractExistingFile =
                                ExtractExistingFileAction.OverwriteSilently
                    Case MODE_BACKUP
                        Call FileBackUp(sPath)
                        e.CurrentEntry.ExtractExistingFile =
                                ExtractExistingFileAction.OverwriteSilently
                    Case MODE_BACKUPEVER
                        sOverwriteMode = MODE_BACKUPEVER
                        Call FileBackUp(sPath)
                        e.CurrentEntry.ExtractExistingFile =
                                ExtractExistingFileAction.OverwriteSilently
                    Case MODE_SKIP
                        e.CurrentEntry.ExtractExistingFile =
                                ExtractExistingFileAction.DoNotOverwrite
                    Case MODE_SKIPEVER
                        sOverwriteMode = MODE_SKIPEVER
                        e.CurrentEntry.ExtractExistingFile =
                                ExtractExistingFileAction.DoNotOverwrite
                    ' Cancel stops this entry, and bIsCancel makes the loop end the run on its
                    ' next pass.
                    Case RESULT_CANCEL
                        bIsCancel = True
                        e.Cancel = True
                End Select

                Invoke(New CancelEnabledDelegate(AddressOf CancelEnabled))

            ' Counting here includes entries extracted without any prompt.
            Case ZipProgressEventType.Extracting_BeforeExtractEntry
                nExtractCount += 1

            Case ZipProgressEventType.Extracting_AfterExtractEntry

                Console.WriteLine("--> {0}/{1}", nExtractCount, nExtractTotal)

                ' Example: 30 of 200 entries gives 3000/200 = 15 percent.
                Dim nProgress As Integer = CInt((nExtractCount * 100) / nExtractTotal)
                worker.ReportProgress(nProgress)

                ' The remaining-time label is refreshed every tenth entry, which also keeps the
                ' divisor in Progress1Show above zero.
                If 0 < nExtractCount AndAlso (nExtractCount Mod 10) = 0 Then
                    Invoke(New Progress1ShowDelegate(AddressOf Progress1Show), nExtractCount, nExtractTotal)
                End If
                Invoke(New Progress2ShowDelegate(AddressOf Progress2Show))

        End Select

    End Sub

    '展開先が基準フォルダの内側か判定する
    Private Function IsUnderFolder(sRoot As String, sTarget As String) As Boolean
        ' Both paths are made absolute and given a single trailing separator, so "C:\data" does
        ' not match "C:\database\x"; an empty path means the current folder.
        Dim sRootFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(sRoot), ".", sRoot)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim sTargetFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(sTarget), ".", sTarget)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' The comparison ignores case, as Windows paths do.
        Return sTargetFull.StartsWith(sRootFull, StringComparison.OrdinalIgnoreCase)
    End Function

    'ファイルをバックアップする
    Private Sub FileBackUp(sPathName As String)

        ' Every error, including a missing source file, is swallowed, and the extraction that
        ' follows goes ahead anyway.
        Try

            'バックアップファイル名作成
            Dim nIdx = 1
            ' The suffix is the last three characters of "00" plus the index: 1 gives "001", 12
            ' gives "012", 100 gives "100".
            Dim sAfterName = Strings.Right("00" & nIdx.ToString, 3)
            ' Takes the first suffix with no existing file, so older backups are never replaced.
            Do Until Dir(sPathName & "." & sAfterName) = ""
                nIdx += 1
                sAfterName = Strings.Right("00" & nIdx.ToString, 3)
            Loop

            '読み取り専用を解除(NORMAL)
            File.SetAttributes(sPathName, FileAttributes.Normal)

            'バックアップ
            System.IO.File.Copy(sPathName, sPathName & "." & sAfterName)

        Catch ex As Exception
            ' Returning quietly leaves no backup, and the caller is not told.
            Exit Sub
        End Try

    End Sub

End Class
