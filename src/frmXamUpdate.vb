' Updates an installed product in place by copying three folders bundled beside the executable
' onto the installation folders recorded in the registry. On load it reads setup.ini, validates
' the bundled folders, the version strings and the product name, then finds the install, template
' and database folders under HKLM. When version checking is on, neither the installed main program
' nor the installed WebUpdate executable may be newer than the versions the ini declares. After
' the user confirms, DirectoryCopy mirrors each bundled folder onto its target. The FormClosed
' handler starts pvs_BootProgram, so leaving it empty or clearing it suppresses the relaunch.
Imports System.Text
Imports System.IO
Imports Microsoft.Win32

Public Class frmXamUpdate

    ''' <summary>
    ''' Fills the builder with the key's value from the given ini file, or with lpDefault when the
    ''' key is absent, writing at most nSize characters.
    ''' </summary>
    Public Declare Auto Function GetPrivateProfileString Lib "KERNEL32.DLL" (ByVal lpAppName As String, _
     ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedstring As StringBuilder, _
     ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private pvs_Product As String = ""      '製品名
    Private pvb_IsVerCheck As Boolean = False       'バージョンチェックするか否か
    ''' <summary>
    ''' The four version fields hold a packed form, major*10^15 + minor*10^10 + build*10^5 +
    ''' revision, so one Long comparison orders two versions. The ordering holds only while minor,
    ''' build and revision each stay below 100000.
    ''' </summary>
    Private pvl_SrcXamProgramVer As Long = 0        'コピー元のバージョン
    Private pvl_DstXamProgramVer As Long = 0        'コピー先のバージョン
    Private pvl_SrcWebUpdateVer As Long = 0     'コピー元のバージョン
    Private pvl_DstWebUpdateVer As Long = 0     'コピー先のバージョン
    Private pvs_SrcPath As String = ""      'コピー元のパス
    Private pvs_DstPath As String = ""      'コピー先のパス
    Private pvs_SrcPathTMPL As String = ""      'コピー元のパス
    Private pvs_DstPathTMPL As String = ""      'コピー先のパス
    Private pvs_SrcPathDB As String = ""      'コピー元のパス
    Private pvs_DstPathDB As String = ""      'コピー先のパス

    ''' <summary>
    ''' The position of the product's last letter in this string selects the subject folder name
    ''' from the arrays used in the registry paths. The product regex admits only these letters, so
    ''' IndexOf never returns -1 there.
    ''' </summary>
    Private Const SUBJECT_CODE = "EMPCBJHWGVTZ"

    ''' <summary>
    ''' Stays empty unless the installed WebUpdate executable exists and passes its version check,
    ''' and it is cleared again on cancel or on a failed copy.
    ''' </summary>
    Private pvs_BootProgram As String = ""
    ''' <summary>
    ''' Read from HKCU and passed to the boot program wrapped in square brackets.
    ''' </summary>
    Private pvs_WebUpdateFile As String = ""

    ''' <summary>
    ''' Starts the installed WebUpdate program when one was recorded. Any exception from
    ''' Process.Start is swallowed so that closing the form never fails.
    ''' </summary>
    Private Sub frmXamUpdate_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If Not pvs_BootProgram = "" Then
            Try
                Process.Start(pvs_BootProgram, "[" & pvs_WebUpdateFile & "]")
            Catch ex As Exception

            End Try
        End If
    End Sub

	''' <summary>
	''' All checks run inside one Try. Each failing check sets one flag and leaves through Exit Try,
	''' skipping every later step. The If chain after the Try then picks the message, with bln_err
	''' taking precedence. Any exception thrown inside the Try also sets bln_err.
	''' </summary>
	Private Sub frmXamUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bln_NotExistInstalledXam As Boolean = False
        Dim bln_DstIsNewVer As Boolean = False
        Dim bln_err As Boolean = False

        Try
            'setup.iniの取得
            Dim str_IniFilePath As String = Path.GetDirectoryName(Application.ExecutablePath) & _
                "\setup.ini"

            Dim sb As New StringBuilder
            Dim str_ver As String
            Dim strary_ver() As String

            'コピー元のチェック
            pvs_SrcPath = Path.GetDirectoryName(Application.ExecutablePath) & _
                "\setupfiles\InstallDir"

            ' A missing bundled folder is treated as a settings problem, not as a missing
            ' installation.
            If Not My.Computer.FileSystem.DirectoryExists(pvs_SrcPath) Then
                bln_err = True
                Exit Try
            End If
            pvs_SrcPathTMPL = Path.GetDirectoryName(Application.ExecutablePath) & _
                "\setupfiles\TempDir"
            If Not My.Computer.FileSystem.DirectoryExists(pvs_SrcPathTMPL) Then
                bln_err = True
                Exit Try
            End If

            pvs_SrcPathDB = Path.GetDirectoryName(Application.ExecutablePath) & _
                "\setupfiles\DatabaseDir"
            If Not My.Computer.FileSystem.DirectoryExists(pvs_SrcPathDB) Then
                bln_err = True
                Exit Try
            End If

            'バージョンチェックフラグの取得
            GetPrivateProfileString("setup", "VerCheck", "", sb, sb.Capacity, _
                str_IniFilePath)
            ' The comparison ignores case. A missing key yields the empty default and falls to the
            ' error branch.
            If sb.ToString.ToLower = "yes" Then
                pvb_IsVerCheck = True
            ElseIf sb.ToString.ToLower = "no" Then
                pvb_IsVerCheck = False
            Else : bln_err = True : Exit Try : End If

            'プログラムバージョンの取得
            GetPrivateProfileString("setup", "XamProgramVer", "", sb, sb.Capacity, _
                str_IniFilePath)
            str_ver = sb.ToString.Trim
            If System.Text.RegularExpressions.Regex.IsMatch(str_ver, _
                "^(\d+\.){1,3}\d+$") Then
                While str_ver.Length - str_ver.Replace(".", "").Length < 3
                    str_ver &= ".0"
                End While
                strary_ver = Split(str_ver, ".", 4, CompareMethod.Text)
                pvl_SrcXamProgramVer = _
                    Long.Parse(strary_ver(0)) * 1000000000000000 + _
                    Long.Parse(strary_ver(1)) * 10000000000 + _
                    Long.Parse(strary_ver(2)) * 100000 + _
                    Long.Parse(strary_ver(3))
            Else : bln_err = True : Exit Try : End If

            'WebUpdateバージョンの取得
            GetPrivateProfileString("setup", "WebUpdateVer", "", sb, sb.Capacity, _
                str_IniFilePath)
            ' Same parsing and packing as the program version, applied to the WebUpdate version.
            str_ver = sb.ToString.Trim
            If System.Text.RegularExpressions.Regex.IsMatch(str_ver, _
                "^(\d+\.){1,3}\d+$") Then
                While str_ver.Length - str_ver.Replace(".", "").Length < 3
                    str_ver &= ".0"
                End While
                strary_ver = Split(str_ver, ".", 4, CompareMethod.Text)
                pvl_SrcWebUpdateVer = _
                    Long.Parse(strary_ver(0)) * 1000000000000000 + _
                    Long.Parse(strary_ver(1)) * 10000000000 + _
                    Long.Parse(strary_ver(2)) * 100000 + _
                    Long.Parse(strary_ver(3))
            Else : bln_err = True : Exit Try : End If

            '製品の取得
            GetPrivateProfileString("setup", "Product", "", sb, sb.Capacity, _
                str_IniFilePath)
            ' A missing key gives an empty string, which then fails the pattern check below.
            pvs_Product = sb.ToString.Trim

            '正しい製品名でない場合はエラー
            If Not System.Text.RegularExpressions.Regex.IsMatch(pvs_Product.ToUpper, _
                "^XAM\d\d[EMPCBJHWGVTZ]$") Then
                bln_err = True
                Exit Try
            End If


            'コピー先のチェック
            Dim rkey_Product As String = "HKEY_LOCAL_MACHINE\SOFTWARE\LANRILOR\XAM20" & _
                pvs_Product.Substring(3, 2) & "\" & _
                {"English", _
                       "Mathematics", _
                       "Physics", _
                       "Chemistry", _
                       "Biology", _
                       "Japanese", _
                       "History", _
                       "WorldHistory", _
                       "Geography", _
                       "Civics", _
                       "Earth", _
                       "General"} _
                       (SUBJECT_CODE.IndexOf(pvs_Product.ToUpper.Substring(5, 1)))

            ' GetValue returns Nothing when the key is absent and the empty default when only the
            ' value is, so both count as not installed.
            pvs_DstPath = CStr(My.Computer.Registry.GetValue( _
                rkey_Product, "InstallDir", ""))
            If String.IsNullOrEmpty(pvs_DstPath) Then
                bln_NotExistInstalledXam = True
                Exit Try
            End If
            ' Trimming a trailing backslash lets later code append "\" plus a name without
            ' producing a doubled separator.
            If Microsoft.VisualBasic.Right(pvs_DstPath, 1) = "\" Then _
                pvs_DstPath = pvs_DstPath.Substring(0, pvs_DstPath.Length - 1)

            pvs_DstPathTMPL = CStr(My.Computer.Registry.GetValue( _
                rkey_Product, "TempDir", ""))
            If String.IsNullOrEmpty(pvs_DstPathTMPL) Then
                bln_NotExistInstalledXam = True
                Exit Try
            End If
            If Microsoft.VisualBasic.Right(pvs_DstPathTMPL, 1) = "\" Then _
                pvs_DstPathTMPL = pvs_DstPathTMPL.Substring(0, pvs_DstPathTMPL.Length - 1)

            pvs_DstPathDB = CStr(My.Computer.Registry.GetValue( _
                rkey_Product, "DatabaseDir", ""))
            If String.IsNullOrEmpty(pvs_DstPathDB) Then
                bln_NotExistInstalledXam = True
                Exit Try
            End If
            If Microsoft.VisualBasic.Right(pvs_DstPathDB, 1) = "\" Then _
                pvs_DstPathDB = pvs_DstPathDB.Substring(0, pvs_DstPathDB.Length - 1)

            ' Same subkey as above but under HKCU. When the value is missing, the fixed default
            ' string is used instead.
            pvs_WebUpdateFile = CStr(My.Computer.Registry.GetValue( _
                "HKEY_CURRENT_USER\SOFTWARE\LANRILOR\XAM20" & _
                pvs_Product.Substring(3, 2) & "\" & _
                {"English", _
                       "Mathematics", _
                       "Physics", _
                       "Chemistry", _
                       "Biology", _
                       "Japanese", _
                       "History", _
                       "WorldHistory", _
                       "Geography", _
                       "Civics", _
                       "Earth", _
                       "General"} _
                       (SUBJECT_CODE.IndexOf(pvs_Product.ToUpper.Substring(5, 1))), _
                "WebUpdateFile", "10011111"))

            'Xamproのバージョンチェック
            Dim str_DstPath As String = pvs_DstPath & _
                "\Xam" & pvs_Product.Substring(3, 3) & "_S.exe"
            ' A missing main executable counts as not installed whether or not version checking is
            ' on.
            If My.Computer.FileSystem.FileExists(str_DstPath) Then
                If pvb_IsVerCheck Then
                    Dim fvi As FileVersionInfo = _
                        FileVersionInfo.GetVersionInfo(str_DstPath)
                    ' ProductVersion is not padded the way the ini values are. With fewer than
                    ' four parts, indexing throws and the user sees the settings-file error.
                    Dim strary_DstVer() As String = _
                        Split(fvi.ProductVersion, ".", 4, CompareMethod.Text)
                    pvl_DstXamProgramVer = _
                        Long.Parse(strary_DstVer(0)) * 1000000000000000 + _
                        Long.Parse(strary_DstVer(1)) * 10000000000 + _
                        Long.Parse(strary_DstVer(2)) * 100000 + _
                        Long.Parse(strary_DstVer(3))
                    ' Equal versions pass; only a strictly newer installed program stops the
                    ' update.
                    If pvl_SrcXamProgramVer < pvl_DstXamProgramVer Then
                        bln_DstIsNewVer = True
                        Exit Try
                    End If
                End If
            Else
                bln_NotExistInstalledXam = True
                Exit Try
            End If
            'WebUpdateのバージョンチェック
            str_DstPath = pvs_DstPath & _
                "\WebUpdate" & pvs_Product.Substring(5, 1) & ".exe"
            If My.Computer.FileSystem.FileExists(str_DstPath) Then
                If pvb_IsVerCheck Then
                    Dim fvi As FileVersionInfo = _
                        FileVersionInfo.GetVersionInfo(str_DstPath)
                    Dim strary_DstVer() As String = _
                        Split(fvi.ProductVersion, ".", 4, CompareMethod.Text)
                    pvl_DstWebUpdateVer = _
                        Long.Parse(strary_DstVer(0)) * 1000000000000000 + _
                        Long.Parse(strary_DstVer(1)) * 10000000000 + _
                        Long.Parse(strary_DstVer(2)) * 100000 + _
                        Long.Parse(strary_DstVer(3))
                    If pvl_SrcWebUpdateVer < pvl_DstWebUpdateVer Then
                        bln_DstIsNewVer = True
                        Exit Try
                    End If
                End If
                'WebUpdateが実行できればOK
                pvs_BootProgram = str_DstPath
            Else
                bln_NotExistInstalledXam = True
                Exit Try
            End If

        Catch ex As Exception
            'エラーがあった場合の処理
            bln_err = True
        End Try

        ' Precedence: settings errors first, then missing installation, then a newer installed
        ' version.
        If bln_err Then
            MessageBox.Show("設定ファイルに問題があります。" & vbCrLf & _
                "アップデートを終了します。", Application.ProductName, _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        ElseIf bln_NotExistInstalledXam Then
            MessageBox.Show("イグザムがインストールされていません。" & vbCrLf & _
                "アップデートを終了します。", Application.ProductName, _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        ElseIf bln_DstIsNewVer Then
            MessageBox.Show("コピー先のプログラムのほうが新しいバージョンです。" & vbCrLf & _
                "アップデートを終了します。", Application.ProductName, _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        Else
            ' OK is the default button. Cancel clears the boot program so that closing starts
            ' nothing.
            If DialogResult.Cancel = MessageBox.Show( _
                "アップデートを実行します。よろしいですか？", Application.ProductName, _
                MessageBoxButtons.OKCancel, MessageBoxIcon.Information, _
                MessageBoxDefaultButton.Button1) Then
                pvs_BootProgram = ""
                Application.Exit()
            Else
                Try
                    ' The folders are copied in order: install, template, database. A failure
                    ' partway leaves the folders already copied overwritten, shows the failure
                    ' message and drops the relaunch.
                    DirectoryCopy(pvs_SrcPath, pvs_DstPath)
                    DirectoryCopy(pvs_SrcPathTMPL, pvs_DstPathTMPL)
                    DirectoryCopy(pvs_SrcPathDB, pvs_DstPathDB)
                    MessageBox.Show("プログラムのアップデートが完了しました。" & vbCrLf & _
                        "データのアップデートがある場合はまだ完了していません。" & vbCrLf & _
                        "もう一度Webアップデートをご確認ください。", Application.ProductName, _
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("アップデートに失敗しました。", Application.ProductName, _
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    pvs_BootProgram = ""
                End Try
                ' Reached after both success and failure. On success pvs_BootProgram is still set,
                ' so closing relaunches WebUpdate.
                Application.Exit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recursively copies every file of sSrcPath into sDstPath, creating missing folders and
    ''' overwriting existing files. Files that exist only in the destination are left untouched.
    ''' </summary>
    Private Sub DirectoryCopy(ByVal sSrcPath As String, ByVal sDstPath As String)
        ' diInstallDir is the installation folder, also in recursive calls and for the template and
        ' database folders, so every folder this creates takes its attributes rather than those of
        ' its source.
        Dim diInstallDir As New DirectoryInfo(pvs_DstPath)
        Dim diCopyFrom As New DirectoryInfo(sSrcPath)
        Dim diCopyTarget As New DirectoryInfo(sDstPath)
        '移動先が存在しなかったらフォルダを作成
        If Not diCopyTarget.Exists Then
            diCopyTarget.Create()
            ' Mono keeps the state read by Exists until Refresh; setting Attributes needs the new folder.
            diCopyTarget.Refresh()
            diCopyTarget.Attributes = diInstallDir.Attributes
        End If
        'コピー元内の全てのファイルを移動先にコピー（上書き許可）
        For Each fiCopyFrom As FileInfo In diCopyFrom.GetFiles()
            fiCopyFrom.CopyTo(diCopyTarget.FullName + "\" + fiCopyFrom.Name, True)
        Next
        'コピー元内の全てのフォルダをコピー先に再帰呼出し
        For Each diNextCopy As DirectoryInfo In diCopyFrom.GetDirectories()
            ' The destination subfolder path is built under the target's full path and is created
            ' when the recursive call finds it missing.
            DirectoryCopy(diNextCopy.FullName, diCopyTarget.FullName + "\" + diNextCopy.Name)
        Next
    End Sub

End Class
