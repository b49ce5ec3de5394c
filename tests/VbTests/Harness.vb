Imports System.Data.SqlClient
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the VB parts' tests share: the SQL Server stand-in with company databases made from
''' database/company.sql, the web stand-ins, and a program run under Mono on a display of its own,
''' where every message box is answered with Enter, as a user would.
''' </summary>
Public Module Harness
    Public ReadOnly Root As String = FindRoot()
    Public ReadOnly SqlPort As Integer = FreePort()
    Public ReadOnly SqlServer As String = "127.0.0.1," & SqlPort
    Private ReadOnly SqlData As String = NewFolder()
    Private sqlStub As Process

    Public Class RunResult
        Public ExitCode As Integer
        Public Output As String
        Public Boxes As Integer
        Public WorkDir As String
    End Class

    Private Function FindRoot() As String
        Dim d = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(d, "ErpSuite.slnx"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function

    Public Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    Public Function NewFolder() As String
        Dim d = Path.Combine(Path.GetTempPath(), "erptest-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Public Function Exe(part As String, name As String) As String
        Return Path.Combine(Root, part, "src", "bin", "Debug", "net48", name & ".exe")
    End Function

    ''' <summary>Starts a stand-in from stubs/ and waits until its port answers; it ends with the test run.</summary>
    Public Function StartStub(folder As String, name As String, port As Integer, ParamArray args() As String) As Process
        Dim psi As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.ArgumentList.Add(Path.Combine(Root, "stubs", folder, "bin", "Debug", "net10.0", name & ".dll"))
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        Dim p = Process.Start(psi)
        p.BeginOutputReadLine() : p.BeginErrorReadLine()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not p.HasExited Then p.Kill()
        For i = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                    Return p
                End Using
            Catch ex As Net.Sockets.SocketException
                Thread.Sleep(200)
            End Try
        Next
        Throw New TimeoutException(name & " did not start")
    End Function

    ''' <summary>A new company database, loaded from database/company.sql through the stand-in.</summary>
    Public Function NewCompany() As String
        If sqlStub Is Nothing Then sqlStub = StartStub("sqlserver", "SqlServerStub", SqlPort, "--port", SqlPort, "--data", SqlData)
        Dim catalog = "Co" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim psi As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each a In {Path.Combine(Root, "stubs", "sqlserver", "bin", "Debug", "net10.0", "SqlServerStub.dll"), "--data", SqlData, "--load", catalog, Path.Combine(Root, "database", "company.sql")}
            psi.ArgumentList.Add(a)
        Next
        Using p = Process.Start(psi)
            Dim errors = p.StandardError.ReadToEndAsync()
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(errors.Result)
        End Using
        Return catalog
    End Function

    Public Function Query(catalog As String, sql As String) As DataTable
        Using con As New SqlConnection("Data Source=" & SqlServer & ";Initial Catalog=" & catalog & ";User ID=sa;Password=x")
            Dim t As New DataTable
            con.Open()
            t.Load(New SqlCommand(sql, con).ExecuteReader())
            Return t
        End Using
    End Function

    ''' <summary>
    ''' Runs a net48 program under Mono in its own working folder and its own Xvfb display, and
    ''' presses Enter whenever a window is up, until the program ends; lang sets its culture (LANG).
    ''' </summary>
    Public Function RunExe(exePath As String, arg As String, Optional workDir As String = Nothing, Optional lang As String = Nothing) As RunResult
        Dim r As New RunResult With {.WorkDir = If(workDir, NewFolder())}
        ' -noreset: else the server resets when its last client (xdotool) leaves, and a program starting then finds no display.
        Dim xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24 -nolisten tcp -noreset") With {.RedirectStandardOutput = True, .RedirectStandardError = True})
        xvfb.BeginErrorReadLine()
        Dim display = ":" & xvfb.StandardOutput.ReadLine().Trim()
        ' Xvfb's bare root window is listed too: a box is whatever shows beyond it.
        Dim idle = Xdo(display, "search", "--onlyvisible", "--name", ".*")
        Try
            Dim psi As New ProcessStartInfo("mono") With {.WorkingDirectory = r.WorkDir, .RedirectStandardOutput = True, .RedirectStandardError = True}
            psi.ArgumentList.Add(exePath)
            If arg IsNot Nothing Then psi.ArgumentList.Add(arg)
            psi.Environment("DISPLAY") = display
            If lang IsNot Nothing Then psi.Environment("LANG") = lang
            Using p = Process.Start(psi)
                Dim output = p.StandardOutput.ReadToEndAsync()
                Dim errors = p.StandardError.ReadToEndAsync()
                Dim deadline = DateTime.Now.AddSeconds(90)
                Do Until p.WaitForExit(300)
                    If DateTime.Now > deadline Then p.Kill() : Throw New TimeoutException(exePath & " " & arg)
                    Dim shown = Xdo(display, "search", "--onlyvisible", "--name", ".*")
                    If shown <> idle Then
                        Thread.Sleep(500)
                        Xdo(display, "key", "Return")
                        r.Boxes += 1
                        Do While Not p.WaitForExit(200) AndAlso Xdo(display, "search", "--onlyvisible", "--name", ".*") = shown AndAlso DateTime.Now < deadline
                        Loop
                    End If
                Loop
                r.ExitCode = p.ExitCode
                r.Output = output.Result & errors.Result
            End Using
        Finally
            xvfb.Kill()
        End Try
        Return r
    End Function

    Private Function Xdo(display As String, ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo("xdotool") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.Environment("DISPLAY") = display
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        Using p = Process.Start(psi)
            Dim s = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return s.Trim()
        End Using
    End Function
End Module
