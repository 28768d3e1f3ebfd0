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

    <Fact>
    Public Sub ValidRunGivesEveryResult()
        Dim result = Calculate(ValidRun())

        Assert.Equal(E_RunStatus.OK, result.RunStatus)
        Dim yellow = result.Graphs("YellowCalibrationChart").Components
        Dim green = result.Graphs("GreenCalibrationChart").Components
        Assert.Equal(-3.32, yellow("CalibrationLine").K, 6)
        Assert.Equal(40, yellow("CalibrationLine").B, 6)
        Assert.Equal(New Double() {6, 5, 4}, DirectCast(yellow("CalibrationPoints"), GraphComponents.GraphPoints).Points.Select(Function(p) Math.Round(p.X, 6)))
        Assert.Equal(-3.4, green("CalibrationLine").K, 6)
        Assert.Equal(38, green("CalibrationLine").B, 6)
        Assert.Equal(1.0, result.AdditionalResults("Efficiency_HCV"))
        Assert.Equal(1.0, result.AdditionalResults("CorrelationCoeff_HCV"))
        Assert.Equal(0.97, result.AdditionalResults("Efficiency_VKO"))

        Dim sample = result.SamplesResults.Single()
        Assert.Equal(10000, sample.AdditionalResults("HCV_Concentration"))
        Assert.Equal(10000, sample.AdditionalResults("VKO_Concentration"))
        Assert.Equal(500, sample.TestResults("QuantME").Result)
        Assert.Equal(2000, sample.TestResults("QuantC").Result)
        Assert.False(sample.TestResults("QuantME").IsError)
        Assert.False(sample.TestResults("QuantC").IsError)
        For Each pk In {("PK1", 500), ("PK2", 5000)}
            Dim quantME = result.ReagentResults(pk.Item1)(0).TestResults("QuantME")
            Assert.Equal(pk.Item2, quantME.Result)
            Assert.Equal("OK", quantME.ErrorMessage1)
        Next
    End Sub

End Class
