''' <summary>
''' Loads a one-row Stations table that has a County but no State, checks that the State column's
''' error contains the conditionally-required message, then sets State and expects the error to
''' clear.
''' </summary>
Public Class StationsTests
    <Fact>
    Public Sub CountyWithoutStateFlagsStateUntilStateIsSet()
        Dim efd As EddFormatDefinition = Edd.Load("Stations: Station_ID|County; STA-1|031")
        Dim row As DataRow = efd.Tables("Stations").Rows(0)
        Assert.Contains(Handler(efd).ErrorMessage(EddErrors.RuleConditionallyRequired), row.GetColumnError("State"))

        row("State") = "MT"
        Assert.Equal(String.Empty, row.GetColumnError("State"))
    End Sub
End Class
