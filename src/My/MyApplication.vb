Namespace My

    Partial Friend Class MyApplication

        ' Under Mono, libgdiplus opens and closes an X connection of its own when System.Drawing starts, and an
        ' X server that resets once its last client has gone may then drop the connection that Windows Forms
        ' opens next ("Could not open display"); Run with IsSingleInstance made that happen in about one start
        ' in five. Reading MouseButtons goes straight to Windows Forms' platform layer, which opens its display
        ' and keeps it open before anything of System.Drawing starts.
        Shared Sub New()
            Dim buttons As Integer = SystemInformation.MouseButtons
        End Sub

    End Class

End Namespace
