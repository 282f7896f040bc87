' Transmitter stand-in: a plain stand-in for the dew-point transmitter at the other end of the serial
' line, not the device. It listens on a Unix domain socket (the serial-port stand-in's port name),
' holds 65536 holding registers and answers Modbus RTU function codes 3, 6 and 16; nothing else of
' the device is here.
'   dotnet run --project stubs/Transmitter -- <socket path> [REG=VALUE ...]
Imports System.IO
Imports System.Net.Sockets
Imports Modbus.Device

Module Program
    ''' <summary>All 0 but register 0, the node address, and register 1, the device ID.</summary>
    ReadOnly Regs(65535) As UShort

    Sub Main(Args As String())
        Regs(0) = 1
        Regs(1) = 42341
        For Each Setting In Args.Skip(1)
            Dim Pair As String() = Setting.Split("="c)
            Regs(CInt(Pair(0))) = CUShort(Pair(1))
        Next
        File.Delete(Args(0))
        Using Listener As New Socket(AddressFamily.Unix, SocketType.Stream, ProtocolType.Unspecified)
            Listener.Bind(New UnixDomainSocketEndPoint(Args(0)))
            Listener.Listen(8)
            Console.WriteLine("Node " & Regs(0) & " listening on " & Args(0))
            ' SF82 opens and closes the port on every call, so one connection follows another.
            Do
                Using Client As Socket = Listener.Accept(), Line As New NetworkStream(Client)
                    Serve(Line)
                End Using
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Answers each request to its own node until the line closes. A request to another node or
    ''' with a bad CRC gets no answer, as on a shared line.
    ''' </summary>
    Sub Serve(Line As Stream)
        Try
            Do
                Dim Frame As Byte() = ReadBytes(Line, 2)
                Select Case Frame(1)
                    Case 3, 6
                        Frame = Frame.Concat(ReadBytes(Line, 6)).ToArray()
                    Case 16
                        Frame = Frame.Concat(ReadBytes(Line, 5)).ToArray()
                        Frame = Frame.Concat(ReadBytes(Line, Frame(6) + 2)).ToArray()
                    Case Else
                        Continue Do
                End Select
                If Frame(0) <> Regs(0) OrElse Not ModbusMaster.CrcMatches(Frame) Then
                    Continue Do
                End If
                Line.Write(ModbusMaster.WithCrc(Answer(Frame)))
            Loop
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' For function 6 the second word is the value. Exception code 3 answers a read or write count
    ''' out of range, 2 one that runs past the last register.
    ''' </summary>
    Function Answer(Frame As Byte()) As Byte()
        Dim Start As Integer = Frame(2) * 256 + Frame(3), Count As Integer = Frame(4) * 256 + Frame(5)
        Dim MaxCount As Integer = If(Frame(1) = 3, 125, 123)
        If Frame(1) <> 6 AndAlso (Count < 1 OrElse Count > MaxCount OrElse (Frame(1) = 16 AndAlso Frame(6) <> 2 * Count)) Then
            Return {Frame(0), CByte(Frame(1) Or &H80), 3}
        ElseIf Frame(1) <> 6 AndAlso Start + Count > 65536 Then
            Return {Frame(0), CByte(Frame(1) Or &H80), 2}
        End If
        Select Case Frame(1)
            Case 3
                Dim Reply As New List(Of Byte) From {Frame(0), 3, CByte(2 * Count)}
                For i = Start To Start + Count - 1
                    Reply.Add(CByte(Regs(i) >> 8))
                    Reply.Add(CByte(Regs(i) And &HFF))
                Next
                Return Reply.ToArray()
            Case 6
                Regs(Start) = CUShort(Count)
            Case 16
                For i = 0 To Count - 1
                    Regs(Start + i) = CUShort(Frame(7 + 2 * i) * 256 + Frame(8 + 2 * i))
                Next
        End Select
        Return Frame.Take(6).ToArray()
    End Function

    Function ReadBytes(Line As Stream, Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Line.ReadExactly(Buffer)
        Return Buffer
    End Function
End Module
