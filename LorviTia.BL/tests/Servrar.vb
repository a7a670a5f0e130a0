Imports System.Diagnostics
Imports System.IO
Imports System.ServiceModel
Imports System.Text
Imports System.Threading
Imports LorviTia.BL.LogService

' The servers the export talks to, started for the export tests and stopped after them: the FTP
' server (Debian's pyftpdlib on this machine, port 21, as the FTP client takes no port), uploading
' into FtpMapp and logging its commands, and the log stand-in hosted in this process at the
' address of the client endpoint in App.config.
Public Class Servrar
    Implements IDisposable

    Public ReadOnly FtpMapp As String = Path.Combine(Path.GetTempPath(), "ftp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly ftpLogg As New StringBuilder
    Private ftp As Process
    Private logg As ServiceHost

    Public Sub New()
        Directory.CreateDirectory(FtpMapp)
        StartaFtp()
        StartaLogg()
    End Sub

    Public ReadOnly Property FtpKommandon As String
        Get
            SyncLock ftpLogg
                Return ftpLogg.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub StartaFtp()
        Dim startad As New ManualResetEventSlim
        ftp = New Process With {.StartInfo = New ProcessStartInfo("/usr/bin/python3",
            "-m pyftpdlib -i localhost -p 21 -w -u user -P pass -d """ & FtpMapp & """") With {.UseShellExecute = False, .RedirectStandardError = True}}
        AddHandler ftp.ErrorDataReceived,
            Sub(s, e)
                SyncLock ftpLogg
                    ftpLogg.AppendLine(e.Data)
                End SyncLock
                If e.Data Is Nothing OrElse e.Data.Contains(">>> starting FTP server") Then startad.Set()
            End Sub
        ftp.Start()
        ftp.BeginErrorReadLine()
        If Not startad.Wait(TimeSpan.FromSeconds(30)) OrElse ftp.HasExited Then
            Throw New InvalidOperationException("The FTP server did not start on port 21:" & vbLf & FtpKommandon)
        End If
    End Sub

    Public Sub StoppaFtp()
        ftp.Kill()
        ftp.WaitForExit(10000)
        ftp.Dispose()
    End Sub

    Public Sub StartaLogg()
        logg = New ServiceHost(GetType(LogServer.LogRecorder), New LogServiceClient().Endpoint.Address.Uri)
        logg.AddServiceEndpoint(GetType(ILogService), New BasicHttpBinding(), "")
        logg.Open()
    End Sub

    Public Sub StoppaLogg()
        logg.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StoppaLogg()
        StoppaFtp()
        Directory.Delete(FtpMapp, True)
    End Sub
End Class
