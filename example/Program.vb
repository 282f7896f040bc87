' The host's part: a host program loads ExtDLL2 and calls SF82, here once to probe a transmitter and
' once to read a few of its parameters as XML.
'   dotnet run --project example -- <port> [node]
Module Program
    Sub Main(Args As String())
        Dim Node As Byte = If(Args.Length > 1, CByte(Args(1)), 1)
        Dim Device As New ExtDLL2.SF82
        Console.WriteLine(Device.DeviceExists(Node, Args(0), 9600, 1000, 2, 100))
        Console.WriteLine(Device.GetParameters(Node, Args(0), 9600, 1000, 2, 100, {"id", "serial number", "firmware", "dp", "temperature", "status"}))
    End Sub
End Module
