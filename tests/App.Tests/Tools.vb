Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers for the test classes. They start external processes (python3, mono, xdotool) and poll
''' with sleeps. Because the assembly attribute above turns off parallel test runs, only one test at
''' a time starts App.exe, so the searches by window title see the windows of a single instance.
''' </summary>
Module Tools
    Public Function NewFolder() As String
        ' The GUID in "N" format (32 hex digits, no dashes) gives each call a fresh, empty folder
        ' under the temp path; nothing here deletes these folders afterwards.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "app-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Public Function Built(ByVal name As String) As String
        ' Resolves a file that sits next to the test assembly, such as App.exe or
        ' HI.StartUp.X64.exe.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    Public Function Sha256(ByVal file As String) As String
        Using sha As HashAlgorithm = System.Security.Cryptography.SHA256.Create()
            ' Gives 64 lowercase hex characters with no separators, the same form the tests write
            ' into the hash fields of list.info and folders.txt.
            Return BitConverter.ToString(sha.ComputeHash(IO.File.ReadAllBytes(file))).Replace("-", "").ToLower()
        End Using
    End Function

    Public Function FreePort() As Integer
        ' Port 0 makes the OS choose an unused loopback port. Stopping the listener afterwards
        ' releases that port so the caller can bind to it.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>A static HTTP server on 127.0.0.1 over the folder; the caller kills it.</summary>
    Public Function ServeFolder(ByVal folder As String, ByRef port As Integer) As Process
        port = FreePort()
        ' The folder is quoted so that a path with spaces reaches python3 as one argument.
        Dim server As Process = Process.Start(New ProcessStartInfo("python3", "-m http.server " & port & " --bind 127.0.0.1 --directory """ & folder & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Polls up to 100 times, 100 ms apart (about 10 seconds). A successful connect shows the
        ' server is listening; a refused connect raises SocketException and the loop waits again.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Return server
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException("the HTTP server did not start")
    End Function

    Private Function WindowShown(ByVal name As String) As Boolean
        ' The title pattern is anchored with ^ and $, so only a window titled exactly name
        ' matches. Any window id printed by xdotool means such a window is visible.
        Dim search As Process = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ""^" & name & "$""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Standard output is read to the end before WaitForExit, which avoids a stall when
        ' xdotool's output fills the pipe.
        Dim found As String = search.StandardOutput.ReadToEnd()
        search.WaitForExit()
        Return found.Trim() <> ""
    End Function

    ''' <summary>
    ''' Runs App.exe under Mono with HOME set, pressing Return on each of its message boxes;
    ''' with quit, also on its Quit button once the Run button shows. Returns the message boxes.
    ''' </summary>
    Public Function RunApp(ByVal home As String, ByVal work As String, Optional ByVal quit As Boolean = False) As Integer
        ' The working directory matters because WaitForLog looks for HI.StartUp.log there.
        Dim info As New ProcessStartInfo("mono", """" & Built("App.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = work}
        ' The tests build dpc.txt, dpc.ini and the download folders under this HOME, so each run
        ' sees only its own files.
        info.EnvironmentVariables("HOME") = home
        Dim messages As Integer = 0
        Using app As Process = Process.Start(info)
            ' Up to 240 rounds, each waiting at least 500 ms, before the app counts as hung.
            For i As Integer = 1 To 240
                If app.WaitForExit(500) Then Return messages
                Dim message As Boolean = WindowShown("App")
                ' A window titled "App" is treated as a message box, dismissed with Return and
                ' counted. A window titled "Run" only gets Return when quit is set, and it is not
                ' counted; that is why the quit test expects 0.
                If message Or (quit And WindowShown("Run")) Then
                    Process.Start(New ProcessStartInfo("xdotool", "key Return") With {.UseShellExecute = False}).WaitForExit()
                    If message Then messages += 1
                    ' The pause gives the dismissed box time to close, so the next search does not
                    ' count it a second time.
                    Thread.Sleep(500)
                End If
            Next
            ' The app is killed before the exception is thrown, so it does not outlive the test.
            app.Kill()
        End Using
        Throw New TimeoutException("App.exe did not end")
    End Function

    Public Function WaitForLog(ByVal work As String) As String
        Dim log As String = Path.Combine(work, "HI.StartUp.log")
        ' Waits up to 50 × 100 ms for the log to appear. The extra 200 ms then lets its writing
        ' finish. Nothing is returned when no log appeared, which the tests read as "HI.StartUp
        ' did not run".
        For i As Integer = 1 To 50
            If File.Exists(log) Then Exit For
            Thread.Sleep(100)
        Next
        Thread.Sleep(200)
        Return If(File.Exists(log), File.ReadAllText(log).Trim(), Nothing)
    End Function
End Module
