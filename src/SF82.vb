' Drives a Modbus RTU device over a serial port: it reads named parameters into an XML string,
' reads and writes correction and calibration tables, forces outputs and writes single settings.
' Each public method that reaches the device, other than GetRegs, opens its own port through
' GetNewMbus and releases it through DisposeMbusAndPort before returning, so no connection is kept
' between calls. For parameter reads, GetParamRegs maps names to register addresses, GetParameters
' groups them with GetBlock into reads spanning at most 123 registers, GetRegs fills an array
' indexed by register address, and GetFormattedParam turns those registers into text. A 32-bit
' float occupies two registers with the high word at the lower address; GetFloat decodes it and
' FloatToInts encodes it. Device failures inside the port work are caught and reported as Nothing
' or False rather than thrown.
Imports System.Xml
Imports Modbus.Device
Imports Modbus.Utility
Imports System.IO
Public Class SF82

#Region "Types"
    ''' <summary>
    ''' Holds a serial port together with the RTU master built on it, so the two can be closed and
    ''' disposed as a unit; GetNewMbus fills both fields and DisposeMbusAndPort clears both.
    ''' </summary>
    Friend Class MbusAndPort
        Friend Sp As Ports.SerialPort
        Friend Mbus As ModbusSerialMaster
    End Class

    ''' <summary>
    ''' An inclusive register range: From 0 and To 102 describe a read of To - From + 1 = 103
    ''' registers, which is how GetRegs computes the count.
    ''' </summary>
    Public Class ModbusBlock
        Public From As UInt16
        Public [To] As UInt16
    End Class
#End Region

#Region "Constants"
    ''' <summary>
    ''' Caps how far a block may span. GetBlock keeps an address in a block only while it is less
    ''' than this far beyond the block's first address, so each read covers at most 123 registers.
    ''' </summary>
    Const MaxRegsPerRead = 123 'Must be the same as in Lorrimex app
#End Region

#Region "Reading"
    ''' <summary>
    ''' Maps a parameter name, compared in lower case, to the register addresses it needs;
    ''' two-register entries hold a float with the high word first. GetParameters reads only what
    ''' this returns, so GetFormattedParam must use the same addresses for the same name. An unknown
    ''' name gives Nothing.
    ''' </summary>
    Private Function GetParamRegs(ParamName As String) As UInt16()
        ParamName = ParamName.ToLower
        Select Case ParamName
            Case "address", "node", "adr", "slave", "slave id", "addr" 'Return device slave address
                Return {0US}
            Case "id" 'Return device ID
                Return {1US}
            Case "batch" 'Return batch
                Return {2US}
            Case "serial" 'Return serial number
                Return {3US}
            Case "firmware" 'Return firmware version
                Return {4US}
            Case "reg map" 'Return Modbus register map version
                Return {5US}
            Case "year of cal" 'Return year of calibration
                Return {6US}
            Case "month of cal" 'Return month of calibration
                Return {7US}
            Case "day of cal" 'Return day of calibration
                Return {8US}
            Case "status" 'Return hardware status
                Return {14US}
            Case "dew point", "dp" 'Return dew point
                Return {17US, 18US}
            Case "temperature" 'Return temperature
                Return {19US, 20US}
            Case "ppmv" 'Return ppmv
                Return {21US, 22US}
            Case "pressure" 'Return pressure
                Return {101US, 102US}
            Case "analog output param" 'Analog output parameter (off, dp or ppmv)
                Return {110US}
            Case "analog output range low"
                Return {111US, 112US}
            Case "analog output range high"
                Return {113US, 114US}
            Case "analog u/r o/p"
                Return {120US}
            Case "analog o/r o/p"
                Return {121US}
            Case "analog o/p dp sensor fault"
                Return {122US}
            Case "analog o/p temp sensor fault"
                Return {123US}
            Case "serial number" 'Serial number
                ' Registers 2 and 3 also back "batch" and "serial"; GetParameters removes the
                ' repeats with Distinct before reading.
                Return {2US, 3US}
            Case "last cal date" 'Last calibration date
                ' The same three registers as the separate year, month and day names.
                Return {6US, 7US, 8US}
            Case "raw"
                Return {10US, 11US}
            Case "temperature unit"
                Return {100US}
            Case "aout cal high"
                Return {3002US, 3003US}
            Case "aout cal low"
                Return {3000US, 3001US}
            Case "aout cal low dac"
                Return {3004US, 3005US}
            Case "aout cal high dac"
                Return {3006US, 3007US}
            Case Else
                Return Nothing
        End Select
    End Function

    'Finds a contiguous block of registers to read
    Private Function GetBlock(Vals As List(Of UInt16), StartIndex As UInt16, MaxRegsPerRead As UInt16) As Integer
        ' Vals must be sorted ascending without duplicates. Scanning from StartIndex, this returns
        ' the index of the first address at least MaxRegsPerRead beyond Vals(StartIndex), or -1
        ' when all remaining addresses fit. For Vals {0,1,2,17,18,101,102,3000,3001} and 123,
        ' starting at 0 returns 7, because 3000 - 0 is not below 123; starting at 7 returns -1.
        Dim StartAddress As UInt16, i As Integer
        StartAddress = Vals(StartIndex)
        ' The scan begins after StartIndex, so a block always holds at least its first address.
        ' When StartIndex is the last index the loop is empty and -1 comes back.
        For i = StartIndex + 1 To Vals.Count - 1
            If Vals(i) - StartAddress < MaxRegsPerRead Then
                Continue For
            End If
            Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Reads each block in turn and copies the replies into one array indexed by register address,
    ''' so Regs(3000) holds register 3000 and unread gaps hold 0. Blocks 0–102 and 3000–3001 give an
    ''' array of 3002 entries. Mb is typed Object so a serial master or another ModbusMaster can be
    ''' passed. Any failure stores the exception in Error and returns Nothing.
    ''' </summary>
    Public Function GetRegs(
            Mb As Object,
            Node As Byte,
            Blocks As List(Of ModbusBlock),
            ByRef [Error] As Exception) As UInt16()

        Dim j As Integer, Reply As UInt16() = {}, Regs As UInt16() = {}, BlockIndex As Integer

        Try
            For BlockIndex = 0 To Blocks.Count - 1
                Try
                    ' The serial master is tested first. A ModbusSerialMaster is also a
                    ' ModbusMaster, so the second branch serves other master types.
                    If TypeOf (Mb) Is ModbusSerialMaster Then
                        Reply = CType(Mb, ModbusSerialMaster).ReadHoldingRegisters(Node, Blocks(BlockIndex).From, Blocks(BlockIndex).To - Blocks(BlockIndex).From + 1US)
                    ElseIf TypeOf (Mb) Is ModbusMaster Then
                        Reply = CType(Mb, ModbusMaster).ReadHoldingRegisters(Node, Blocks(BlockIndex).From, Blocks(BlockIndex).To - Blocks(BlockIndex).From + 1US)
                    End If
                Catch ex As Exception
                    [Error] = ex
                    Return Nothing
                End Try

                ' The array grows to the block's last address before copying. With blocks in
                ' ascending order, as GetParameters builds them, each block reaches past the
                ' previous one, so every block is copied. j - From maps an address back to its
                ' reply position: address 3001 of block 3000–3001 is Reply(1).
                If Regs.Length - 1 < Blocks(BlockIndex).To Then
                    ReDim Preserve Regs(Blocks(BlockIndex).To)
                    For j = Blocks(BlockIndex).From To Blocks(BlockIndex).To
                        Regs(j) = Reply(j - Blocks(BlockIndex).From)
                    Next
                End If
            Next
            Return Regs

        Catch ex As Exception
            [Error] = ex
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Closes the port if it is open, disposes it, then disposes the master, clearing each field so
    ''' a second call does nothing. Passing Nothing, which callers do when GetNewMbus failed, raises
    ''' inside the Try and yields False instead of throwing, so catch blocks can call this without a
    ''' null check.
    ''' </summary>
    Private Function DisposeMbusAndPort(MbusAndPort As MbusAndPort) As Boolean
        Try
            If MbusAndPort.Sp Is Nothing = False Then
                If MbusAndPort.Sp.IsOpen Then
                    MbusAndPort.Sp.Close()
                End If
                MbusAndPort.Sp.Dispose()
                MbusAndPort.Sp = Nothing
            End If
            If MbusAndPort.Mbus Is Nothing = False Then
                MbusAndPort.Mbus.Dispose()
                MbusAndPort.Mbus = Nothing
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a serial port at 8 data bits, no parity and one stop bit with RTS and DTR raised,
    ''' wraps it in an RTU master, and copies the timeouts and retry settings onto the master's
    ''' transport. A purely numeric port name gets a COM prefix, so "3" opens COM3. Any failure
    ''' releases whatever was made and returns Nothing, so callers see failure as a null result
    ''' rather than an exception.
    ''' </summary>
    Private Function GetNewMbus(Port As String, Baud As Integer, ReadTimeOut As Integer, WriteTimeOut As Integer, Retries As Integer, RetryInterval As Integer) As MbusAndPort
        Dim MbusAndPort As New MbusAndPort
        Try
            If IsNumeric(Port) Then
                Port = "COM" & Port
            End If
            MbusAndPort.Sp = New Ports.SerialPort(Port, Baud, Ports.Parity.None, 8, Ports.StopBits.One)
            MbusAndPort.Sp.ReadTimeout = ReadTimeOut
            MbusAndPort.Sp.WriteTimeout = WriteTimeOut
            MbusAndPort.Sp.RtsEnable = True
            MbusAndPort.Sp.DtrEnable = True
            ' The port is opened before CreateRtu wraps it, and the transport timeouts and retries
            ' are set only once the master exists.
            MbusAndPort.Sp.Open()
            MbusAndPort.Mbus = ModbusSerialMaster.CreateRtu(MbusAndPort.Sp)
            MbusAndPort.Mbus.Transport.ReadTimeout = ReadTimeOut
            MbusAndPort.Mbus.Transport.WriteTimeout = WriteTimeOut
            MbusAndPort.Mbus.Transport.Retries = Retries
            MbusAndPort.Mbus.Transport.WaitToRetryMilliseconds = RetryInterval
            ' Pauses 50 ms after setup, before any caller sends its first request.
            System.Threading.Thread.Sleep(50)
            Return MbusAndPort
        Catch ex As Exception

            'Dispose any serial ports or modbus masters
            If MbusAndPort.Sp Is Nothing = False Then
                If MbusAndPort.Sp.IsOpen Then
                    MbusAndPort.Sp.Close()
                End If
                MbusAndPort.Sp.Dispose()
                MbusAndPort.Sp = Nothing
            End If
            If MbusAndPort.Mbus Is Nothing = False Then
                MbusAndPort.Mbus.Dispose()
                MbusAndPort.Mbus = Nothing
            End If

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens a port, reads the single register 1 (the one GetParamRegs calls "id") and reports True
    ''' only when the reply is the fixed value 42341. The write timeout is fixed at 1500 ms, as in
    ''' the table and parameter reads.
    ''' </summary>
    Public Function DeviceExists(Node As Byte, Port As String, Baud As Integer, ReadTimeOut As Integer, Retries As Integer, RetryInterval As Integer) As Boolean

        Dim MbusAndPort As MbusAndPort = GetNewMbus(Port, Baud, ReadTimeOut, 1500, Retries, RetryInterval)
        ' OrElse skips the IsOpen check when GetNewMbus returned Nothing.
        If MbusAndPort Is Nothing OrElse MbusAndPort.Sp.IsOpen = False Then
            DisposeMbusAndPort(MbusAndPort)
            Return False
        End If

        'Get device id
        Dim ReadReply As UInt16()
        Try
            ReadReply = MbusAndPort.Mbus.ReadHoldingRegisters(Node, 1US, 1US)
            ' The port is released before the reply is checked, so every path leaves it closed. A
            ' reply of the wrong length or value leaves the Try without a Return, and the function
            ' then yields Boolean's default, False.
            DisposeMbusAndPort(MbusAndPort)
            If ReadReply.Length = 1 Then
                If ReadReply(0) = 42341 Then
                    Return True
                End If
            End If
        Catch ex As Exception
            DisposeMbusAndPort(MbusAndPort)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads every register the named parameters need in as few requests as GetBlock allows, then
    ''' formats each name through GetFormattedParam into an XML string. The output has one Parameter
    ''' element per requested name, in request order and including repeats, each with an Id
    ''' attribute, a Type and an Outputs list. A status parameter yields one Output per set flag.
    ''' Nothing comes back when the port cannot be opened or a read fails.
    ''' </summary>
    Public Function GetParameters(
            Node As Byte,
            Port As String,
            Baud As Integer,
            ReadTimeOut As Integer,
            Retries As Integer,
            RetryInterval As Integer,
            Params As String()) As String

        'Set up
        Dim Blocks As New List(Of ModbusBlock), Vals As New List(Of UInt16)
        Dim Regs As UInt16() = {}

        'Get individual modbus register values that we need to read for the
        'given parameters
        For i = 0 To Params.Count - 1
            ' These lines run outside the Try, so their failures reach the caller. An unknown name
            ' gives Nothing from GetParamRegs, which AddRange rejects with an exception. An empty
            ' Params array leaves Vals empty, and the first Vals(Index) lookup below throws before
            ' any port is opened.
            Vals.AddRange(GetParamRegs(Params(i)))
        Next

        'Remove duplicates and sort into ascending order
        Vals = Vals.Distinct.ToList
        ' GetBlock needs ascending order because it measures distance from each block's first
        ' address.
        Vals.Sort()

        'Group contiguous blocks of regsters
        Dim Index As Integer = 0, NewInd As Integer
        ' Each pass closes a block at the index GetBlock returns, or at the end of Vals on -1, and
        ' the next block starts there. For Vals {0,1,2,17,18,101,102,3000,3001} this yields blocks
        ' 0–102 and 3000–3001: two reads of 103 and 2 registers, the first also fetching the
        ' unused registers in between.
        Do
            NewInd = GetBlock(Vals, Index, MaxRegsPerRead)
            If NewInd = -1 Then
                NewInd = Vals.Count
            End If
            Blocks.Add(New ModbusBlock With {.From = Vals(Index), .[To] = Vals(NewInd - 1)})
            Index = NewInd
        Loop While NewInd <> Vals.Count

        'Read register values from device
        Try
            Dim [Error] As New Exception
            Dim MbusAndPort As MbusAndPort = GetNewMbus(Port, Baud, ReadTimeOut, 1500, Retries, RetryInterval)
            ' This adds 50 ms to the pause GetNewMbus already makes. If GetNewMbus returned
            ' Nothing, reading MbusAndPort.Mbus throws and the outer Catch returns Nothing.
            System.Threading.Thread.Sleep(50)
            ' Error receives any read exception but is not passed on; only the Nothing result
            ' signals failure.
            Regs = GetRegs(MbusAndPort.Mbus, Node, Blocks, [Error])
            DisposeMbusAndPort(MbusAndPort)

            If Regs Is Nothing Then Return Nothing

            'Filter register values into user's requested params
            'and turn into proper XML
            Dim Ms As New MemoryStream
            Dim Settings As New XmlWriterSettings()
            Dim Nm As String = "", Type As String = "", Xml As String
            Dim Vl As String() = {}, Unt As String = ""
            Dim Wr As String() = {}
            Dim Nt As String() = {}

            Settings.Indent = True
            Settings.Encoding = System.Text.Encoding.UTF8
            ' CloseOutput False keeps the MemoryStream open after the writer closes, so it can be
            ' rewound and read back below.
            Settings.CloseOutput = False

            'Write XML
            Dim Writer As XmlWriter = XmlWriter.Create(Ms, Settings)
            Writer.WriteStartDocument()
            Writer.WriteStartElement("Parameters")
            For i = 0 To Params.Count - 1
                Writer.WriteStartElement("Parameter")

                ' GetFormattedParam overwrites all six ByRef outputs on each call, so nothing
                ' carries over from one parameter to the next. Vl, Wr and Nt come back the same
                ' length, which lets the inner loop index Wr and Nt with Vl's index.
                Call GetFormattedParam(Params(i), Regs, Nm, Type, Vl, Unt, Wr, Nt)
                Writer.WriteAttributeString("Id", Nm)
                Writer.WriteElementString("Type", Type)
                Writer.WriteStartElement("Outputs")
                For val As Integer = 0 To Vl.Count - 1
                    Writer.WriteStartElement("Output")
                    Writer.WriteElementString("Value", Vl(val))
                    ' One unit is shared by all outputs of a parameter; status outputs carry an
                    ' empty unit.
                    Writer.WriteElementString("Unit", Unt)
                    Writer.WriteElementString("Warning", Wr(val))
                    Writer.WriteElementString("Note", Nt(val))
                    Writer.WriteEndElement()
                Next
                Writer.WriteEndElement()

                Writer.WriteEndElement()

            Next
            Writer.WriteEndDocument()
            ' Closing the writer flushes it and ends the document, while CloseOutput False leaves
            ' the stream open.
            Writer.Close()
            ' Rewinds to the start so ReadToEnd returns the whole document; the XML declaration
            ' names UTF-8 from the Encoding setting.
            Ms.Position = 0
            Dim Str As New StreamReader(Ms)
            Xml = Str.ReadToEnd

            Return Xml

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns one parameter name into display text, using a register array indexed by address as
    ''' GetRegs builds it, and fills the ByRef outputs for GetParameters. Most names give one value
    ''' with an empty warning and note and Type "Standard". Status gives one entry per set flag with
    ''' Type "status". A name matching no case leaves Value holding a single Nothing, with Label set
    ''' to the name. Regs must reach every address the name uses, or the lookup throws.
    ''' </summary>
    Public Sub GetFormattedParam(
            Param As String,
            Regs As UInt16(),
            ByRef Label As String,
            ByRef Type As String,
            ByRef Value As String(),
            ByRef Unit As String,
            ByRef Warn As String(),
            ByRef Note As String())

        Dim ParamLower As String = Param.ToLower
        ' These defaults are the result for every single-value name; only status replaces the
        ' arrays.
        Value = New String(0) {}
        Warn = {""}
        Note = {""}
        Unit = ""
        Type = "Standard"
        Dim Index As Byte = 0, Bit As Byte
        Select Case ParamLower
            Case "address", "node", "adr", "slave", "slave id", "addr" 'Return device slave address
                ' A UInt16 assigned to a String element becomes its decimal text, so a register
                ' value of 247 reads "247".
                Value(0) = Regs(0)
            Case "id" 'Return device ID
                Value(0) = Regs(1)
            Case "batch" 'Return batch
                ' Hex gives upper-case digits with no padding or prefix: a register of &HAB reads
                ' "AB".
                Value(0) = Hex(Regs(2))
            Case "serial" 'Return serial number
                Value(0) = Hex(Regs(3))
            Case "firmware" 'Return firmware version
                ' Divides by 1000 and shows three decimals, so a register of 1234 reads "1.234",
                ' with the decimal separator taken from the current culture.
                Value(0) = UInt16ToDecimal(Regs(4), 1000, 3)
            Case "reg map" 'Return Modbus map version
                Value(0) = UInt16ToDecimal(Regs(5), 1000, 3)
            Case "year of cal" 'Return year of calibration
                Value(0) = Regs(6)
            Case "month of cal" 'Return month of calibration
                Value(0) = Regs(7)
            Case "day of cal" 'Return day of calibration
                Value(0) = Regs(8)
            Case "temperature unit"
                Value(0) = Regs(100)
            Case "dew point", "dp" 'Return dew point
                ' The lower address of each pair is the float's high word, the order FloatToInts
                ' produces for writes.
                Value(0) = GetFloat(Regs(17), Regs(18), 1)
                Unit = "°CDp"
            Case "temperature" 'Return temperature
                Value(0) = GetFloat(Regs(19), Regs(20), 1)
                Unit = "°C"
            Case "ppmv" 'Return ppmv
                Value(0) = GetFloat(Regs(21), Regs(22), 3)
            Case "pressure" 'Return pressure
                Value(0) = GetFloat(Regs(101), Regs(102), 1)
            Case "status" 'Return hardware status
                Dim StatVal As String, StatWarn As String, StatNote As String
                Type = "status"
                Label = Param
                ' Tests bits 0 to 15 in turn. GetStatus fills text only for a set bit it has a
                ' case for, so bits 7 to 13 never add outputs. A register of &H0011 gives two
                ' outputs: the dew point short circuit as Critical and the analog under-range as
                ' Warning.
                For Bit = 0 To 15
                    StatVal = ""
                    StatWarn = ""
                    StatNote = ""
                    Unit = ""
                    Call GetStatus(Regs(14), Bit, StatVal, StatWarn, StatNote)
                    If Not String.IsNullOrEmpty(StatVal) Then
                        ' The three arrays grow together, so index k of Value, Warn and Note
                        ' describes the same flag. If no known bit is set they keep their
                        ' one-element defaults: a single output with no value.
                        ReDim Preserve Value(Index), Warn(Index), Note(Index)
                        Value(Index) = StatVal
                        Warn(Index) = StatWarn
                        Note(Index) = StatNote
                        Index += 1
                    End If
                Next
                ' Exit Sub skips the Label assignment at the end, which was already made above.
                Exit Sub
            Case "serial number" 'Return serial number
                ' X3 pads the second part to at least three hex digits, so registers &H12 and &H5
                ' read "12-005".
                Value(0) = Hex(Regs(2)) & "-" & Regs(3).ToString("X3")
            Case "last cal date" 'Last calibration date
                ' The date is built from the year, month and day registers, not parsed from text,
                ' so registers 2021, 3, 5 give 05-Mar-21 and the culture only names the month.
                Value(0) = New Date(Regs(6), Regs(7), Regs(8)).ToString("dd-MMM-yy")
            Case "raw" 'Raw frequency o/p
                Value(0) = GetFloat(Regs(10), Regs(11), 6)
            Case "analog output param" 'Analog output parameter (off, dew point, ppmv)
                ' GetAoutParam supplies the label; an unlisted code reads "?".
                Value(0) = GetAoutParam(Regs(110))
            Case "analog output range high"
                Value(0) = GetFloat(Regs(113), Regs(114), 1)
            Case "analog output range low"
                Value(0) = GetFloat(Regs(111), Regs(112), 1)
            Case "analog u/r o/p"
                ' GetmA turns the stored code into its current label, so 3 reads "4mA".
                Value(0) = GetmA(Regs(120))
            Case "analog o/r o/p"
                Value(0) = GetmA(Regs(121))
            Case "analog o/p temp sensor fault"
                Value(0) = GetmA(Regs(123))
            Case "analog o/p dp sensor fault"
                Value(0) = GetmA(Regs(122))
            Case "aout cal low"
                Value(0) = GetFloat(Regs(3000), Regs(3001), 5)
            Case "aout cal high"
                Value(0) = GetFloat(Regs(3002), Regs(3003), 5)
            Case "aout cal low dac"
                Value(0) = GetFloat(Regs(3004), Regs(3005), 5)
            Case "aout cal high dac"
                Value(0) = GetFloat(Regs(3006), Regs(3007), 5)
        End Select
        Label = Param

    End Sub
#End Region

#Region "Tables, output and registers"
    ''' <summary>
    ''' Reads a 17-row by 20-column float table stored from register 4300 to 4979, 40 registers (20
    ''' floats) per row, in six reads of at most 120 registers. It returns the table as a DataTable
    ''' of text columns. Row r starts at register 4300 + 40 r, the layout SetMatrixTable writes
    ''' back. Any failure, including a port that will not open, returns Nothing.
    ''' </summary>
    Public Function GetCorrectionTable(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, Retries As Integer, RetryInterval As Integer) As DataTable
        Dim Mb As MbusAndPort
        Dim DataTb As New DataTable
        Dim DataRw As DataRow
        Dim Regs As UInt16() = {}
        Dim RegVal As Single
        Dim i As Integer
        Dim StartIndex As Integer = 0
        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, 1500, Retries, RetryInterval)
            ' Writes 42238 to register 500, then pauses 25 ms before reading the table.
            ' SetMatrixTable and the calibration writers make the same write first.
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
            System.Threading.Thread.Sleep(25)
            Regs = Mb.Mbus.ReadHoldingRegisters(Node, 4300US, 120US)
            ' Columns added without a type hold strings, so each Single is stored as its text.
            DataTb.Columns.Add("T")
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            ' This pass adds columns C 1 to C 19 as it goes and skips i = 0. Column T of row 0
            ' therefore stays empty, and row 0 takes 19 floats from registers 4302 to 4339, with
            ' pair i*2 feeding column i (C 1 reads 4302 and 4303).
            For i = 0 To 19
                If i > 0 Then
                    DataTb.Columns.Add("C " & i)
                    RegVal = ModbusUtility.GetSingle(Regs(i * 2), Regs(i * 2 + 1))
                    DataRw(i) = RegVal
                End If
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            ' Each further row starts 40 registers later in the same reply: this second row is
            ' registers 4340 to 4379 and fills all 20 columns.
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            ' This read starts at 4420 = 4300 + 3 * 40, so its reply holds rows 3 to 5. StartIndex
            ' resets because it is an offset within the new reply.
            Regs = Mb.Mbus.ReadHoldingRegisters(Node, 4420US, 120US)
            StartIndex = 0
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(i * 2), Regs(i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next

            Regs = Mb.Mbus.ReadHoldingRegisters(Node, 4540US, 120US)
            StartIndex = 0
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(i * 2), Regs(i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            Regs = Mb.Mbus.ReadHoldingRegisters(Node, 4660US, 120US)
            StartIndex = 0
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(i * 2), Regs(i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            Regs = Mb.Mbus.ReadHoldingRegisters(Node, 4780US, 120US)
            StartIndex = 0
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(i * 2), Regs(i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            ' The last read takes only 80 registers, two rows, so the table ends with row 16 at
            ' registers 4940 to 4979.
            Regs = Mb.Mbus.ReadHoldingRegisters(Node, 4900US, 80US)
            StartIndex = 0
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(i * 2), Regs(i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DataRw = DataTb.NewRow
            DataTb.Rows.Add(DataRw)
            StartIndex += 40
            For i = 0 To 19
                RegVal = ModbusUtility.GetSingle(Regs(StartIndex + i * 2), Regs(StartIndex + i * 2 + 1))
                DataRw(i) = RegVal
            Next
            DisposeMbusAndPort(Mb)

            Return DataTb

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads 16 dew point and c-ratio float pairs from one block, registers 4100 to 4180, and
    ''' returns them as a two-column DataTable. Dew points come from 4100 + 2i with one decimal and
    ''' c-ratios from 4140 + 2i with seven, the layout SetCalTable writes. A failed read leaves Regs
    ''' as Nothing, which throws on first use, so any failure returns Nothing.
    ''' </summary>
    Public Function GetCalTable(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, Retries As Integer, RetryInterval As Integer) As DataTable

        Dim Blocks As New List(Of ModbusBlock), [Error] As New Exception
        Dim Mb As MbusAndPort, Regs As UInt16()
        Dim DataTb As DataTable = New DataTable()
        ' GetRegs indexes its result by register address, so StartIndex is the address &H1004
        ' (4100) itself rather than an offset.
        Dim StartIndex As Integer = &H1004
        Dim CRatio As Double, DewPoint As Double

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, 1500, Retries, RetryInterval)
            Blocks.Add(New ModbusBlock With {.From = &H1004, .To = &H1054})
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
            System.Threading.Thread.Sleep(25)
            Regs = GetRegs(Mb.Mbus, Node, Blocks, [Error])
            ' The port is released as soon as the registers are in hand, since building the table
            ' needs no device access. Disposing again in the Catch does nothing because the fields
            ' are already cleared.
            DisposeMbusAndPort(Mb)
            DataTb.Columns.Add("Dp")
            DataTb.Columns.Add("C-ratio")
            Dim Offset As Integer = 0
            For i As Integer = 0 To 15
                ' GetFloat returns rounded text that is converted back to Double, so each cell
                ' holds the value at the shown precision. Row i = 3 reads its dew point from
                ' 4106–4107 and its c-ratio from 4146–4147.
                DewPoint = GetFloat(Regs(Offset + StartIndex), Regs(StartIndex + Offset + 1), 1)
                CRatio = GetFloat(Regs(StartIndex + 40 + Offset), Regs(StartIndex + 41 + Offset), 7)
                Offset = Offset + 2
                DataTb.Rows.Add(DewPoint, CRatio)
            Next
            Return DataTb

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes 42157 to register 500, pauses 25 ms, then writes Val as a float to registers 3500 and
    ''' 3501, high word first. It returns False if the port will not open or a write fails.
    ''' </summary>
    Public Function SetForceOPParam(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer, Val As Single) As Boolean
        Dim Mb As MbusAndPort, RegVals As UInt16() = {0US, 0US}

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42157US)
            System.Threading.Thread.Sleep(25)
            ' Val is a Single where FloatToInts takes text, so it is converted to a string and
            ' parsed back. The word arguments are swapped so RegVals(0) gets the high word: 1.0
            ' gives {&H3F80, 0}.
            FloatToInts(Val, RegVals(1), RegVals(0))
            Mb.Mbus.WriteMultipleRegisters(Node, 3500US, RegVals)
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same steps as SetForceOPParam, with the float going to registers 3502 and 3503.
    ''' </summary>
    Public Function SetForceOPDACFS(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer, Val As Single) As Boolean
        Dim Mb As MbusAndPort, RegVals As UInt16() = {0US, 0US}

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42157US)
            System.Threading.Thread.Sleep(25)
            FloatToInts(Val, RegVals(1), RegVals(0))
            Mb.Mbus.WriteMultipleRegisters(Node, 3502US, RegVals)
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same steps as SetForceOPParam, with the float going to registers 3504 and 3505.
    ''' </summary>
    Public Function SetForceOPmA(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer, Val As Single) As Boolean
        Dim Mb As MbusAndPort, RegVals As UInt16() = {0US, 0US}

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42157US)
            System.Threading.Thread.Sleep(25)
            FloatToInts(Val, RegVals(1), RegVals(0))
            Mb.Mbus.WriteMultipleRegisters(Node, 3504US, RegVals)
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Makes the same write to register 500 and the same pause as SetForceOPParam, then writes a
    ''' single 1 to register 3506.
    ''' </summary>
    Public Function SetForceOPLowCal(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer) As Boolean
        Dim Mb As MbusAndPort

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42157US)
            System.Threading.Thread.Sleep(25)
            Mb.Mbus.WriteSingleRegister(Node, 3506US, 1US)
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' As SetForceOPLowCal, but the 1 goes to register 3507.
    ''' </summary>
    Public Function SetForceOPHighCal(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer) As Boolean
        Dim Mb As MbusAndPort

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42157US)
            System.Threading.Thread.Sleep(25)
            Mb.Mbus.WriteSingleRegister(Node, 3507US, 1US)
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try

    End Function

#Region "Forced DAC and normal output"
    ''' <summary>
    ''' Writes only 42974 to register 500 and touches no other register.
    ''' </summary>
    Public Function SetForceDACOn(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer) As Boolean
        Dim Mb As MbusAndPort

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42974US)
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes only 42947 to register 500, the register SetForceDACOn also writes.
    ''' </summary>
    Public Function SetForceDACOff(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer) As Boolean
        Dim Mb As MbusAndPort

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42947US)
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts the text through GetOpParamVal before the port opens, so an unrecognised name
    ''' writes 0, the code GetAoutParam shows as "OFF". Register 110 is the one GetParamRegs maps to
    ''' "analog output param".
    ''' </summary>
    Public Function SetNormalOutput(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer, OutputVal As String) As Boolean
        Dim Mb As MbusAndPort, TranslatedOpParam As UInt16 = GetOpParamVal(OutputVal)

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Mb.Mbus.WriteSingleRegister(Node, 110US, TranslatedOpParam)
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try
    End Function

#End Region

#Region "Correction table"
    ''' <summary>
    ''' Writes a table shaped like GetCorrectionTable's output back to the device. Row 0 columns 1
    ''' to 19 go to registers from 4302, and each later row i goes to 4300 + 40 i as 20 floats, high
    ''' word first. Each cell is read as text and parsed with CSng, so an empty or non-numeric cell
    ''' throws inside the Try and returns False, possibly after earlier rows were written.
    ''' </summary>
    Public Function SetMatrixTable(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer, Dt As DataTable) As Boolean
        ' &H10CC is 4300, the first register GetCorrectionTable reads.
        Dim Addr As UInt16 = &H10CC
        Dim Cells As String() = New String(18) {}
        Dim y As Integer = 0, y2 As Integer = 0
        Dim RegVals As UInt16() = New UInt16(1) {}
        Dim Mb As MbusAndPort
        Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)

        Try
            ' Column 0 of row 0 is skipped, matching the empty T cell in GetCorrectionTable.
            For i = 1 To 19
                Cells(i - 1) = CStr(Dt.Rows(0).Item(i))
            Next
            Dim FirstRowRegs As UInt16() = New UInt16((Cells.Length * 2) - 1) {}

            For i = 0 To UBound(Cells)
                FloatToInts(CSng(Cells(i)), RegVals(1), RegVals(0))
                FirstRowRegs(y) = RegVals(0)
                FirstRowRegs(y + 1) = RegVals(1)
                y = y + 2
            Next

            Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
            Threading.Thread.Sleep(25)
            ' Row 0 is written at Addr + 2 because its first float slot belongs to the skipped
            ' column. 19 floats make 38 registers, 4302 to 4339.
            Mb.Mbus.WriteMultipleRegisters(Node, Addr + 2US, FirstRowRegs)
            For i = 1 To Dt.Rows.Count - 1
                Cells = New String(Dt.Rows(i).ItemArray.Count - 1) {}
                For j = 0 To 19
                    Cells(j) = CStr(Dt.Rows(i).Item(j))
                Next
                Dim RowRegs As UInt16() = New UInt16((Cells.Length * 2) - 1) {}
                y2 = 0
                For j = 0 To UBound(Cells)
                    FloatToInts(CSng(Cells(j)), RegVals(1), RegVals(0))
                    RowRegs(y2) = RegVals(0)
                    RowRegs(y2 + 1) = RegVals(1)
                    y2 = y2 + 2
                Next
                Threading.Thread.Sleep(25)
                ' Addr + i * &H28 steps 40 registers per row, so row 3 lands at 4420. A row of 20
                ' columns is one write of 40 registers. Rows are written one by one, so a failure
                ' leaves earlier rows already written.
                Mb.Mbus.WriteMultipleRegisters(Node, Addr + i * &H28, RowRegs)
            Next
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try

    End Function
#End Region

#Region "Calibration"
    ''' <summary>
    ''' Writes the date's year, month and day as three plain integers to registers 2003, 2004 and
    ''' 2005 in one request, so 5 March 2021 becomes {2021, 3, 5}. The write of 42238 to register
    ''' 500 comes first, with 50 ms pauses before and after it.
    ''' </summary>
    Public Function SetCalDate(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer, CalDate As Date) As Boolean
        Dim CalYear As Integer = CalDate.Year, CalMonth As Integer = CalDate.Month, CalDay As Integer = CalDate.Day
        Dim Mb As MbusAndPort

        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            System.Threading.Thread.Sleep(50)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
            System.Threading.Thread.Sleep(50)
            Mb.Mbus.WriteMultipleRegisters(Node, 2003US, {CUShort(CalYear), CUShort(CalMonth), CUShort(CalDay)})
            DisposeMbusAndPort(Mb)
            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Writes column 0 of each row as dew point floats from register 4100 and column 1 as c-ratio
    ''' floats from 4140, two registers per value with the high word first, the layout GetCalTable
    ''' reads. Row i lands at 4100 + 2i and 4140 + 2i, so 16 rows make two writes of 32 registers.
    ''' </summary>
    Public Function SetCalTable(Port As String, Node As Byte, Baud As Integer, ReadTimeOut As Integer, WriteTimeout As Integer, Retries As Integer, RetryInterval As Integer, Dt As DataTable) As Boolean
        Dim Mb As MbusAndPort
        Dim DewPointRegs As New List(Of UInt16), CRatioRegs As New List(Of UInt16), DewPoint As String, CRatio As String
        Dim Start As UInt16 = &H1004, DewPointWords As UInt16() = New UInt16(1) {}, CRatioWords As UInt16() = New UInt16(1) {}

        ' The cells are converted here, before the port is opened and before the Try, so a cell
        ' that is not a number throws to the caller instead of returning False.
        For i = 0 To Dt.Rows.Count - 1
            ' CSng's result is stored as text in DewPoint and parsed again inside FloatToInts.
            DewPoint = CSng(Dt.Rows(i).Item(0))
            FloatToInts(DewPoint, DewPointWords(1), DewPointWords(0))
            DewPointRegs.Add(DewPointWords(0))
            DewPointRegs.Add(DewPointWords(1))
            CRatio = CSng(Dt.Rows(i).Item(1))
            FloatToInts(CRatio, CRatioWords(1), CRatioWords(0))
            CRatioRegs.Add(CRatioWords(0))
            CRatioRegs.Add(CRatioWords(1))
        Next

        Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)

        Try
            System.Threading.Thread.Sleep(50)
            Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
            System.Threading.Thread.Sleep(50)
            Mb.Mbus.WriteMultipleRegisters(Node, Start, DewPointRegs.ToArray())
            System.Threading.Thread.Sleep(50)
            ' Start + 40 is 4140, the c-ratio base GetCalTable reads from.
            Mb.Mbus.WriteMultipleRegisters(Node, Start + 40, CRatioRegs.ToArray())
            DisposeMbusAndPort(Mb)

            Return True

        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Codes 0 to 6 map to the labels GetmAVal maps back, so a label read here can be written back
    ''' unchanged; any other code gives "?".
    ''' </summary>
    Private Function GetmA(Reg As UInt16) As String 'Get power limit string from device register value
        Select Case Reg
            Case 0 : Return "NONE"
            Case 1 : Return "3.5mA"
            Case 2 : Return "23mA"
            Case 3 : Return "4mA"
            Case 4 : Return "20mA"
            Case 5 : Return "3.7mA"
            Case 6 : Return "20.5mA"
            Case Else : Return "?"
        End Select
    End Function

    ''' <summary>
    ''' Builds the mask 2^BitNum (bit 4 gives &amp;H10). Only when that bit is set in RegVal and has
    ''' a case here does it fill Value, Warn and Note. A clear or unlisted bit leaves the ByRef
    ''' outputs untouched, so the caller must clear them first, as GetFormattedParam does.
    ''' </summary>
    Private Sub GetStatus(RegVal As UInt16, BitNum As Byte, Optional ByRef Value As String = "", Optional ByRef Warn As String = "", Optional ByRef Note As String = "")
        Dim i As UInteger = CUInt(2 ^ BitNum)
        Select Case i
            Case &H1
                ' And returns the masked value, and any non-zero result counts as True.
                If RegVal And i Then Value = "Dp sensor short cct." : Warn = "Critical" : Note = ""
            Case &H2
                If RegVal And i Then Value = "Dp sensor open cct." : Warn = "Critical" : Note = ""
            Case &H4
                If RegVal And i Then Value = "Temp. sensor short cct." : Warn = "Critical" : Note = ""
            Case &H8
                If RegVal And i Then Value = "Temp. sensor open cct." : Warn = "Critical" : Note = ""
            Case &H10
                If RegVal And i Then Value = "Analog o/p under-range" : Warn = "Warning" : Note = ""
            Case &H20
                If RegVal And i Then Value = "Analog o/p over-range" : Warn = "Warning" : Note = ""
            Case &H40
                If RegVal And i Then Value = "Analog o/p out-of-range" : Warn = "Warning" : Note = ""
            Case &H4000
                If RegVal And i Then Value = "Memory fault" : Warn = "Critical" : Note = ""
            Case &H8000
                If RegVal And i Then Value = "Hardware fault" : Warn = "Critical" : Note = ""
        End Select
    End Sub

    ''' <summary>
    ''' Applies each key/value pair through SetParam in list order, with each call opening and
    ''' closing its own port and 25 ms between calls. The first failure stops the loop and returns
    ''' False, leaving the pairs before it already written. An empty list returns True.
    ''' </summary>
    Public Function SetParameters(
        Node As Byte,
        Port As String,
        Baud As Integer,
        WriteTimeOut As Integer,
        ReadTimeOut As Integer,
        Retries As Integer,
        RetryInterval As Integer,
        KeyPairs As List(Of KeyValuePair(Of String, String))) As Boolean

        Dim Ct As Integer = 0
        For i = 0 To KeyPairs.Count - 1
            If SetParam(Node, Port, Baud, WriteTimeOut, ReadTimeOut, Retries, RetryInterval, KeyPairs(i).Key, KeyPairs(i).Value) = False Then
                Return False
            End If
            Ct += 1
            System.Threading.Thread.Sleep(25)
        Next

        ' Ct reaches KeyPairs.Count whenever the loop finishes, because a failure returns from
        ' inside the loop.
        If Ct = KeyPairs.Count Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Codes 0, 1 and 3 have labels, and 2 or any other code reads "?". In lower case the labels
    ''' are the names GetOpParamVal accepts.
    ''' </summary>
    Private Function GetAoutParam(Reg As UInt16) As String
        Select Case Reg
            Case 0 : Return "OFF"
            Case 1 : Return "Dew point"
            Case 3 : Return "ppmV"
            Case Else : Return "?"
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetAoutParam, compared in lower case, so "Dew point" gives 1. Unrecognised text
    ''' gives 0, the same code as "off".
    ''' </summary>
    Private Function GetOpParamVal(Param As String) As UInt16
        Param = Param.ToLower
        Select Case Param
            Case "off" : Return 0US
            Case "dew point" : Return 1US
            Case "ppmv" : Return 3US
            Case Else : Return 0US
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetmA, compared in lower case, so "3.5mA" gives 1. Unrecognised text gives 0, the
    ''' code for "NONE".
    ''' </summary>
    Private Function GetmAVal(mA As String) As UInt16
        mA = mA.ToLower
        Select Case mA
            Case "none" : Return 0US
            Case "3.5ma" : Return 1US
            Case "23ma" : Return 2US
            Case "4ma" : Return 3US
            Case "20ma" : Return 4US
            Case "3.7ma" : Return 5US
            Case "20.5ma" : Return 6US
            Case Else : Return 0US
        End Select
    End Function

    ''' <summary>
    ''' Opens a port, writes one named setting and closes the port. The names differ from the read
    ''' names in GetParamRegs: "param range hi" writes register 113, which reads back as "analog
    ''' output range high". Float settings take two registers, high word first, and coded settings
    ''' go through GetOpParamVal or GetmAVal. A name matching no case writes nothing and still
    ''' returns True.
    ''' </summary>
    Public Function SetParam(
        Node As Byte,
        Port As String,
        Baud As Integer,
        WriteTimeOut As Integer,
        ReadTimeOut As Integer,
        Retries As Integer,
        RetryInterval As Integer,
        Param As String,
        Value As String) As Boolean

        'Set up modbus master object
        Dim Mb As MbusAndPort
        ' GetNewMbus sits outside the Try but does not throw. A failed open shows up as Nothing,
        ' and the first Mb.Mbus access in the Try then leads to False.
        Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeOut, Retries, RetryInterval)
        Dim RegVals As UInt16() = {0US, 0US}
        Param = LCase(Param)

        Try
            Select Case Param
                Case "o/p param"
                    Mb.Mbus.WriteSingleRegister(Node, 110US, GetOpParamVal(Value))
                Case "param range hi"
                    ' Value is text, parsed with CSng first, so text that does not parse throws and
                    ' nothing is written.
                    FloatToInts(CSng(Value), RegVals(1), RegVals(0))
                    Mb.Mbus.WriteMultipleRegisters(Node, 113US, RegVals)
                Case "param range lo"
                    FloatToInts(CSng(Value), RegVals(1), RegVals(0))
                    Mb.Mbus.WriteMultipleRegisters(Node, 111US, RegVals)
                Case "u/r o/p"
                    ' Registers 120 and 121 read back as "analog u/r o/p" and "analog o/r o/p".
                    Mb.Mbus.WriteSingleRegister(Node, 120US, GetmAVal(Value))
                Case "o/r o/p"
                    Mb.Mbus.WriteSingleRegister(Node, 121US, GetmAVal(Value))
                Case "pressure"
                    FloatToInts(CSng(Value), RegVals(1), RegVals(0))
                    Mb.Mbus.WriteMultipleRegisters(Node, 101US, RegVals)
                Case "sensor fault"
                    ' Register 122 reads back as "analog o/p dp sensor fault"; 123, written next,
                    ' reads back as "analog o/p temp sensor fault".
                    Mb.Mbus.WriteSingleRegister(Node, 122US, GetmAVal(Value))
                Case "temperature fault"
                    Mb.Mbus.WriteSingleRegister(Node, 123US, GetmAVal(Value))
                Case "aout cal low"
                    ' The calibration cases write 42238 to register 500 and wait 25 ms before the
                    ' float write, as the table writers do.
                    Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
                    System.Threading.Thread.Sleep(25)
                    FloatToInts(CSng(Value), RegVals(1), RegVals(0))
                    Mb.Mbus.WriteMultipleRegisters(Node, 3000US, RegVals)
                Case "aout cal high"
                    Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
                    System.Threading.Thread.Sleep(25)
                    FloatToInts(CSng(Value), RegVals(1), RegVals(0))
                    Mb.Mbus.WriteMultipleRegisters(Node, 3002US, RegVals)
                Case "aout dac cal low"
                    Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
                    System.Threading.Thread.Sleep(25)
                    FloatToInts(CSng(Value), RegVals(1), RegVals(0))
                    Mb.Mbus.WriteMultipleRegisters(Node, 3004US, RegVals)
                Case "aout dac cal high"
                    Mb.Mbus.WriteSingleRegister(Node, 500US, 42238US)
                    System.Threading.Thread.Sleep(25)
                    FloatToInts(CSng(Value), RegVals(1), RegVals(0))
                    Mb.Mbus.WriteMultipleRegisters(Node, 3006US, RegVals)
            End Select
            DisposeMbusAndPort(Mb)
            Return True
        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Combines two registers into a Single, taking the first argument as the high word, then
    ''' formats it with NumDPs decimals, a leading zero, and no grouping or parentheses. 1234.56
    ''' with one decimal gives "1234.6".
    ''' </summary>
    Private Function GetFloat(HiWord As UInt16, LoWord As UInt16, NumDPs As Byte) As String
        Dim SingVal As Single = ModbusUtility.GetSingle(HiWord, LoWord)
        Return FormatNumber(SingVal, NumDPs, True, False, False)
    End Function

    ''' <summary>
    ''' Scales Sing by Mult and wraps a negative result into 16-bit two's complement form: -1.5 with
    ''' Mult 10 gives 65536 - 15 = 65521. IIf evaluates both branches before choosing.
    ''' </summary>
    Private Function SingleToInts(Sing As Single, Mult As Single) As UInt16
        Dim RegVal As UInt16 = IIf(Sing < 0, 65536 + Sing * Mult, Sing * Mult)
        Return RegVal
    End Function

    ''' <summary>
    ''' Used for firmware and register map versions: 1234 / 1000 with Dp 3 gives "1.234".
    ''' </summary>
    Private Function UInt16ToDecimal(RegValue As UInt16, Div As Double, Dp As Byte) As String
        Dim Dec As Single = CSng(RegValue / Div)
        Return FormatNumber(Dec, Dp, True, False, False)
    End Function

    ''' <summary>
    ''' Reads the register as signed 16-bit, so values above 32767 become negative: 65521 with Div
    ''' 10 gives -1.5, shown as "-1.5" with Dp 1.
    ''' </summary>
    Private Function Int16ToDecimal(RegValue As UInt16, Div As Double, Dp As Byte) As String
        Dim RegValSigned As Integer = IIf(RegValue > 32767, -(65536 - RegValue), RegValue)
        Return FormatNumber(RegValSigned / Div, Dp, True, False, False)
    End Function

    ''' <summary>
    ''' Splits a number given as text into the two 16-bit halves of its single-precision bit
    ''' pattern. BitConverter gives bytes least significant first on a little-endian machine, so
    ''' bytes 0–1 form Loword and 2–3 form Hiword: 1.0 (&amp;H3F800000) gives Loword 0 and Hiword
    ''' &amp;H3F80. Text that does not parse sets both words to 0, the bit pattern of 0.0, instead
    ''' of throwing.
    ''' </summary>
    Public Sub FloatToInts(floatval As String, ByRef Loword As UInt16, ByRef Hiword As UInt16)
        Try
            Dim val As Single = CSng(floatval)
            Dim bytes() As Byte = BitConverter.GetBytes(val)
            Loword = bytes(0) + bytes(1) * &H100US
            Hiword = bytes(2) + bytes(3) * &H100US
            Return
        Catch ex As Exception
            Loword = 0US
            Hiword = 0US
        End Try
    End Sub

    ''' <summary>
    ''' Makes one read of Length registers from StartAddr on a fresh port. Index 0 of the reply is
    ''' StartAddr, unlike the address-indexed array from GetRegs. Returns Nothing on any failure.
    ''' </summary>
    Public Function ReadHoldingRegisters(
            Node As Byte,
            Port As String,
            StartAddr As UInt16,
            Length As UInt16,
            Baud As Integer,
            ReadTimeOut As Integer,
            WriteTimeout As Integer,
            Retries As Integer,
            RetryInterval As Integer) As UInt16()
        Dim Mb As MbusAndPort, Regs As UInt16()
        Try
            Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeout, Retries, RetryInterval)
            Regs = Mb.Mbus.ReadHoldingRegisters(Node, StartAddr, Length)
            DisposeMbusAndPort(Mb)
            Return Regs
        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one register on a fresh port. The inner Catch releases the port when the write fails,
    ''' and when the port could not be opened, because Mb is then Nothing and the Mbus access
    ''' throws.
    ''' </summary>
    Public Function WriteSingleRegister(
        Node As Byte,
        Port As String,
        Baud As UInt16,
        ReadTimeOut As UInt16,
        WriteTimeOut As UInt16,
        Address As UInt16,
        Value As UInt16,
        Retries As Byte,
        RetryInterval As UInt16) As Boolean
        Dim Mb As MbusAndPort
        Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeOut, Retries, RetryInterval)
        Try
            Try
                Mb.Mbus.WriteSingleRegister(Node, Address, Value)
            Catch ex As Exception
                DisposeMbusAndPort(Mb)
                Return False
            End Try
            DisposeMbusAndPort(Mb)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Data from StartAddr onward in one request on a fresh port, returning True only if the
    ''' write completes.
    ''' </summary>
    Public Function WriteMultipleRegisters(
            Node As Byte,
            Port As String,
            StartAddr As UInt16,
            Data As UInt16(),
            Baud As Integer,
            ReadTimeOut As Integer,
            WriteTimeOut As Integer,
            Retries As Integer,
            RetryInterval As Integer) As Boolean
        Dim Mb As MbusAndPort
        Mb = GetNewMbus(Port, Baud, ReadTimeOut, WriteTimeOut, Retries, RetryInterval)
        Try
            Mb.Mbus.WriteMultipleRegisters(Node, StartAddr, Data)
            DisposeMbusAndPort(Mb)
            Return True
        Catch ex As Exception
            DisposeMbusAndPort(Mb)
            Return False
        End Try
    End Function
#End Region

End Class
