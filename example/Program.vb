''' <summary>
''' Plays the host's part: reads a run file, hands the calculator a CalculationContext through
''' ICalculator.Calculate and prints all that the ResultContext holds.
''' A run file line is "Serie NAME VALUE", "Const NAME VALUE" or "NAME YELLOW GREEN" for one
''' replicate of a reagent, or one sample where NAME is "Sample"; "-" means no Ct.
''' </summary>
Public Module Program

    Public Sub Main(args As String())
        Dim context As New CalculationContext
        For Each line In IO.File.ReadAllLines(args(0))
            Dim words = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 OrElse words(0).StartsWith("#") Then Continue For
            Select Case words(0)
                Case "Serie" : context.SerieValues(words(1)) = Number(words(2))
                Case "Const" : context.ConstantValues(words(1)) = Number(words(2))
                Case Else : Add(context, words(0), Number(words(1)), Number(words(2)))
            End Select
        Next

        Dim calculator As ICalculator = New Calculator.Calculator()
        Dim result = calculator.Calculate(context)

        Console.WriteLine("RunStatus: {0}", result.RunStatus)
        Console.WriteLine("ErrorMessage1: {0}", result.ErrorMessage1)
        Console.WriteLine("ErrorMessage2: {0}", result.ErrorMessage2)
        For Each reagent In result.ReagentResults
            For index As Integer = 0 To reagent.Value.Count - 1
                PrintEndResult(reagent.Key & " " & (index + 1), reagent.Value(index))
            Next
        Next
        For index As Integer = 0 To result.SamplesResults.Count - 1
            PrintEndResult("Sample " & (index + 1), result.SamplesResults(index))
        Next
        For Each item In result.AdditionalResults
            Console.WriteLine("{0}: {1}", item.Key, Text(item.Value))
        Next
        For Each graph In result.Graphs
            Dim line As GraphComponents.GraphLine = graph.Value.Components("CalibrationLine")
            Dim points As GraphComponents.GraphPoints = graph.Value.Components("CalibrationPoints")
            Console.WriteLine("{0}: K {1}, B {2}", graph.Key, Text(line.K), Text(line.B))
            Console.WriteLine("  points: {0}", String.Join(" ", points.Points.Select(Function(p) "(" & Text(p.X) & ", " & Text(p.Y) & ")")))
        Next
    End Sub

    ''' <summary>
    ''' Adds one replicate of reagent name, or one sample where name is "Sample", with its yellow
    ''' and green Ct, to the source, processed and filtered values alike.
    ''' </summary>
    Public Sub Add(context As CalculationContext, name As String, yellow As Double, green As Double)
        Dim measurement As MeasurementContext = If(name = "Sample", New SampleMeasurementContext, New MeasurementContext)
        measurement.Points("HCV") = New PointContext
        For Each channel In {("Yellow", yellow), ("Green", green)}
            measurement.Points("HCV").Channels(channel.Item1) = New ChannelContext
            measurement.Points("HCV").Channels(channel.Item1).Values("Ct") = channel.Item2
        Next
        For Each values In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
            If name = "Sample" Then
                values.Samples.Add(measurement)
            Else
                If Not values.ReagentValues.ContainsKey(name) Then values.ReagentValues(name) = New List(Of MeasurementContext)
                values.ReagentValues(name).Add(measurement)
            End If
        Next
    End Sub

    Private Function Number(word As String) As Double
        If word = "-" Then Return Double.PositiveInfinity
        Return Double.Parse(word, CultureInfo.InvariantCulture)
    End Function

    Private Function Text(value As Double) As String
        Return value.ToString("0.####", CultureInfo.InvariantCulture)
    End Function

    Private Sub PrintEndResult(title As String, endResult As EndResult)
        Console.WriteLine(title)
        For Each test In endResult.TestResults
            Dim prefix = If(test.Value.Prefix = E_DigitalResultPrefix.Less, "<", If(test.Value.Prefix = E_DigitalResultPrefix.More, ">", ""))
            Console.WriteLine("  {0}: {1}{2}, IsError {3}, {4} / {5}", test.Key, prefix, Text(test.Value.Result), test.Value.IsError, test.Value.ErrorMessage1, test.Value.ErrorMessage2)
        Next
        Console.WriteLine("  {0}", String.Join(", ", endResult.AdditionalResults.Select(Function(item) item.Key & " " & Text(item.Value))))
    End Sub

End Module
