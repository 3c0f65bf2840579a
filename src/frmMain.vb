' Runs an updater window that takes a package file name, subject code, version and four-character
' year from the command line. It checks through named mutexes that no related program is running,
' then reads the install paths from the registry before the user may go on. The load handler fills
' shared globals and sets bBootDone only when every path and both required files are present;
' otherwise it shows the reason and closes. Closing is refused unless bFinished is set, and the
' Close item is removed from the system menu, so the form ends only through code that sets that
' flag. Going on opens a second dialog whose outcome comes back through sResult, and once the form
' closes the subject program is restarted whenever bBootDone was set.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Ionic.Zip

Public Class frmMain
    ''' <summary>
    ''' Gate read by FormClosing; each exit path sets it before calling Close, or the close is
    ''' cancelled.
    ''' </summary>
    Private bFinished As Boolean = False
    ''' <summary>
    ''' True only when load found every path and file needed; it also decides whether the subject
    ''' program is relaunched after closing.
    ''' </summary>
    Public bBootDone As Boolean = False
    ''' <summary>
    ''' Written from outside this class, typically by the confirmation dialog, and compared with
    ''' RESULT_OK after that dialog returns.
    ''' </summary>
    Public sResult As String = ""

    ''' <summary>
    ''' Called with bRevert 0, it returns the window's own system menu so items can be removed from
    ''' it.
    ''' </summary>
    Private Declare Function GetSystemMenu Lib "USER32.DLL" ( _
                                       ByVal hWnd As IntPtr, _
                                       ByVal bRevert As Integer) _
                                       As IntPtr
    Private Declare Function RemoveMenu Lib "USER32.DLL" ( _
                                       ByVal hMenu As IntPtr, _
                                       ByVal nPosition As Integer, _
                                       ByVal wFlags As Integer) _
                                       As Integer
    ''' <summary>
    ''' Win32 command id of the system menu's Close item.
    ''' </summary>
    Private Shared SC_CLOSE As Integer = &HF060
    ''' <summary>
    ''' Tells RemoveMenu that nPosition is a command id, not a zero-based position.
    ''' </summary>
    Private Shared MF_BYCOMMAND As Integer = &H0

    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Dim hMenu As IntPtr = GetSystemMenu(Me.Handle, 0)
        ' Removing the Close command also greys out the title-bar close button, leaving the form's
        ' own buttons as the way out.
        RemoveMenu(hMenu, SC_CLOSE, MF_BYCOMMAND)
    End Sub

    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        'アップデート後にXamを再起動
        If PGDIR_PATH IsNot Nothing Then
            ' The year's last two digits and the subject code form the file name, e.g. year "1234"
            ' with code "M" gives a name ending "34M_S.exe".
            Dim sXamexe As String = Path.Combine(PGDIR_PATH, "Xam" & MYPRODUCT_YEAR.Substring(2, 2) & MYSUBJECT_CD & "_S.exe")
            ' Passed to the relaunched program, which presumably skips its own update check; the
            ' leading space is part of the argument string.
            Dim sArg As String = " noupdate"
            ' Runs after every close, including early exits; nothing is started when load never
            ' reached bBootDone.
            If bBootDone Then
                MsgBox("Xam" & MYPRODUCT_YEAR & MYSUBJECT_NAMEJ & "を起動します。", MsgBoxStyle.Information, MY_TITLE)
                System.Diagnostics.Process.Start(sXamexe, sArg)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also catches Alt+F4, which the removed menu item does not block.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If bFinished Then
            e.Cancel = False
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Any exception inside the Try, such as missing command-line arguments or an unparseable
    ''' version, leaves bBootDone False, so the generic message is shown.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = MY_TITLE
        Dim msg As String = "アップデートできません。"

        Try
            SAVE_ZIPNAME = Path.Combine(Application.StartupPath, My.Application.CommandLineArgs(0))
            MYSUBJECT_CD = My.Application.CommandLineArgs(1)
            MYPRODUCT_VER = My.Application.CommandLineArgs(2)
            MYPRODUCT_YEAR = My.Application.CommandLineArgs(3)
            ' Forcing four characters keeps the later Substring(2, 2) calls from throwing.
            If MYPRODUCT_YEAR.Length <> 4 Then
                MYPRODUCT_YEAR = "0000"
            End If

            ' An unlisted code matches no case and leaves MYSUBJECT_NAME and MYSUBJECT_NAMEJ as
            ' they were.
            Select Case MYSUBJECT_CD
                Case "E"
                    MYSUBJECT_NAME = "English"
                    MYSUBJECT_NAMEJ = "英語"
                Case "M"
                    MYSUBJECT_NAME = "Mathematics"
                    MYSUBJECT_NAMEJ = "数学"
                Case "P"
                    MYSUBJECT_NAME = "Physics"
                    MYSUBJECT_NAMEJ = "物理"
                Case "C"
                    MYSUBJECT_NAME = "Chemistry"
                    MYSUBJECT_NAMEJ = "化学"
                Case "B"
                    MYSUBJECT_NAME = "Biology"
                    MYSUBJECT_NAMEJ = "生物"
                Case "J"
                    MYSUBJECT_NAME = "Japanese"
                    MYSUBJECT_NAMEJ = "国語"
                Case "H"
                    MYSUBJECT_NAME = "History"
                    MYSUBJECT_NAMEJ = "日本史"
                Case "W"
                    MYSUBJECT_NAME = "WorldHistory"
                    MYSUBJECT_NAMEJ = "世界史"
                Case "G"
                    MYSUBJECT_NAME = "Geography"
                    MYSUBJECT_NAMEJ = "地理"
                Case "V"
                    MYSUBJECT_NAME = "Civics"
                    MYSUBJECT_NAMEJ = "公民"
                Case "T"
                    MYSUBJECT_NAME = "Earth"
                    MYSUBJECT_NAMEJ = "地学"
                Case "Z"
                    MYSUBJECT_NAME = "General"
                    MYSUBJECT_NAMEJ = "総合"
            End Select

            '他のプログラムの起動中は不可
            Dim wsMutex As System.Threading.Mutex
            ' Each of the four mutex checks follows one pattern: open the named mutex without
            ' owning it, wait up to 10 seconds, and release it at once if acquired, which only
            ' proves no other process is holding it.
            Try
                wsMutex = New System.Threading.Mutex(False, "Global\Xam" & MYPRODUCT_YEAR & REBUILDDB_TOOL)
            Catch ex As ApplicationException
                MsgBox("データベース再構築プログラムの起動中はアップデートできません。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
                bFinished = True
                Close()
                Exit Sub
            End Try
            If wsMutex.WaitOne(10000, False) = True Then
                'Zipに時間がかかる場合があるため10秒は待つ
                wsMutex.ReleaseMutex()
            Else
                ' Timing out means another process still owns the mutex, so the update is refused.
                wsMutex.Close()
                MsgBox("データベース再構築プログラムの起動中はアップデートできません。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
                bFinished = True
                Close()
                Exit Sub
            End If
            wsMutex.Close()
            Try
                wsMutex = New System.Threading.Mutex(False, "Global\Xam" & MYPRODUCT_YEAR & REBUILDDB_TOOL2)
            Catch ex As ApplicationException
                MsgBox("データベース再構築プログラムの起動中はアップデートできません。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
                bFinished = True
                Close()
                Exit Sub
            End Try
            If wsMutex.WaitOne(10000, False) = True Then
                'Zipに時間がかかる場合があるため10秒は待つ
                wsMutex.ReleaseMutex()
            Else
                wsMutex.Close()
                MsgBox("データベース再構築プログラムの起動中はアップデートできません。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
                bFinished = True
                Close()
                Exit Sub
            End If
            wsMutex.Close()
            Try
                ' Same probe for the web updater's mutex, which does not depend on year or
                ' subject.
                wsMutex = New System.Threading.Mutex(False, "Global\WebUpdate")
            Catch ex As ApplicationException
                MsgBox("Webアップデートの起動中はアップデートできません。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
                bFinished = True
                Close()
                Exit Sub
            End Try
            If wsMutex.WaitOne(10000, False) = True Then
                wsMutex.ReleaseMutex()
            Else
                wsMutex.Close()
                MsgBox("Webアップデートの起動中はアップデートできません。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
                bFinished = True
                Close()
                Exit Sub
            End If
            wsMutex.Close()
            Try
                ' Mutex named from year and subject code, checked last so the subject program
                ' itself must not be running.
                wsMutex = New System.Threading.Mutex(False, "Global\Xam" & MYPRODUCT_YEAR & MYSUBJECT_CD)
            Catch ex As ApplicationException
                MsgBox("Xamが起動中です。Xamのプログラムをすべて終了してから実行してください。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
                bFinished = True
                Close()
                Exit Sub
            End Try
            If wsMutex.WaitOne(10000, False) = True Then
                wsMutex.ReleaseMutex()
            Else
                wsMutex.Close()
                MsgBox("Xamが起動中です。Xamのプログラムをすべて終了してから実行してください。", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
                bFinished = True
                Close()
                Exit Sub
            End If
            wsMutex.Close()

            ' Registry32 reads the 32-bit view, so on 64-bit Windows the keys come from the
            ' redirected WOW6432Node branch.
            Using rkHKLM As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                'ディレクトリパスの取得
                Using rkSUB As RegistryKey = rkHKLM.OpenSubKey("SOFTWARE\LANRILOR\Xam" & MYPRODUCT_YEAR & "\" & MYSUBJECT_NAME, RegistryKeyPermissionCheck.Default)
                    If rkSUB IsNot Nothing Then
                        ' The data directory value name carries the two-digit year, e.g.
                        ' "DataDir34" for year "1234".
                        DATADIR_PATH = CStr(rkSUB.GetValue("DataDir" & MYPRODUCT_YEAR.Substring(2, 2), ""))
                        TEMPDIR_PATH = CStr(rkSUB.GetValue("TempDir", ""))
                        DBDIR_PATH = CStr(rkSUB.GetValue("DatabaseDir", ""))
                        ' PGDIR_PATH is also what FormClosed relies on to relaunch the program.
                        PGDIR_PATH = CStr(rkSUB.GetValue("InstallDir", ""))
                        rkSUB.Close()
                    End If
                End Using

                'アップデート適用前チェック
                Using rkSUB As RegistryKey = rkHKLM.OpenSubKey("SOFTWARE\LANRILOR\Xam" & MYPRODUCT_YEAR & "\" & MYSUBJECT_NAME & "\INFO", RegistryKeyPermissionCheck.Default)
                    If rkSUB IsNot Nothing Then
                        '適用済バージョンの照合
                        Dim vApplied As Version = Nothing
                        ' When the applied version is equal or newer, clearing MYSUBJECT_NAME
                        ' forces the readiness test below to fail; if the install directory turns
                        ' out empty, the not-installed message then replaces this one.
                        If Version.TryParse(CStr(rkSUB.GetValue("ProductVersion", "")), vApplied) AndAlso New Version(MYPRODUCT_VER) <= vApplied Then
                            MYSUBJECT_NAME = ""
                            msg = "すでにアップデート済みです。"
                        End If
                        rkSUB.Close()
                    End If
                End Using

                rkHKLM.Close()
            End Using

            ' PGDIR_PATH stays empty when the subject key was not read at all.
            If PGDIR_PATH = "" Then
                'アップデート対象の教科のプログラムがインストールされていない場合
                msg = "Xam" & MYPRODUCT_YEAR & MYSUBJECT_NAMEJ & "がインストールされていません。" & vbCrLf &
                    "インストールしてから実行してください。"
            End If

            ' Every value must be non-empty, and both the package and the zip library must exist
            ' beside the updater, before the user can continue.
            If _
                MYSUBJECT_NAME <> "" And
                DATADIR_PATH <> "" And
                TEMPDIR_PATH <> "" And
                DBDIR_PATH <> "" And
                PGDIR_PATH <> "" And
                IO.File.Exists(SAVE_ZIPNAME) And
                IO.File.Exists(Path.Combine(Application.StartupPath, SYSTEM_DLLNAME)) _
            Then
                ' Only this line sets bBootDone, so every other outcome of load ends in the
                ' message and Close below.
                bBootDone = True
            End If

        Catch ex As Exception
            '何もしない
        End Try
        ' Brings the form to the front so any message box that follows appears over it.
        Activate()

        If Not bBootDone Then
            'アップデートできない状態
            MsgBox(msg, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MY_TITLE)
            bFinished = True
            Close()
        End If
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ' Asks first, because closing here leaves the update unapplied.
        If MsgBox("アップデートせずに終了しますか？", MsgBoxStyle.Question + MsgBoxStyle.YesNo, MY_TITLE) = MsgBoxResult.Yes Then
            bFinished = True
            Close()
        End If
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        ' Shown modally with this form as owner; a new instance is created and disposed on each
        ' click.
        Dim Screen2 As New frmConfirm2nd
        Screen2.ShowDialog(Me)
        Screen2.Dispose()
        ' Makes the form visible again after the dialog returns.
        Me.Visible = True

        ' Any other result keeps this form open so the user can try again or exit.
        If sResult = RESULT_OK Then
            bFinished = True
            Close()
        End If
    End Sub
End Class
