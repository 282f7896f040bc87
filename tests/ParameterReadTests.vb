Public Class ParameterReadTests
    Private ReadOnly Device As New SF82

    ''' <summary>The Values of each parameter in the XML that GetParameters returns, by its Id.</summary>
    Private Function Read(Port As String, Node As Byte, ParamArray Names As String()) As Dictionary(Of String, String())
        Dim Xml As String = Device.GetParameters(Node, Port, 9600, 300, 1, 50, Names)
        ' ToDictionary throws on a repeated key, so one call must not pass the same name twice.
        Return XDocument.Parse(Xml).Root.Elements("Parameter").ToDictionary(
            Function(p) p.Attribute("Id").Value, Function(p) p.Descendants("Value").Select(Function(v) v.Value).ToArray())
    End Function

    <Fact>
    Public Sub GetParametersFormatsEachNameFromItsRegisters()
        ' -12.5 is C1480000; status bits 0 and 14 are set.
        Using Line As New TransmitterProcess("2=26", "3=5", "4=1234", "6=2021", "7=3", "8=25", "14=16385", "17=49480", "100=1")
            Dim Values = Read(Line.Port, 1, "dp", "serial number", "firmware", "last cal date", "temperature unit", "status")
            Assert.Equal({"-12.5"}, Values("dp"))
            Assert.Equal({"1A-005"}, Values("serial number"))
            Assert.Equal({"1.234"}, Values("firmware"))
            Assert.Equal({"25-Mar-21"}, Values("last cal date"))
            Assert.Equal({"1"}, Values("temperature unit"))
            Assert.Equal({"Dp sensor short cct.", "Memory fault"}, Values("status"))
        End Using
    End Sub

    <Fact>
    Public Sub EveryAliasOfANameGivesTheSameValue()
        ' 16712 is 4148 hex, so registers 17 and 18 together hold 12.5.
        Using Line As New TransmitterProcess("17=16712")
            Dim Values = Read(Line.Port, 1, "address", "node", "adr", "slave", "slave id", "addr", "dew point", "dp")
            Assert.All({"address", "node", "adr", "slave", "slave id", "addr"}, Sub(Name) Assert.Equal({"1"}, Values(Name)))
            Assert.Equal({"12.5"}, Values("dew point"))
            Assert.Equal({"12.5"}, Values("dp"))
        End Using
    End Sub

    <Fact>
    Public Sub NamesFarApartAreReadInBlocks()
        ' Registers 0, 14, 110, 123 and 3000-3001 are too far apart for one read of at most 123 (MaxRegsPerRead).
        Using Line As New TransmitterProcess("14=16", "110=3", "123=4", "3000=16320")
            Dim Values = Read(Line.Port, 1, "address", "status", "analog output param", "analog o/p temp sensor fault", "aout cal low")
            Assert.Equal({"1"}, Values("address"))
            Assert.Equal({"Analog o/p under-range"}, Values("status"))
            Assert.Equal({"ppmV"}, Values("analog output param"))
            Assert.Equal({"20mA"}, Values("analog o/p temp sensor fault"))
            Assert.Equal({"1.50000"}, Values("aout cal low"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownNamesThrowAndSilentNodesGiveNothing()
        Dim Nowhere As String = Path.Combine(Path.GetTempPath(), "nothing-listens.sock")
        ' The unknown name throws even on a port that cannot be opened, instead of giving Nothing
        ' as the silent node does below.
        Assert.Throws(Of ArgumentNullException)(Function() Device.GetParameters(1, Nowhere, 9600, 300, 1, 50, {"id", "no such name"}))
        Using Line As New TransmitterProcess
            Assert.Null(Device.GetParameters(2, Line.Port, 9600, 300, 1, 50, {"id"}))
        End Using
    End Sub
End Class
