''' <summary>
''' Holds the constants, paths and flags that the program's forms and routines share through module
''' scope. pb_sResult carries a dialog's answer back to its caller: frmOverwrite writes a MODE_
''' value or RESULT_CANCEL into it. SeparatorToAppend returns the text needed to join a folder path
''' to a file name.
''' </summary>
Module mdlCommon

	Public Const MY_TITLE As String = "Xamアップデート"
	Public Const RESULT_OK As String = "OK"
	Public Const RESULT_CANCEL As String = "CANCEL"
	Public Const RESULT_ERROR As String = "ERROR"
	Public Const RESULT_COMPLETE As String = "COMPLETE"
	Public Const PROJECT_NAME As String = "Xam"
	Public Const DB_PASSWD As String = "YOUR_DB_PASSWORD"
	Public Const REBUILDDB_TOOL As String = "RebuildDB.exe"
	Public Const REBUILDDB_TOOL2 As String = "RebuildDB2.exe"
	''' <summary>
	''' Each mode is paired with an EVER variant, and frmOverwrite picks between them with its
	''' checkbox.
	''' </summary>
	Public Const MODE_OVERWRITE As String = "OVERWRITE"
	Public Const MODE_OVERWRITEEVER As String = "OVERWRITEEVER"
	Public Const MODE_BACKUP As String = "BACKUP"
	Public Const MODE_BACKUPEVER As String = "BACKUPEVER"
	Public Const MODE_SKIP As String = "SKIP"
	Public Const MODE_SKIPEVER As String = "SKIPEVER"
	Public Const SAVE_PASSWORD As String = "YOUR_ZIP_PASSWORD" '暗号化パスワード
	Public Const SYSTEM_DLLNAME As String = "DotNetZip.dll"

	Public SAVE_ZIPNAME As String = "" 'アップデートファイル名
	Public MYSUBJECT_CD As String = ""
	Public MYSUBJECT_NAME As String = ""
	Public MYSUBJECT_NAMEJ As String = ""
	Public MYPRODUCT_VER As String = "" 'このプログラムのバージョン
	Public MYPRODUCT_YEAR As String = "" 'プログラムの配布年

	Public DATADIR_PATH As String = ""
	Public TEMPDIR_PATH As String = ""
	Public DBDIR_PATH As String = ""
	Public PGDIR_PATH As String = "" 'このプログラムの配置フォルダ

	Public bUpdateOwn As Boolean = False

	''' <summary>
	''' Each frmOverwrite button overwrites this, so read it after the dialog closes and before
	''' showing it again.
	''' </summary>
	Public pb_sResult As String = ""

	''' <summary>
	''' フォルダ名の末尾に'\'をつける
	''' </summary>
	''' <param name="sDir">フォルダ名</param>
	''' <returns>末尾につける区切り文字（不要な場合は空文字）</returns>
	Public Function SeparatorToAppend(sDir As String) As String
		' An empty path keeps this value, so "" returns "" and not a lone separator.
		Dim sSep As String = ""

		'末尾が'\'でない場合
		If 0 < sDir.Length AndAlso Right(sDir, 1) <> System.IO.Path.DirectorySeparatorChar Then
			sSep = System.IO.Path.DirectorySeparatorChar
		End If
		Return sSep
	End Function
End Module
