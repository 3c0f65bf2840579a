' Shows the caller's message, assigned to sResult before showing, in a confirmation dialog that
' can be dismissed only through btnOK. The system-menu Close item is removed at construction, and
' FormClosing cancels every close until the OK handler sets bFinished.
Imports System.Runtime.InteropServices

Public Class frmConfirm1st
    Private bFinished As Boolean = False
    Public sResult As String = ""

    <DllImport("USER32.DLL")>
    Private Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Integer) As IntPtr
    End Function
    <DllImport("USER32.DLL")>
    Private Shared Function RemoveMenu(hMenu As IntPtr, nPosition As Integer, wFlags As Integer) As Integer
    End Function
    Private Shared SC_CLOSE As Integer = &HF060 'close ウィンドウを閉じる 
    Private Shared MF_BYCOMMAND As Integer = 0

    Public Sub New()
        InitializeComponent()
        ' Removing SC_CLOSE by command also disables the title-bar close button.
        RemoveMenu(GetSystemMenu(Me.Handle, 0), SC_CLOSE, MF_BYCOMMAND)
    End Sub

    Private Sub frmConfirm1st_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If bFinished = True Then
            e.Cancel = False
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub frmConfirm1st_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = MY_TITLE & " " & Me.Text
        ' The text is copied once at load, so later changes to sResult are not shown.
        txtMessage.Text = sResult
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        bFinished = True
        Me.Close()
    End Sub
End Class
