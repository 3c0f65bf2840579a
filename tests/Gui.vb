Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' A folder of its own for one test: Mono's registry (HKLM and HKCU), the installed stand-in
''' product, and the folders the program runs from.
''' </summary>
Friend Class Sandbox
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "xamtest-" & Guid.NewGuid().ToString("N"))

    Public ReadOnly Property Product As String
        Get
            Return Path.Combine(Dir, "product")
        End Get
    End Property

    Public ReadOnly Property Install As String
        Get
            Return Path.Combine(Product, "Install")
        End Get
    End Property

    Private Shared Function FindRoot() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

    ''' <summary>Lays out the stand-in product with stubs/lay-out-product.sh, as the README does.</summary>
    Public Sub LayOutProduct(year As String, subject As String)
        Dim info As New ProcessStartInfo("bash", String.Join(" ", Path.Combine(Root, "stubs", "lay-out-product.sh"), Product, year, subject))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
        Using p As Process = Process.Start(info)
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Copies a build output folder of the repository into the sandbox.</summary>
    Public Function CopyProgram(buildDir As String, name As String) As String
        Dim target As String = Path.Combine(Dir, name)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(Path.Combine(Root, buildDir))
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        Return target
    End Function

    ''' <summary>A value of HKLM as Mono's registry keeps it, or Nothing.</summary>
    Public Function MachineValue(key As String, name As String) As String
        Dim values As String = Path.Combine(Dir, "registry", "LocalMachine", key.ToLower().Replace("\", "/"), "values.xml")
        If Not File.Exists(values) Then Return Nothing
        Dim value = XDocument.Load(values).Root.Elements("value").FirstOrDefault(Function(v) v.Attribute("name").Value = name)
        Return value?.Value
    End Function

    Public Sub SetMachineValue(key As String, name As String, value As String)
        Dim folder As String = Path.Combine(Dir, "registry", "LocalMachine", key.ToLower().Replace("\", "/"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "values.xml"),
            New XElement("values", New XElement("value", New XAttribute("name", name), New XAttribute("type", "string"), value)).ToString())
    End Sub

    ''' <summary>The stand-in programs that were started, as "name arguments" lines.</summary>
    Public Function Started() As String()
        Dim log As String = Path.Combine(Install, "started.log")
        Return If(File.Exists(log), File.ReadAllLines(log), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' A program started under Mono as its user starts it, with MONO_IOMAP=all and the sandbox's
''' registry and home. Mono's trace of MessageBox.Show tells which message it shows, and xdotool
''' answers its windows from the keyboard.
''' </summary>
Friend Class GuiRun
    Implements IDisposable

    Private Shared ReadOnly ShowCall As New Regex("ENTER: System\.Windows\.Forms\.MessageBox:Show \([^)]*\)\(\[STRING:[^:]*:(.*?)\], \[STRING:", RegexOptions.Singleline)
    Private ReadOnly proc As Process
    Private ReadOnly trace As New StringBuilder
    Private shown As Integer

    Public Sub New(sandbox As Sandbox, exe As String, arguments As String)
        Dim info As New ProcessStartInfo("mono", "--trace=M:System.Windows.Forms.MessageBox:Show """ & exe & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.StandardOutputEncoding = Encoding.UTF8
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(sandbox.Dir, "registry")
        info.EnvironmentVariables("HOME") = Path.Combine(sandbox.Dir, "home")
        proc = New Process With {.StartInfo = info}
        AddHandler proc.OutputDataReceived,
            Sub(sender, e)
                SyncLock trace
                    trace.Append(e.Data).Append(vbLf)
                End SyncLock
            End Sub
        proc.Start()
        proc.BeginOutputReadLine()
        proc.BeginErrorReadLine()
    End Sub

    ''' <summary>Waits for the next message box and returns its text, lines joined by vbLf.</summary>
    Public Function NextMessage() As String
        Dim deadline As Date = Date.Now.AddSeconds(40)
        Do
            Dim calls As MatchCollection
            SyncLock trace
                calls = ShowCall.Matches(trace.ToString())
            End SyncLock
            If shown < calls.Count Then
                shown += 1
                Return calls(shown - 1).Groups(1).Value
            End If
            If Date.Now > deadline Then Throw New TimeoutException("no message box; trace: " & trace.ToString())
            Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>Checks that the next message box says what is expected, then answers it.</summary>
    Public Sub Answer(expected As String, ParamArray keys As String())
        Assert.Equal(expected.Replace(vbCrLf, vbLf), NextMessage())
        Act(Function(w) w.Item3, Sub(id) PressKeys(id, keys))
    End Sub

    ''' <summary>Presses keys in the form whose title is given.</summary>
    Public Sub Press(title As String, ParamArray keys As String())
        Act(Function(w) w.Item2 = title AndAlso Not w.Item3, Sub(id) PressKeys(id, keys))
    End Sub

    ''' <summary>Clicks the form whose title is given, at a point given as fractions of its size.</summary>
    Public Sub Click(title As String, x As Double, y As Double)
        Act(Function(w) w.Item2 = title AndAlso Not w.Item3,
            Sub(id)
                Dim size = Xdotool("getwindowgeometry --shell " & id).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(l) l.Split("="c)).ToDictionary(Function(kv) kv(0), Function(kv) Integer.Parse(kv(1)))
                Xdotool(String.Format("mousemove --window {0} {1} {2} click 1", id, CInt(size("WIDTH") * x), CInt(size("HEIGHT") * y)))
            End Sub)
    End Sub

    Private Shared Sub PressKeys(id As Long, keys As String())
        Xdotool("windowfocus " & id)
        Thread.Sleep(200)
        Xdotool("key --delay 150 " & String.Join(" ", keys))
    End Sub

    ''' <summary>Acts on the newest visible window that fits, then gives it a moment to close.</summary>
    Private Sub Act(target As Func(Of Tuple(Of Long, String, Boolean), Boolean), action As Action(Of Long))
        Dim deadline As Date = Date.Now.AddSeconds(20)
        Do
            Dim found = Windows().Where(target).OrderBy(Function(w) w.Item1).LastOrDefault()
            If found IsNot Nothing Then
                Thread.Sleep(500)
                action(found.Item1)
                Dim gone As Date = Date.Now.AddSeconds(3)
                Do While Date.Now < gone AndAlso Windows().Any(Function(w) w.Item1 = found.Item1)
                    Thread.Sleep(200)
                Loop
                Return
            End If
            If Date.Now > deadline Then Throw New TimeoutException("no window to answer")
            Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>The visible windows of the program: id, title, and whether it is a message box.</summary>
    Private Shared Function Windows() As IEnumerable(Of Tuple(Of Long, String, Boolean))
        Return Xdotool("search --onlyvisible --name Xam").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(id) Tuple.Create(Long.Parse(id), Xdotool("getwindowname " & id).TrimEnd(),
                Tool("xprop", "-id " & id & " _NET_WM_STATE").Contains("SKIP_TASKBAR"))).ToList()
    End Function

    Private Shared Function Xdotool(arguments As String) As String
        Return Tool("xdotool", arguments)
    End Function

    Private Shared Function Tool(name As String, arguments As String) As String
        Dim info As New ProcessStartInfo(name, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.StandardOutputEncoding = Encoding.UTF8
        Using p As Process = Process.Start(info)
            Dim text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>Waits for the program to end by itself.</summary>
    Public Sub WaitForExit()
        Assert.True(proc.WaitForExit(30000), "the program did not end")
        proc.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not proc.HasExited Then proc.Kill()
        proc.WaitForExit()
        proc.Dispose()
    End Sub
End Class
