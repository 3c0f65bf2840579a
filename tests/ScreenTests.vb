Imports XamUpdate

''' <summary>frmConfirm1st in this process, and the path rule that the package routes rest on.</summary>
Public Class ScreenTests

    ''' <summary>
    ''' Close must leave the dialog visible; only btnOK ends and disposes it.
    ''' </summary>
    <Fact>
    Public Sub MessageDialogShowsTheCallersTextAndClosesOnlyOnOk()
        Using dialog As New frmConfirm1st
            dialog.sResult = "アップデート状況" & vbCrLf & "二行目"
            dialog.Show()
            Assert.Equal(dialog.sResult, dialog.txtMessage.Text)
            dialog.Close()
            Assert.True(dialog.Visible)
            dialog.btnOK.PerformClick()
            Assert.True(dialog.IsDisposed)
        End Using
    End Sub

    ''' <summary>
    ''' "/data" gets the separator; "/data/" and an empty folder get nothing.
    ''' </summary>
    <Fact>
    Public Sub SeparatorIsAppendedOnlyToANonEmptyFolderWithoutOne()
        Assert.Equal(Path.DirectorySeparatorChar.ToString(), SeparatorToAppend("/data"))
        Assert.Equal("", SeparatorToAppend("/data/"))
        Assert.Equal("", SeparatorToAppend(""))
    End Sub

End Class
