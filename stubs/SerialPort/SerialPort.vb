' Stand-in for System.IO.Ports' SerialPort, Parity and StopBits, with only the members that SF82 and
' the Modbus replacement call. These machines have no serial port, and a pseudo-terminal refuses the
' DTR and RTS control that SF82 sets, so the bytes go over a local Unix domain socket whose path is
' the port name. On Windows the build takes the real System.IO.Ports package instead.
Imports System.Net.Sockets

Namespace System.IO.Ports
    Public Enum Parity
        None = 0
    End Enum

    Public Enum StopBits
        One = 1
    End Enum

    Public Class SerialPort
        Implements IDisposable

        Private ReadOnly Path As String
        Private Line As Socket

        ''' <summary>Milliseconds a read waits for a byte; -1 waits for ever, as on a real port.</summary>
        Public Property ReadTimeout As Integer = -1
        Public Property WriteTimeout As Integer = -1
        Public Property RtsEnable As Boolean
        Public Property DtrEnable As Boolean

        ''' <summary>Baud, parity, data bits and stop bits mean nothing on a socket.</summary>
        Public Sub New(portName As String, baudRate As Integer, parity As Parity, dataBits As Integer, stopBits As StopBits)
            Path = portName
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return Line IsNot Nothing
            End Get
        End Property

        ''' <summary>Fails, as a missing port does, where nothing listens on the path.</summary>
        Public Sub Open()
            Dim Sock As New Socket(AddressFamily.Unix, SocketType.Stream, ProtocolType.Unspecified)
            Try
                Sock.Connect(New UnixDomainSocketEndPoint(Path))
            Catch ex As SocketException
                Sock.Dispose()
                Throw New IOException("The port '" & Path & "' does not exist.", ex)
            End Try
            Line = Sock
        End Sub

        Public Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            Line.Send(buffer, offset, count, SocketFlags.None)
        End Sub

        ''' <summary>Returns the bytes that have come, at least one, or throws TimeoutException.</summary>
        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            If Not Line.Poll(If(ReadTimeout < 0, -1, ReadTimeout * 1000), SelectMode.SelectRead) Then
                Throw New TimeoutException("The operation has timed out.")
            End If
            Dim Received As Integer = Line.Receive(buffer, offset, count, SocketFlags.None)
            If Received = 0 Then Throw New IOException("The other end of the line has gone.")
            Return Received
        End Function

        Public Sub DiscardInBuffer()
            Dim Waste(255) As Byte
            While Line.Available > 0
                Line.Receive(Waste)
            End While
        End Sub

        Public Sub Close()
            If Line IsNot Nothing Then Line.Dispose()
            Line = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class
End Namespace
