' Test helper: shows frmMain in a process whose command line carries the package, the subject
' letter, the version and the year, as the product's web updater starts it.
Module Host
    <STAThread>
    Sub Main()
        System.Windows.Forms.Application.Run(New XamUpdate.frmMain)
    End Sub
End Module
