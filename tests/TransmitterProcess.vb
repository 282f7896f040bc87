''' <summary>
''' Starts the transmitter stand-in on a fresh socket path, with REG=VALUE settings, and stops it
''' when disposed. Port is the path that SF82 takes as its port name.
''' </summary>
Public Class TransmitterProcess
    Implements IDisposable

    Public ReadOnly Port As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".sock")
    Private ReadOnly Process As Process

    Public Sub New(ParamArray Settings As String())
        Dim Start As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        Start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "Transmitter.dll"))
        Start.ArgumentList.Add(Port)
        For Each Setting In Settings
            Start.ArgumentList.Add(Setting)
        Next
        Process = Process.Start(Start)
        ' The stand-in says it listens once it does.
        Process.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Kill()
        Process.Dispose()
        File.Delete(Port)
    End Sub
End Class
