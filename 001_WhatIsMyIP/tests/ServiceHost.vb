Imports System.Diagnostics
Imports System.IO
Imports System.Net

''' <summary>
''' Runs 001_WhatIsMyIP/start.sh for the tests and stops it with SIGTERM, so that the script's
''' trap stops nginx and fastcgi-mono-server4 too.
''' </summary>
Public Class ServiceHost
    Implements IDisposable

    ''' <summary>
    ''' The constructor polls this address until start.sh's stack answers it.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:8001/AddressInfoSRVC.asmx"
    Private ReadOnly script As Process

    Public Sub New()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' This walks up from the test output directory until some ancestor holds
        ' 001_WhatIsMyIP/start.sh. TrimEnd is needed so that GetDirectoryName drops the last
        ' segment rather than only a trailing slash.
        Do Until File.Exists(Path.Combine(dir, "001_WhatIsMyIP", "start.sh"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        ' Without the shell, bash is the direct child, so script.Id is the pid that Dispose
        ' signals.
        script = Process.Start(New ProcessStartInfo("bash", Path.Combine(dir, "001_WhatIsMyIP", "start.sh")) With {.UseShellExecute = False})
        Dim deadline As Date = Date.Now.AddSeconds(60)
        ' The loop retries every 500 ms while requests fail. Once 60 seconds pass, the When filter
        ' is false and the WebException escapes, so the fixture fails to start.
        Do
            Try
                Using client As New WebClient()
                    client.DownloadString(Url & "/GetAddress")
                End Using
                Exit Do
            Catch ex As WebException When Date.Now < deadline
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The first wait is for the kill command itself. Then the bash script gets up to 30
        ' seconds to run its trap and exit.
        Process.Start("kill", "-TERM " & script.Id).WaitForExit()
        script.WaitForExit(30000)
    End Sub
End Class
