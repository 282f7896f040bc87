Public Class JobTests
    Private ReadOnly Device As New SF82
    ''' <summary>
    ''' A socket path in the temp folder that no test binds; TransmitterProcess always picks a
    ''' random name, so opening this path fails as a missing port would.
    ''' </summary>
    Private ReadOnly Nowhere As String = Path.Combine(Path.GetTempPath(), "nothing-listens.sock")

    ''' <summary>
    ''' Columns added by name alone are of type String, so the rows hold text and SetCalTable must
    ''' convert each cell. A "dry" cell is how the last test makes that conversion throw.
    ''' </summary>
    Private Shared Function CalTable() As DataTable
        Dim Table As New DataTable
        Table.Columns.Add("Dp")
        Table.Columns.Add("C-ratio")
        Return Table
    End Function

    Private Function Read(Port As String, Start As UInt16, Length As UInt16) As UInt16()
        Return Device.ReadHoldingRegisters(1, Port, Start, Length, 9600, 300, 300, 1, 50)
    End Function

    <Fact>
    Public Sub SetParametersWritesEveryNameThatGetParametersReadsBack()
        ' Names as SetParameters takes them; several differ from the names GetParameters reads
        ' them by, e.g. "o/p param" is read back as "analog output param".
        Dim Written As New Dictionary(Of String, String) From {
            {"o/p param", "ppmv"}, {"param range hi", "20.5"}, {"param range lo", "-40"}, {"u/r o/p", "3.5mA"},
            {"o/r o/p", "23mA"}, {"pressure", "2.5"}, {"sensor fault", "20.5mA"}, {"temperature fault", "3.7mA"},
            {"aout cal low", "4.125"}, {"aout cal high", "19.875"}, {"aout dac cal low", "1000"}, {"aout dac cal high", "60000"}}
        ' The reader reformats the text it returns: "ppmv" comes back as "ppmV", "-40" as "-40.0",
        ' and the aout values with five decimals, e.g. "4.125" as "4.12500".
        Dim Expected As New Dictionary(Of String, String) From {
            {"analog output param", "ppmV"}, {"analog output range high", "20.5"}, {"analog output range low", "-40.0"},
            {"analog u/r o/p", "3.5mA"}, {"analog o/r o/p", "23mA"}, {"pressure", "2.5"}, {"analog o/p dp sensor fault", "20.5mA"},
            {"analog o/p temp sensor fault", "3.7mA"}, {"aout cal low", "4.12500"}, {"aout cal high", "19.87500"},
            {"aout cal low dac", "1000.00000"}, {"aout cal high dac", "60000.00000"}}
        Using Line As New TransmitterProcess
            Assert.True(Device.SetParameters(1, Line.Port, 9600, 300, 300, 1, 50, Written.ToList()))
            ' Text that is no number is refused, and the range written above stays.
            Assert.False(Device.SetParam(1, Line.Port, 9600, 300, 300, 1, 50, "param range hi", "high"))
            Dim Xml = XDocument.Parse(Device.GetParameters(1, Line.Port, 9600, 300, 1, 50, Expected.Keys.ToArray()))
            ' The comparison is in order, so the Value elements must come back in the order of the
            ' names passed.
            Assert.Equal(Expected.Values, Xml.Descendants("Value").Select(Function(v) v.Value))
        End Using
    End Sub

    <Fact>
    Public Sub CorrectionTableReadsBackWhatSetMatrixTableWrote()
        Dim Written As New DataTable
        For c = 0 To 19
            Written.Columns.Add(If(c = 0, "T", "C " & c))
        Next
        For r = 0 To 16
            ' Row r holds (r*20-100)/4 onward in quarter steps: row 0 runs from -25 to -20.25 and
            ' row 16 from 55 to 59.75. Quarters are exact in Single, so each cell can be compared
            ' with equality.
            Written.Rows.Add(Enumerable.Range(r * 20 - 100, 20).Select(Function(n) CObj(n / 4)).ToArray())
        Next
        Using Line As New TransmitterProcess
            ' A call to a node that does not answer releases the port for the next call.
            Assert.Null(Device.GetCorrectionTable(Line.Port, 2, 9600, 100, 0, 0))
            Assert.True(Device.SetMatrixTable(Line.Port, 1, 9600, 300, 300, 1, 50, Written))
            ' Node 2 never answers, so this write gives False and leaves node 1's table as written
            ' for the read below.
            Assert.False(Device.SetMatrixTable(Line.Port, 2, 9600, 100, 100, 0, 0, Written))
            Dim Table As DataTable = Device.GetCorrectionTable(Line.Port, 1, 9600, 300, 1, 50)
            Assert.Equal(17, Table.Rows.Count)
            Assert.Equal(20, Table.Columns.Count)
            For r = 0 To 16
                ' Row 0 has no T value.
                For c = If(r = 0, 1, 0) To 19
                    Assert.Equal(CSng(Written.Rows(r)(c)), CSng(Table.Rows(r)(c)))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CalTableReadsBackWhatSetCalTableWrote()
        Dim Written As DataTable = CalTable()
        For r = 0 To 15
            ' Dp runs from -60 to 15 in steps of 5, and C-ratio from 0.5 to 2.375 in eighths; both
            ' are exact in binary, so the read-back compares equal.
            Written.Rows.Add(-60 + 5 * r, 0.5 + r / 8)
        Next
        Using Line As New TransmitterProcess
            Assert.Null(Device.GetCalTable(Line.Port, 2, 9600, 100, 0, 0))
            Assert.True(Device.SetCalTable(Line.Port, 1, 9600, 300, 300, 1, 50, Written))
            Assert.False(Device.SetCalTable(Line.Port, 2, 9600, 100, 100, 0, 0, Written))
            Dim Table As DataTable = Device.GetCalTable(Line.Port, 1, 9600, 300, 1, 50)
            Assert.Equal(16, Table.Rows.Count)
            For r = 0 To 15
                Assert.Equal(CDbl(Written.Rows(r)("Dp")), CDbl(Table.Rows(r)("Dp")))
                Assert.Equal(CDbl(Written.Rows(r)("C-ratio")), CDbl(Table.Rows(r)("C-ratio")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SetCalDateWritesYearMonthAndDay()
        Using Line As New TransmitterProcess
            Assert.False(Device.SetCalDate(Line.Port, 2, 9600, 100, 100, 0, 0, New Date(2021, 3, 25)))
            Assert.True(Device.SetCalDate(Line.Port, 1, 9600, 300, 300, 1, 50, New Date(2021, 3, 25)))
            ' The date lands in three plain registers, 2003 to 2005, holding 2021, 3 and 25.
            Assert.Equal(New UInt16() {2021, 3, 25}, Read(Line.Port, 2003, 3))
            ' The test pins the value that this job leaves in register 500; each forced-output and
            ' DAC command below leaves a different one there.
            Assert.Equal(New UInt16() {42238}, Read(Line.Port, 500, 1))
        End Using
    End Sub

    <Fact>
    Public Sub ForcedOutputGoesTo3500To3507()
        Using Line As New TransmitterProcess
            Assert.False(Device.SetForceOPParam(Line.Port, 2, 9600, 100, 100, 0, 0, 12.5))
            Assert.True(Device.SetForceOPParam(Line.Port, 1, 9600, 300, 300, 1, 50, 12.5))
            Assert.False(Device.SetForceOPDACFS(Line.Port, 2, 9600, 100, 100, 0, 0, 1))
            Assert.True(Device.SetForceOPDACFS(Line.Port, 1, 9600, 300, 300, 1, 50, 1))
            Assert.False(Device.SetForceOPmA(Line.Port, 2, 9600, 100, 100, 0, 0, 4))
            Assert.True(Device.SetForceOPmA(Line.Port, 1, 9600, 300, 300, 1, 50, 4))
            Assert.False(Device.SetForceOPLowCal(Line.Port, 2, 9600, 100, 100, 0, 0))
            Assert.True(Device.SetForceOPLowCal(Line.Port, 1, 9600, 300, 300, 1, 50))
            Assert.False(Device.SetForceOPHighCal(Line.Port, 2, 9600, 100, 100, 0, 0))
            Assert.True(Device.SetForceOPHighCal(Line.Port, 1, 9600, 300, 300, 1, 50))
            ' Each float takes two registers, high word first: 12.5 is 41480000, 1 is 3F800000 and
            ' 4 is 40800000, at 3500, 3502 and 3504. The two cal calls leave 1 in 3506 and 3507.
            Assert.Equal(New UInt16() {&H4148, 0, &H3F80, 0, &H4080, 0, 1, 1}, Read(Line.Port, 3500, 8))
            Assert.Equal(New UInt16() {42157}, Read(Line.Port, 500, 1))
        End Using
    End Sub

    <Fact>
    Public Sub ForcedDacSwitchesOnAndOffAndBackToNormalOutput()
        Using Line As New TransmitterProcess
            Assert.False(Device.SetForceDACOn(Line.Port, 2, 9600, 100, 100, 0, 0))
            Assert.True(Device.SetForceDACOn(Line.Port, 1, 9600, 300, 300, 1, 50))
            Assert.Equal(New UInt16() {42974}, Read(Line.Port, 500, 1))
            Assert.False(Device.SetForceDACOff(Line.Port, 2, 9600, 100, 100, 0, 0))
            Assert.True(Device.SetForceDACOff(Line.Port, 1, 9600, 300, 300, 1, 50))
            Assert.Equal(New UInt16() {42947}, Read(Line.Port, 500, 1))
            Assert.False(Device.SetNormalOutput(Line.Port, 2, 9600, 100, 100, 0, 0, "Dew point"))
            Assert.True(Device.SetNormalOutput(Line.Port, 1, 9600, 300, 300, 1, 50, "Dew point"))
            ' "Dew point" is stored as 1 in register 110, the register that "analog output param"
            ' reads from in ParameterReadTests.
            Assert.Equal(New UInt16() {1}, Read(Line.Port, 110, 1))
        End Using
    End Sub

    <Fact>
    Public Sub RawRegistersAreWrittenAndRead()
        Using Line As New TransmitterProcess
            Assert.Null(Device.ReadHoldingRegisters(2, Line.Port, 200, 1, 9600, 100, 100, 0, 0))
            Assert.True(Device.WriteSingleRegister(1, Line.Port, 9600, 300, 300, 200, 7, 1, 50))
            Assert.False(Device.WriteMultipleRegisters(2, Line.Port, 201, {8US}, 9600, 100, 100, 0, 0))
            Assert.True(Device.WriteMultipleRegisters(1, Line.Port, 201, {8US, 65535US}, 9600, 300, 300, 1, 50))
            ' 65535 reads back unchanged, so the full unsigned range survives the round trip.
            Assert.Equal(New UInt16() {7, 8, 65535}, Read(Line.Port, 200, 3))
        End Using
    End Sub

    <Fact>
    Public Sub FloatToIntsGivesTheHighWordSecond()
        Dim Low As UInt16, High As UInt16
        Device.FloatToInts("-12.5", Low, High)
        ' The out parameters come low word first, the reverse of the register order at 3500: -12.5
        ' is C1480000, which gives 0 and C148.
        Assert.Equal({0US, &HC148US}, {Low, High})
    End Sub

    <Fact>
    Public Sub FailuresGiveFalseOrNothing()
        ' With nothing listening on Nowhere, opening the port fails, and each job reports this
        ' through its return value rather than an exception.
        Assert.Null(Device.ReadHoldingRegisters(1, Nowhere, 0, 1, 9600, 300, 300, 1, 50))
        Assert.False(Device.WriteMultipleRegisters(1, Nowhere, 0, {1US}, 9600, 300, 300, 1, 50))
        Assert.Null(Device.GetCorrectionTable(Nowhere, 1, 9600, 300, 1, 50))
        Assert.Null(Device.GetCalTable(Nowhere, 1, 9600, 300, 1, 50))
        Assert.False(Device.SetCalDate(Nowhere, 1, 9600, 300, 300, 1, 50, Date.Today))
        Assert.False(Device.SetForceOPmA(Nowhere, 1, 9600, 300, 300, 1, 50, 4))
        Assert.False(Device.SetForceDACOn(Nowhere, 1, 9600, 300, 300, 1, 50))
        Using Line As New TransmitterProcess
            Assert.False(Device.SetParameters(2, Line.Port, 9600, 300, 300, 1, 50, New Dictionary(Of String, String) From {{"pressure", "1"}}.ToList()))
            Assert.False(Device.WriteSingleRegister(2, Line.Port, 9600, 300, 300, 200, 7, 1, 50))
        End Using
    End Sub

    <Fact>
    Public Sub BadNumbersThrowInSetCalTableAndGiveZeroWordsInFloatToInts()
        Dim Table As DataTable = CalTable()
        Table.Rows.Add("dry", "1")
        Using Line As New TransmitterProcess
            ' Unlike the port failures above, a cell that is no number escapes SetCalTable as an
            ' InvalidCastException.
            Assert.Throws(Of InvalidCastException)(Function() Device.SetCalTable(Line.Port, 1, 9600, 300, 300, 1, 50, Table))
            Assert.Equal(New UInt16() {1}, Read(Line.Port, 0, 1))
        End Using
        Dim Low As UInt16 = 1, High As UInt16 = 1
        ' For text that is no number, FloatToInts sets both words to 0 instead of throwing, and
        ' overwrites the 1s.
        Device.FloatToInts("dry", Low, High)
        Assert.Equal({0US, 0US}, {Low, High})
    End Sub
End Class
