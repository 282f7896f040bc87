''' <summary>
''' A probe answers True only where a transmitter serves that node; a silent node or a port that
''' cannot be opened gives False.
''' </summary>
Public Class ProbeTests
    <Fact>
    Public Sub DeviceExistsFindsOnlyTheTransmitterOnItsNode()
        Dim Device As New SF82
        Using Line As New TransmitterProcess
            Assert.True(Device.DeviceExists(1, Line.Port, 9600, 300, 1, 50))
            Assert.False(Device.DeviceExists(2, Line.Port, 9600, 300, 1, 50))
        End Using
        Assert.False(Device.DeviceExists(1, Path.Combine(Path.GetTempPath(), "nothing-listens.sock"), 9600, 300, 1, 50))
    End Sub
End Class
