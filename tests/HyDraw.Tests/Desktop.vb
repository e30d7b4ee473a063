Imports System.IO

' The tests share one X display and one Mono registry: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a program under Mono on the X display of the run (DISPLAY, Xvfb in .ci/run) and works its windows
''' from outside with xdotool, as a person would: window names seen, buttons clicked, message boxes answered.
''' </summary>
Public Module Desktop

    Public Function Xdo(args As String) As String
        Dim psi As New ProcessStartInfo("xdotool", args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p As Process = Process.Start(psi)
            Dim text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    Public Function WindowNames() As List(Of String)
        Return Xdo("search --onlyvisible --name """" getwindowname %@").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    ''' <summary>Clicks the first window (a button) whose name is exactly this text.</summary>
    Public Function Click(name As String) As Boolean
        Dim ids = Xdo("search --onlyvisible --name ""^" & name & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If ids.Length = 0 Then Return False
        Xdo("mousemove --window " & ids(0) & " 5 5 click 1")
        Return True
    End Function

    ''' <summary>Waits until a window of this name shows.</summary>
    Public Function WaitFor(name As String, Optional seconds As Integer = 30) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Date.Now < deadline
            If WindowNames().Contains(name) Then Return True
            Threading.Thread.Sleep(500)
        End While
        Return False
    End Function

    ''' <summary>Runs work in this process, answering with Return each message box of this title that it shows; returns how many.</summary>
    Public Function AnsweringBoxes(title As String, work As Action) As Integer
        If Environment.GetEnvironmentVariable("DISPLAY") Is Nothing Then Environment.SetEnvironmentVariable("DISPLAY", ":99")
        Dim boxes As New HashSet(Of String), done As Boolean = False
        Dim answer As New Threading.Thread(Sub()
                                               While Not done
                                                   For Each id In Xdo("search --onlyvisible --name ""^" & title & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                                                       If boxes.Add(id) Then Xdo("key --window " & id & " Return")
                                                   Next
                                                   Threading.Thread.Sleep(300)
                                               End While
                                           End Sub)
        answer.Start()
        Try
            work()
        Finally
            Threading.Thread.Sleep(1000)
            done = True
            answer.Join()
        End Try
        Return boxes.Count
    End Function

    ''' <summary>Every program started, so that a test's end can close what a failure left open.</summary>
    Public ReadOnly Started As New List(Of Process)

    ''' <summary>Clicks the button again until a window of the other name shows (a window may not take the first click).</summary>
    Public Function ClickUntil(button As String, shows As String, Optional seconds As Integer = 30) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Date.Now < deadline
            Click(button)
            If WaitFor(shows, 2) Then Return True
        End While
        Return False
    End Function

    Public Function StartMono(exe As String, Optional args As String = "") As Process
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        psi.UseShellExecute = False
        psi.WorkingDirectory = Path.GetDirectoryName(exe)
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Started.Add(Process.Start(psi))
        Return Started.Last()
    End Function

    ''' <summary>
    ''' Waits for the program to end, answering each message box with OK; returns every window name seen.
    ''' Where whenSeen names a window, clickThen is clicked once that window shows.
    ''' </summary>
    Public Function RunToEnd(p As Process, Optional whenSeen As String = Nothing, Optional clickThen As String = Nothing,
                             Optional seconds As Integer = 60) As List(Of String)
        Dim seen As New List(Of String)
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Not p.HasExited AndAlso Date.Now < deadline
            Threading.Thread.Sleep(700)
            Dim names = WindowNames()
            seen.AddRange(names.Where(Function(n) Not seen.Contains(n)))
            If names.Contains("OK") Then
                Click("OK")
            ElseIf whenSeen IsNot Nothing AndAlso names.Contains(whenSeen) Then
                Click(clickThen)
            End If
        End While
        If Not p.HasExited Then p.Kill()
        Return seen
    End Function

End Module
