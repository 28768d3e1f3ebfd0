''' <summary>
''' Runs the calculator end to end through Host: each test builds a CalculationContext, mostly from
''' ValidRun, changes Ct values with SetCt or adds replicates with Add, calls Calculate and checks
''' the ResultContext. Add puts one MeasurementContext object into the source, processed and
''' filtered lists alike, so SetCt, which edits it through the filtered list, changes what all three
''' lists hold. Concentrations are read back through yellow Ct = -3.32 * log10(C) + 40 and green Ct
''' = -3.4 * log10(C) + 38. In every asserted case QuantME is HCV over VKO concentration times
''' VKOval 500, and QuantC is four times QuantME.
''' </summary>
Public Class CalculatorTests

    <Fact>
    Public Sub RunWithoutAnyCtFailsWithNoSourceData()
        ' With every Ct at NoCt (positive infinity) there is nothing measured, so the run fails
        ' before any reagent or sample gets an EndResult.
        Dim context As New CalculationContext
        Add(context, "OKO", NoCt, NoCt)
        Add(context, "Sample", NoCt, NoCt)

        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("Failure, there is no source data", result.ErrorMessage1)
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

    <Fact>
    Public Sub ValidRunGivesEveryResult()
        Dim result = Calculate(ValidRun())

        Assert.Equal(E_RunStatus.OK, result.RunStatus)
        Dim yellow = result.Graphs("YellowCalibrationChart").Components
        Dim green = result.Graphs("GreenCalibrationChart").Components
        ' The K points lie exactly on their line, so slope and intercept match to 6 digits; the X
        ' values are log10 of K1val to K3val, rounded because the logarithms need not come out as
        ' exact whole numbers.
        Assert.Equal(-3.32, yellow("CalibrationLine").K, 6)
        Assert.Equal(40, yellow("CalibrationLine").B, 6)
        Assert.Equal(New Double() {6, 5, 4}, DirectCast(yellow("CalibrationPoints"), GraphComponents.GraphPoints).Points.Select(Function(p) Math.Round(p.X, 6)))
        Assert.Equal(-3.4, green("CalibrationLine").K, 6)
        Assert.Equal(38, green("CalibrationLine").B, 6)
        Assert.Equal(1.0, result.AdditionalResults("Efficiency_HCV"))
        Assert.Equal(1.0, result.AdditionalResults("CorrelationCoeff_HCV"))
        Assert.Equal(0.97, result.AdditionalResults("Efficiency_VKO"))

        Dim sample = result.SamplesResults.Single()
        ' Yellow 26.72 gives log10 C = (26.72 - 40) / -3.32 = 4 and green 24.4 gives (24.4 - 38) /
        ' -3.4 = 4, hence 10000 each, and QuantME = 10000 / 10000 * 500 = 500.
        Assert.Equal(10000, sample.AdditionalResults("HCV_Concentration"))
        Assert.Equal(10000, sample.AdditionalResults("VKO_Concentration"))
        Assert.Equal(500, sample.TestResults("QuantME").Result)
        Assert.Equal(2000, sample.TestResults("QuantC").Result)
        Assert.False(sample.TestResults("QuantME").IsError)
        Assert.False(sample.TestResults("QuantC").IsError)
        ' PK2's yellow 23.4 reads 100000 over the same green 10000, so its QuantME is ten times
        ' that of PK1.
        For Each pk In {("PK1", 500), ("PK2", 5000)}
            Dim quantME = result.ReagentResults(pk.Item1)(0).TestResults("QuantME")
            Assert.Equal(pk.Item2, quantME.Result)
            Assert.Equal("OK", quantME.ErrorMessage1)
        Next
    End Sub

    <Fact>
    Public Sub CalibratorWithoutCtFailsItsSet()
        Dim context = ValidRun()
        ' One B calibrator without Ct fails the whole B set, yet only B2's own result is flagged
        ' as an error.
        SetCt(context, "B2", NoCt, NoCt)

        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("Calibrators B1, B2, B3 failure", result.ErrorMessage1)
        Assert.True(result.ReagentResults("B2")(0).TestResults("QuantC").IsError)
        Assert.Equal("Failure", result.ReagentResults("B2")(0).TestResults("QuantC").ErrorMessage1)
        Assert.False(result.ReagentResults("B1")(0).TestResults("QuantC").IsError)
        ' With the B set failed, both positive controls and the sample get NaN instead of a
        ' QuantME.
        For Each endResult In {result.ReagentResults("PK1")(0), result.ReagentResults("PK2")(0), result.SamplesResults(0)}
            Assert.Equal(Double.NaN, endResult.TestResults("QuantME").Result)
        Next

        ' A second failed set is appended after "; ", in ErrorMessage2 in Russian as well.
        SetCt(context, "K3", NoCt, NoCt)
        result = Calculate(context)

        Assert.Equal("Calibrators B1, B2, B3 failure; Calibrators K1, K2, K3 failure", result.ErrorMessage1)
        Assert.Equal("Сбой калибраторов B1, B2, B3; Сбой калибраторов K1, K2, K3", result.ErrorMessage2)
    End Sub

    ''' <summary>
    ''' The middle level off the line lowers |r| and leaves the slope, so the efficiency follows
    ''' from the outer levels alone.
    ''' </summary>
    <Theory>
    <InlineData("K", 22.0, 26.5, 28.0, "Failure: R^2, high efficiency.", "Сбой: R^2, завышенная эффективность.")>
    <InlineData("B", 19.0, 22.8, 26.6, "Failure: low efficiency.", "Сбой: низкая эффективность.")>
    Public Sub CalibrationLineOutsideLimitsFailsTheRun(level As String, ct1 As Double, ct2 As Double, ct3 As Double, comment1 As String, comment2 As String)
        ' K levels sit at log10 C 6, 5, 4 and B levels at 5, 4, 3. K: slope (22 - 28) / 2 = -3,
        ' |r| about 0.961, r^2 about 0.923, both under CorrCoeffMin 0.98. B: all three points lie
        ' on a slope of -3.8, so r is -1 and only the efficiency fails.
        Dim context = ValidRun()
        For Each item In {(1, ct1), (2, ct2), (3, ct3)}
            ' The channel not under test gets NoCt, as in ValidRun.
            If level = "K" Then SetCt(context, "K" & item.Item1, item.Item2, NoCt) Else SetCt(context, "B" & item.Item1, NoCt, item.Item2)
        Next

        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal(comment1, result.ErrorMessage1)
        Assert.Equal(comment2, result.ErrorMessage2)
        ' Every test of each calibrator in the failed set carries the run's messages.
        For Each name In {"1", "2", "3"}
            For Each test In result.ReagentResults(level & name)(0).TestResults.Values
                Assert.True(test.IsError)
                Assert.Equal(comment1, test.ErrorMessage1)
                Assert.Equal(comment2, test.ErrorMessage2)
            Next
        Next
        For Each endResult In {result.ReagentResults("PK1")(0), result.ReagentResults("PK2")(0), result.SamplesResults(0)}
            Assert.Equal(Double.NaN, endResult.TestResults("QuantME").Result)
        Next
    End Sub

    <Fact>
    Public Sub FlatCalibrationLineFailsTheRun()
        Dim context = ValidRun()
        ' Equal Ct at every K level gives a flat line of slope 0, which fails with the general
        ' message rather than the R^2 or efficiency ones.
        For Each name In {"K1", "K2", "K3"}
            SetCt(context, name, 30, NoCt)
        Next

        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("Calibrators failure", result.ErrorMessage1)
        Assert.Equal(Double.NaN, result.SamplesResults(0).TestResults("QuantME").Result)
    End Sub

    <Fact>
    Public Sub NegativeControlsAreCheckedEvenWhenCalibrationFailed()
        Dim context = ValidRun()
        ' B1 without Ct fails calibration, yet the controls added below are still judged.
        SetCt(context, "B1", NoCt, NoCt)
        ' OKO replicates are ValidRun's (no Ct), green 25, yellow 25; only the yellow Ct flags it.
        Add(context, "OKO", NoCt, 25)
        Add(context, "OKO", 25, NoCt)
        ' Kminus replicates are ValidRun's (no Ct), yellow 25, green 25; a Ct in either channel
        ' flags it.
        Add(context, "Kminus", 25, NoCt)
        Add(context, "Kminus", NoCt, 25)

        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal({False, False, True}, result.ReagentResults("OKO").Select(Function(item) item.TestResults("QuantC").IsError))
        Assert.Equal("ОКО failure", result.ReagentResults("OKO")(2).TestResults("QuantME").ErrorMessage1)
        Assert.Equal({False, True, True}, result.ReagentResults("Kminus").Select(Function(item) item.TestResults("QuantME").IsError))
        Assert.Equal("K- failure", result.ReagentResults("Kminus")(1).TestResults("QuantC").ErrorMessage1)

        ' A missing Kminus key and a Kminus entry of Nothing both give no Kminus results and no
        ' exception.
        For Each values In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
            values.ReagentValues.Remove("Kminus")
        Next
        Assert.False(Calculate(context).ReagentResults.ContainsKey("Kminus"))

        For Each values In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
            values.ReagentValues("Kminus") = Nothing
        Next
        Assert.False(Calculate(context).ReagentResults.ContainsKey("Kminus"))
    End Sub

    <Fact>
    Public Sub PositiveControlsAreCheckedAgainstTheirOwnBounds()
        Dim context = ValidRun()
        ' Min and max of 500 still pass PK1 at exactly 500, so the bounds include their ends;
        ' PKO2min 5001 puts PK2's 5000 out of range.
        context.SerieValues("PKO1min") = 500.0
        context.SerieValues("PKO1max") = 500.0
        context.SerieValues("PKO2min") = 5001.0
        ' This second PK1 replicate reads yellow 100000, so QuantME 5000, outside 500 to 500; each
        ' replicate is checked alone.
        Add(context, "PK1", 23.4, 24.4)

        Dim result = Calculate(context)

        Dim pk1 = result.ReagentResults("PK1")
        Assert.Equal({500.0, 5000.0}, pk1.Select(Function(item) item.TestResults("QuantME").Result))
        Assert.False(pk1(0).TestResults("QuantME").IsError)
        For Each endResult In {pk1(1), result.ReagentResults("PK2")(0)}
            For Each test In endResult.TestResults.Values
                Assert.True(test.IsError)
                Assert.Equal("Value of concentration is out of range", test.ErrorMessage1)
            Next
        Next
    End Sub

    <Fact>
    Public Sub SampleResultsAreClampedAndFlagged()
        Dim context = ValidRun()
        ' SamplesResults(0) is ValidRun's sample, so these are indices 1 to 5.
        Add(context, "Sample", 33.36, 24.4)
        Add(context, "Sample", 13.44, 27.8)
        Add(context, "Sample", NoCt, 24.4)
        Add(context, "Sample", 26.72, 31.2)
        Add(context, "Sample", 26.72, 30)

        Dim samples = Calculate(context).SamplesResults

        ' Sample 1: yellow 33.36 reads 100, QuantME 100 / 10000 * 500 = 5, given as <50. Sample 2:
        ' yellow 13.44 reads 1e8, green 27.8 reads 1000, QuantME 5e7, given as >5000000. Sample 3
        ' has no yellow Ct and gets NaN without prefix.
        For Each expected In {(1, 50.0, 200.0, E_DigitalResultPrefix.Less), (2, 5000000.0, 20000000.0, E_DigitalResultPrefix.More), (3, Double.NaN, Double.NaN, E_DigitalResultPrefix.None)}
            Dim tests = samples(expected.Item1).TestResults
            Assert.Equal(expected.Item2, tests("QuantME").Result)
            Assert.Equal(expected.Item3, tests("QuantC").Result)
            Assert.Equal(expected.Item4, tests("QuantME").Prefix)
            Assert.Equal(expected.Item4, tests("QuantC").Prefix)
        Next
        ' Green 31.2 reads 100, so QuantME = 10000 / 100 * 500 = 50000; that Ct is above
        ' VKOConstraint 30, so every test is flagged.
        Assert.Equal(50000, samples(4).TestResults("QuantME").Result)
        Assert.Equal(200000, samples(4).TestResults("QuantC").Result)
        For Each test In samples(4).TestResults.Values
            Assert.True(test.IsError)
            Assert.Equal("VKO limit value is exceeded. Rearrangement is needed.", test.ErrorMessage1)
        Next
        ' A green Ct of exactly 30 is not over VKOConstraint, so sample 5 is not flagged.
        Assert.False(samples(5).TestResults("QuantME").IsError)
    End Sub

End Class
