Public Class CalculatorTests

    <Fact>
    Public Sub RunWithoutAnyCtFailsWithNoSourceData()
        Dim context As New CalculationContext
        Add(context, "OKO", NoCt, NoCt)
        Add(context, "Sample", NoCt, NoCt)

        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("Failure, there is no source data", result.ErrorMessage2)
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

End Class
