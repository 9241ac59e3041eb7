''' <summary>
''' With the registry key removed, the program must show only the invalid-information box and end
''' after OK.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub WithNoUpdateSettingsTheProgramSaysSoAndEnds()
        SetSettings(Nothing, Nothing, Nothing)
        Assert.Equal({"Virtual Desk (Live Update): Invalid Update Information"}, Run(False, "OK"))
    End Sub
End Class
