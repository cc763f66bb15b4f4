Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>The LCA service stand-in on the port that SeltaDex.ini names, for user alice with password secret.</summary>
Public Class ServiceFixture
    Implements IDisposable
    Private ReadOnly _process As Process
    ''' <summary>
    ''' Lines arrive on a reader thread through OutputDataReceived, so every read and write of the
    ''' list is done under SyncLock on it.
    ''' </summary>
    Private ReadOnly _log As New List(Of String)

    Public Sub New()
        ' Set before the process starts, so the child inherits a configuration folder of its own.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Host.NewFolder())
        Dim info As New ProcessStartInfo("mono", "LcaService.exe 8471 alice secret 2") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardOutput = True}
        _process = Process.Start(info)
        ' The handler is attached before BeginOutputReadLine, so no early line is missed.
        AddHandler _process.OutputDataReceived, Sub(sender, e)
                                                     SyncLock _log
                                                         If e.Data IsNot Nothing Then _log.Add(e.Data)
                                                     End SyncLock
                                                 End Sub
        _process.BeginOutputReadLine()
        ' Polls for up to 50 × 100 ms, about 5 seconds, returning as soon as a TCP connection is
        ' accepted; once all tries are used the constructor ends anyway.
        For attempt = 1 To 50
            Try
                Using client As New TcpClient("127.0.0.1", 8471)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>What the service has printed so far.</summary>
    Public Function Lines() As List(Of String)
        SyncLock _log
            Return _log.ToList()
        End SyncLock
    End Function

    ''' <summary>The one line, after the skipped ones, that starts so, once the service has printed it.</summary>
    Public Function WaitForLine(skipped As Integer, start As String) As String
        For attempt = 1 To 50
            Dim found = Lines().Skip(skipped).Where(Function(line) line.StartsWith(start)).ToList()
            ' Single throws if more than one line after the skipped ones starts so.
            If found.Count > 0 Then Return found.Single()
            Threading.Thread.Sleep(100)
        Next
        ' Nothing is returned after about 5 seconds without a match.
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
    End Sub
End Class

''' <summary>Closes every failure dialog that opens while it lives, keeping their titles, as a user clicking OK.</summary>
Public Class DialogCloser
    Implements IDisposable
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, which includes the message loop that a modal
    ''' dialog runs, so it can close that dialog.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 100}
    Public ReadOnly Property Titles As New List(Of String)
    Public ReadOnly Property Links As New List(Of String)

    Public Sub New()
        AddHandler _timer.Tick, Sub()
                                    ' ToList copies the forms first, because Close changes
                                    ' OpenForms while the loop runs.
                                    For Each dialog In Application.OpenForms.OfType(Of frmFail).ToList()
                                        Titles.Add(dialog.Text)
                                        ' The dialog's link sits in a non-public field, so it is
                                        ' read by reflection.
                                        Links.Add(CStr(GetType(frmFail).GetField("_url", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)))
                                        dialog.Close()
                                    Next
                                End Sub
        _timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
