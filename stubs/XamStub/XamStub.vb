' Stand-in for the installed product's programs that the updater reads and starts: Xam<yy><S>_S.exe,
' WebUpdate<S>.exe and caclsmdb.exe are copies of this program under those names. It carries the
' four-part version 2.0.0.0 and appends the name it was started under and its arguments as one line
' to started.log beside it.
Imports System.IO

Module XamStub
    Sub Main(args As String())
        Dim exePath As String = System.Reflection.Assembly.GetEntryAssembly().Location
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(exePath), "started.log"),
                           Path.GetFileName(exePath) & " " & String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
