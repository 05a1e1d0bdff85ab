''' <summary>
''' Runs the address parser's built-in self-test and expects 28 report lines after the first, each
''' ending in ": Passed!".
''' </summary>
Public Class AddressParserTests

    <Fact>
    Public Sub EveryAddressParserSelfTestPasses()
        Dim report As String = WelvoVio.TestAddressParser.RunTests()
        Dim cases As String() = report.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Skip(1).ToArray()
        Assert.Equal(28, cases.Length)
        Assert.All(cases, Sub(line) Assert.EndsWith(": Passed!", line))
    End Sub

End Class
