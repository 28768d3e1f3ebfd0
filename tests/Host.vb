''' <summary>
''' Fills a CalculationContext the way the host does, through the example's Add, and hands it
''' to the calculator through ICalculator.
''' </summary>
Friend Module Host
    Public Const NoCt As Double = Double.PositiveInfinity

    ''' <summary>
    ''' The valid run: the K points lie on Ct = -3.32 * log10(C) + 40 and the B points on
    ''' Ct = -3.4 * log10(C) + 38, so PK1 and the sample come out at QuantME 500 and PK2 at 5000.
    ''' </summary>
    Public Function ValidRun() As CalculationContext
        Dim context As New CalculationContext
        For Each item In {("K1val", 1000000.0), ("K2val", 100000.0), ("K3val", 10000.0), ("B1val", 100000.0), ("B2val", 10000.0), ("B3val", 1000.0),
                          ("VKOval", 500.0), ("PKO1min", 100.0), ("PKO1max", 1000.0), ("PKO2min", 1000.0), ("PKO2max", 10000.0)}
            context.SerieValues(item.Item1) = item.Item2
        Next
        For Each item In {("CorrCoeffMin", 0.98), ("EfficiencyMin", 0.9), ("EfficiencyMax", 1.1), ("VKOConstraint", 30.0)}
            context.ConstantValues(item.Item1) = item.Item2
        Next
        Add(context, "K1", 20.08, NoCt)
        Add(context, "K2", 23.4, NoCt)
        Add(context, "K3", 26.72, NoCt)
        Add(context, "B1", NoCt, 21.0)
        Add(context, "B2", NoCt, 24.4)
        Add(context, "B3", NoCt, 27.8)
        Add(context, "OKO", NoCt, NoCt)
        Add(context, "Kminus", NoCt, NoCt)
        Add(context, "PK1", 26.72, 24.4)
        Add(context, "PK2", 23.4, 24.4)
        Add(context, "Sample", 26.72, 24.4)
        Return context
    End Function

    ''' <summary>Sets the Ct values of the first replicate of a reagent, or of the first sample.</summary>
    Public Sub SetCt(context As CalculationContext, name As String, yellow As Double, green As Double)
        Dim measurement As MeasurementContext = If(name = "Sample", context.FilteredMeasuredValues.Samples(0), context.FilteredMeasuredValues.ReagentValues(name)(0))
        measurement.Points("HCV").Channels("Yellow").Values("Ct") = yellow
        measurement.Points("HCV").Channels("Green").Values("Ct") = green
    End Sub

    Public Function Calculate(context As CalculationContext) As ResultContext
        Dim calculator As ICalculator = New Calculator.Calculator()
        Return calculator.Calculate(context)
    End Function
End Module
