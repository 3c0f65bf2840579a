' Shows a prompt asking how to handle a file and passes the choice back through the shared
' pb_sResult. The constructor removes Close from the window menu, and FormClosing cancels every
' close until a button handler sets bFinished, so the form can only be closed with one of its four
' buttons. Load shows sMessage and toggles the wait cursor, and each button toggles it back before
' closing.
Imports System.Runtime.InteropServices

Public Class frmOverwrite
    ''' <summary>
    ''' Set only by the button handlers; FormClosing reads it to decide whether the close may go
    ''' ahead.
    ''' </summary>
    Private bFinished As Boolean = False
    <DllImport("USER32.DLL")> Private Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Integer) As IntPtr
    End Function
    <DllImport("USER32.DLL")> Private Shared Function RemoveMenu(ByVal hMenu As IntPtr, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer
    End Function
    Private Shared SC_CLOSE As Integer = &HF060
    Private Shared MF_BYCOMMAND As Integer = &H0
    ''' <summary>
    ''' Set this before the form loads, because Load copies it into lblMessage only once.
    ''' </summary>
    Public sMessage As String = ""
    Public Sub New()
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        ' システムメニューからクローズの項目を消す
        RemoveMenu(GetSystemMenu(Me.Handle, 0), SC_CLOSE, MF_BYCOMMAND)
    End Sub

    ''' <summary>
    ''' Blocks Alt+F4 and any other close until a button has run, so pb_sResult is always written by
    ''' this form before it closes.
    ''' </summary>
    Private Sub frmOverwrite_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If bFinished Then
            e.Cancel = False
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub frmOverwrite_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = MY_TITLE & " " & Me.Text
        lblMessage.Text = sMessage

        'マウスポインタを砂時計に
        Application.UseWaitCursor = (Not Application.UseWaitCursor)
    End Sub

    Private Sub btnOverwrite_Click(sender As Object, e As EventArgs) Handles btnOverwrite.Click
        ' This second toggle undoes the one in Load, so the cursor returns to its earlier state.
        Application.UseWaitCursor = (Not Application.UseWaitCursor)

        ' Ticking chkEver selects the EVER variant, so a ticked box gives MODE_OVERWRITEEVER.
        pb_sResult = If(chkEver.Checked, MODE_OVERWRITEEVER, MODE_OVERWRITE)
        ' This must be set before Me.Close, or FormClosing would cancel the close.
        bFinished = True
        Me.Close()
    End Sub

    Private Sub btnBackup_Click(sender As Object, e As EventArgs) Handles btnBackup.Click
        Application.UseWaitCursor = (Not Application.UseWaitCursor)

        pb_sResult = If(chkEver.Checked, MODE_BACKUPEVER, MODE_BACKUP)
        bFinished = True
        Me.Close()
    End Sub

    Private Sub btnSkip_Click(sender As Object, e As EventArgs) Handles btnSkip.Click
        Application.UseWaitCursor = (Not Application.UseWaitCursor)

        pb_sResult = If(chkEver.Checked, MODE_SKIPEVER, MODE_SKIP)
        bFinished = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Application.UseWaitCursor = (Not Application.UseWaitCursor)

        ' Cancel ignores chkEver and has no EVER variant.
        pb_sResult = RESULT_CANCEL
        bFinished = True
        Me.Close()
    End Sub
End Class
