' Replacement for the Modbus library that SF82 was written against, since no Modbus package is
' served here: a Modbus RTU master on a serial port, with only the members that SF82 calls.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Namespace Modbus.Device
    ''' <summary>The line under a master: its port's timeouts and how often a request is tried again.</summary>
    Public Class ModbusSerialTransport
        Friend ReadOnly Port As SerialPort
        Public Property Retries As Integer = 3
        Public Property WaitToRetryMilliseconds As Integer = 250

        Friend Sub New(Port As SerialPort)
            Me.Port = Port
        End Sub

        Public Property ReadTimeout As Integer
            Get
                Return Port.ReadTimeout
            End Get
            Set(value As Integer)
                Port.ReadTimeout = value
            End Set
        End Property

        Public Property WriteTimeout As Integer
            Get
                Return Port.WriteTimeout
            End Get
            Set(value As Integer)
                Port.WriteTimeout = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Sends one request frame and waits for its reply. A timeout or a bad reply (wrong node,
    ''' function code, length or CRC) is tried again Retries times, WaitToRetryMilliseconds apart,
    ''' then raised. An exception reply raises an IOException at once.
    ''' </summary>
    Public Class ModbusMaster
        Implements IDisposable

        Public ReadOnly Property Transport As ModbusSerialTransport

        Protected Sub New(Transport As ModbusSerialTransport)
            Me.Transport = Transport
        End Sub

        Public Function ReadHoldingRegisters(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As UShort()
            Dim Reply As Byte() = Request(slaveAddress, 3, Words({startAddress, numberOfPoints}), 2 * numberOfPoints)
            Dim Regs(numberOfPoints - 1) As UShort
            For i = 0 To numberOfPoints - 1
                Regs(i) = CUShort(Reply(3 + 2 * i)) << 8 Or Reply(4 + 2 * i)
            Next
            Return Regs
        End Function

        Public Sub WriteSingleRegister(slaveAddress As Byte, registerAddress As UShort, value As UShort)
            Request(slaveAddress, 6, Words({registerAddress, value}), 0)
        End Sub

        Public Sub WriteMultipleRegisters(slaveAddress As Byte, startAddress As UShort, data As UShort())
            Dim Body As New List(Of Byte)(Words({startAddress, CUShort(data.Length)}))
            Body.Add(CByte(2 * data.Length))
            Body.AddRange(Words(data))
            Request(slaveAddress, 16, Body.ToArray(), 0)
        End Sub

        ''' <summary>
        ''' A read reply carries a byte count and that many bytes; a write reply echoes the first
        ''' four bytes of the request.
        ''' </summary>
        Private Function Request(Slave As Byte, FunctionCode As Byte, Body As Byte(), ByteCount As Integer) As Byte()
            Dim Frame As Byte() = WithCrc(New Byte() {Slave, FunctionCode}.Concat(Body).ToArray())
            Dim Attempt As Integer = 0
            Do
                Try
                    Transport.Port.DiscardInBuffer()
                    Transport.Port.Write(Frame, 0, Frame.Length)
                    Dim Reply As Byte() = ReadBytes(3)
                    Dim Rest As Integer = If(Reply(1) = (FunctionCode Or &H80), 2, If(FunctionCode = 3, Reply(2) + 2, 5))
                    Reply = Reply.Concat(ReadBytes(Rest)).ToArray()
                    If Not CrcMatches(Reply) OrElse Reply(0) <> Slave Then
                        Throw New InvalidDataException("The reply's node or CRC is wrong.")
                    ElseIf Reply(1) = (FunctionCode Or &H80) Then
                        Throw New IOException("Node " & Slave & " answered function " & FunctionCode & " with exception code " & Reply(2) & ".")
                    ElseIf Reply(1) <> FunctionCode OrElse (FunctionCode = 3 AndAlso Reply(2) <> ByteCount) OrElse
                            (FunctionCode <> 3 AndAlso Not Reply.Skip(2).Take(4).SequenceEqual(Body.Take(4))) Then
                        Throw New InvalidDataException("The reply does not answer the request.")
                    End If
                    Return Reply
                Catch ex As Exception When (TypeOf ex Is TimeoutException OrElse TypeOf ex Is InvalidDataException) AndAlso Attempt < Transport.Retries
                    Attempt += 1
                    Thread.Sleep(Transport.WaitToRetryMilliseconds)
                End Try
            Loop
        End Function

        Private Function ReadBytes(Count As Integer) As Byte()
            Dim Buffer(Count - 1) As Byte, Got As Integer = 0
            While Got < Count
                Got += Transport.Port.Read(Buffer, Got, Count - Got)
            End While
            Return Buffer
        End Function

        ''' <summary>Each value as two bytes, high byte first, as Modbus sends registers.</summary>
        Private Shared Function Words(Values As UShort()) As Byte()
            Return Values.SelectMany(Function(v) New Byte() {CByte(v >> 8), CByte(v And &HFF)}).ToArray()
        End Function

        ''' <summary>The frame with its CRC after it, low byte first.</summary>
        Friend Shared Function WithCrc(Frame As Byte()) As Byte()
            Dim Value As UShort = Crc(Frame, Frame.Length)
            Return Frame.Concat({CByte(Value And &HFF), CByte(Value >> 8)}).ToArray()
        End Function

        ''' <summary>Whether the last two bytes of the frame are the CRC of the rest.</summary>
        Friend Shared Function CrcMatches(Frame As Byte()) As Boolean
            Return Crc(Frame, Frame.Length - 2) = Frame(Frame.Length - 1) * 256 + Frame(Frame.Length - 2)
        End Function

        ''' <summary>CRC-16 of Modbus RTU: polynomial A001, starting at FFFF.</summary>
        Private Shared Function Crc(Frame As Byte(), Length As Integer) As UShort
            Dim Value As Integer = &HFFFF
            For i = 0 To Length - 1
                Value = Value Xor Frame(i)
                For Bit = 1 To 8
                    Value = If((Value And 1) = 1, (Value >> 1) Xor &HA001, Value >> 1)
                Next
            Next
            Return CUShort(Value)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Transport.Port.Dispose()
        End Sub
    End Class

    Public Class ModbusSerialMaster
        Inherits ModbusMaster

        Private Sub New(Transport As ModbusSerialTransport)
            MyBase.New(Transport)
        End Sub

        Public Shared Function CreateRtu(serialPort As SerialPort) As ModbusSerialMaster
            Return New ModbusSerialMaster(New ModbusSerialTransport(serialPort))
        End Function
    End Class
End Namespace

Namespace Modbus.Utility
    Public Module ModbusUtility
        ''' <summary>The float whose high half is the first register, its low half the second.</summary>
        Public Function GetSingle(highOrderValue As UShort, lowOrderValue As UShort) As Single
            Return BitConverter.Int32BitsToSingle(CInt(highOrderValue) << 16 Or lowOrderValue)
        End Function
    End Module
End Namespace
