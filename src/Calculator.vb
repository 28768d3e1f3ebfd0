Imports CalculationLib
Imports System.Text
Imports NumericalMethods.Approximation
''' <summary>
''' Each Calculate call builds every object it uses from scratch and keeps nothing on the instance,
''' so one Calculator object can serve any number of runs in sequence.
''' </summary>
Public Class Calculator
	Implements ICalculator

       ''' <summary>
       ''' Copies the host's loosely typed context into typed data, runs ExecuteCalculate, and
       ''' writes the results back under fixed string keys. The keys ("PK1", "HCV", "Green", "Ct"
       ''' and so on) must match the host's. A key the context lacks silently leaves the default.
       ''' </summary>
       Public Function Calculate(context As CalculationContext) As ResultContext Implements ICalculator.Calculate

           ' A serie value absent from the context stays 0. CDbl throws on a value it cannot
           ' convert, so one bad entry aborts the whole calculation.
           Dim serieValues As New SerieData
           ' CDbl converts whatever object the host stored. A boxed Double is unboxed directly,
           ' Nothing becomes 0, and a string is parsed with the current culture's number format,
           ' so the same text can read differently under different regional settings.
           If context.SerieValues.ContainsKey("K1val") Then serieValues.K1val = CDbl(context.SerieValues("K1val"))
           ' K1val..K3val are the nominal concentrations of the three yellow calibrator levels.
           ' ExecuteCalculate turns each one into the X of its chart points with Math.Log10, so a
           ' K2val of 100000 places every K2 replicate at X = 5.
           If context.SerieValues.ContainsKey("K2val") Then serieValues.K2val = CDbl(context.SerieValues("K2val"))
           If context.SerieValues.ContainsKey("K3val") Then serieValues.K3val = CDbl(context.SerieValues("K3val"))
           ' PKO2min and PKO2max bound the QuantME of PK2 replicates. Each key writes only its own
           ' field, so the order of these loads has no effect on the result.
           If context.SerieValues.ContainsKey("PKO2max") Then serieValues.PKO2max = CDbl(context.SerieValues("PKO2max"))
           ' B1val..B3val are the nominal concentrations of the green calibrator levels. They play
           ' the same role for the green line that K1val..K3val play for the yellow one.
           If context.SerieValues.ContainsKey("B1val") Then serieValues.B1val = CDbl(context.SerieValues("B1val"))
           ' PKO1min and PKO1max are the inclusive QuantME bounds for PK1 replicates. CalculatePK
           ' compares them with the rounded but unclamped quantME.
           If context.SerieValues.ContainsKey("PKO1max") Then serieValues.PKO1max = CDbl(context.SerieValues("PKO1max"))
           If context.SerieValues.ContainsKey("B3val") Then serieValues.B3val = CDbl(context.SerieValues("B3val"))
           If context.SerieValues.ContainsKey("B2val") Then serieValues.B2val = CDbl(context.SerieValues("B2val"))
           If context.SerieValues.ContainsKey("PKO1min") Then serieValues.PKO1min = CDbl(context.SerieValues("PKO1min"))
           If context.SerieValues.ContainsKey("PKO2min") Then serieValues.PKO2min = CDbl(context.SerieValues("PKO2min"))
           ' VKOval becomes the coeff multiplier in quantME. If the key is missing it stays 0,
           ' every quantME computes to 0 or NaN, and every PK and sample result is then reported
           ' as NaN.
           If context.SerieValues.ContainsKey("VKOval") Then serieValues.VKOval = CDbl(context.SerieValues("VKOval"))

           ' A limit absent from the context stays 0. A 0 CorrCoeffMin or EfficiencyMin accepts
           ' everything, a 0 EfficiencyMax rejects any positive efficiency, and a 0 VKOConstraint
           ' flags every positive VKO Ct.
           Dim constValues As New ConstData
           ' The constants use the same containment pattern as the serie values. A missing key
           ' leaves 0, and a value CDbl cannot convert throws before any calculation starts.
           If context.ConstantValues.ContainsKey("LinearityMin") Then constValues.LinearityMin = CDbl(context.ConstantValues("LinearityMin"))
           ' VKOConstraint is compared with each sample's green Ct in CalculateEndResult. The PK
           ' controls go through CalculatePK instead, so this limit never flags them.
           If context.ConstantValues.ContainsKey("VKOConstraint") Then constValues.VKOConstraint = CDbl(context.ConstantValues("VKOConstraint"))
           If context.ConstantValues.ContainsKey("LinearityMax") Then constValues.LinearityMax = CDbl(context.ConstantValues("LinearityMax"))
           ' CorrCoeffMin is checked against the absolute correlation of each calibration line.
           ' With 0.98, a line whose r is -0.975 fails and one whose r is -0.985 passes.
           If context.ConstantValues.ContainsKey("CorrCoeffMin") Then constValues.CorrCoeffMin = CDbl(context.ConstantValues("CorrCoeffMin"))
           ' EfficiencyMax and EfficiencyMin bound the two-decimal efficiency of both lines. With
           ' limits 0.9 and 1.1, the efficiency 1.00 given by a slope of -3.3219 passes on both
           ' sides.
           If context.ConstantValues.ContainsKey("EfficiencyMax") Then constValues.EfficiencyMax = CDbl(context.ConstantValues("EfficiencyMax"))
           If context.ConstantValues.ContainsKey("EfficiencyMin") Then constValues.EfficiencyMin = CDbl(context.ConstantValues("EfficiencyMin"))

           ' Source copy of the run. It has the same shape as the processed and filtered copies
           ' built below.
           Dim srcRunResults As New RunResultsData

           ' A reagent absent from the context, or present as Nothing or with an empty list, leaves
           ' its array Nothing. ExecuteCalculate reads Nothing as "reagent not on this run".
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("PK1") AndAlso (context.SourceMeasuredValues.ReagentValues("PK1") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("PK1").Count > 0) Then
               ' Count - 1 is the VB upper bound, so the array holds exactly one entry per
               ' replicate.
               srcRunResults.Reagents.PK1 = New MeasureData(context.SourceMeasuredValues.ReagentValues("PK1").Count - 1) {}
               ' indx is declared inside the If block, so each reagent block gets its own counter
               ' starting at 0, and the same name can be declared again in every block without a
               ' clash.
               Dim indx As Integer = 0
               ' The For Each walks the context list in its own order while indx counts up
               ' alongside it, so replicate n of the list lands in array slot n. The array was
               ' sized from Count, so the two stay in step as long as the list yields exactly
               ' Count items.
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("PK1")
                   ' Every replicate gets an entry even without an "HCV" point, so array indices
                   ' stay aligned with the context list.
                   srcRunResults.Reagents.PK1(indx) = New MeasureData
                   ' Only the "HCV" point is read, and any other point a replicate carries is
                   ' ignored. A replicate without this point keeps both channel Cts at the Double
                   ' default 0, which the later Ct checks treat as a measured Ct, not as a missing
                   ' one.
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       ' Each channel is copied on its own. A replicate can therefore have a green
                       ' Ct and no yellow one, and the channel without a key keeps 0.
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           ' Positive infinity in this value is what later means "no Ct".
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.PK1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           ' DirectCast requires the stored object to be a Double array; any
                           ' other type throws InvalidCastException.
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.PK1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       ' The yellow channel is the HCV signal; the green one above is the VKO
                       ' signal.
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           ' The same two keys are read for the yellow channel. A Ct stored as
                           ' Nothing converts to 0 through CDbl, which is not positive infinity
                           ' and so counts as a measured Ct downstream.
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.PK1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           ' DirectCast hands back the stored array itself rather than a copy, so
                           ' the data object and the context share one fluorescence array.
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.PK1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   ' The counter advances for every replicate, including those without an "HCV"
                   ' point, so a replicate with no data never shifts later replicates into the
                   ' wrong slot.
                   indx += 1
               Next
           End If

           ' PK2 is filled exactly like PK1. The two are told apart only later, where PK1 is
           ' checked against PKO1min..PKO1max and PK2 against PKO2min..PKO2max.
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("PK2") AndAlso (context.SourceMeasuredValues.ReagentValues("PK2") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("PK2").Count > 0) Then
               ' The guard above ensures Count is at least 1 here, so this upper bound is never
               ' below 0. An empty list takes the other path and leaves PK2 Nothing.
               srcRunResults.Reagents.PK2 = New MeasureData(context.SourceMeasuredValues.ReagentValues("PK2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("PK2")
                   ' A new MeasureData builds its PointData and both ChannelData objects in its
                   ' field initialisers, so the Ct writes below never meet a Nothing channel.
                   srcRunResults.Reagents.PK2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.PK2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.PK2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.PK2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.PK2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' OKO replicates are copied the same way, with both channels. Later only their yellow
           ' Ct decides pass or fail, while the green Ct is only reported.
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("OKO") AndAlso (context.SourceMeasuredValues.ReagentValues("OKO") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("OKO").Count > 0) Then
               srcRunResults.Reagents.OKO = New MeasureData(context.SourceMeasuredValues.ReagentValues("OKO").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("OKO")
                   ' As in every block, the entry exists before any key check, so an OKO replicate
                   ' with no points still produces a result entry later.
                   srcRunResults.Reagents.OKO(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.OKO(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.OKO(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.OKO(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.OKO(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' K1 is the first yellow calibrator level. The yellow Ct of each K1 replicate becomes a
           ' chart Y against log10(K1val), and its green Ct is only carried along for reporting.
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("K1") AndAlso (context.SourceMeasuredValues.ReagentValues("K1") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("K1").Count > 0) Then
               srcRunResults.Reagents.K1 = New MeasureData(context.SourceMeasuredValues.ReagentValues("K1").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("K1")
                   srcRunResults.Reagents.K1(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.K1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.K1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.K1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.K1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' K2 follows the same path as K1. All three K levels feed one shared yellow regression,
           ' so their replicate counts need not match.
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("K2") AndAlso (context.SourceMeasuredValues.ReagentValues("K2") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("K2").Count > 0) Then
               srcRunResults.Reagents.K2 = New MeasureData(context.SourceMeasuredValues.ReagentValues("K2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("K2")
                   srcRunResults.Reagents.K2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.K2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.K2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.K2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.K2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' K3 completes the yellow calibrator set. If a K level is missing here, only the source
           ' copy lacks it; the fit uses the filtered copy.
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("K3") AndAlso (context.SourceMeasuredValues.ReagentValues("K3") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("K3").Count > 0) Then
               srcRunResults.Reagents.K3 = New MeasureData(context.SourceMeasuredValues.ReagentValues("K3").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("K3")
                   srcRunResults.Reagents.K3(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.K3(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.K3(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.K3(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.K3(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' B1 starts the green calibrator levels. Their green Ct values are later fitted against
           ' log10(B1val), log10(B2val) and log10(B3val).
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("B1") AndAlso (context.SourceMeasuredValues.ReagentValues("B1") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("B1").Count > 0) Then
               srcRunResults.Reagents.B1 = New MeasureData(context.SourceMeasuredValues.ReagentValues("B1").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("B1")
                   srcRunResults.Reagents.B1(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.B1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.B1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.B1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.B1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' B2 is filled the same way as B1. Its green Ct values land on the green chart between
           ' the B1 and B3 points.
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("B2") AndAlso (context.SourceMeasuredValues.ReagentValues("B2") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("B2").Count > 0) Then
               srcRunResults.Reagents.B2 = New MeasureData(context.SourceMeasuredValues.ReagentValues("B2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("B2")
                   srcRunResults.Reagents.B2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.B2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.B2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.B2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.B2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' B3 is the last green calibrator level. As with the K levels, an absent B level simply
           ' leaves its array Nothing.
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("B3") AndAlso (context.SourceMeasuredValues.ReagentValues("B3") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("B3").Count > 0) Then
               srcRunResults.Reagents.B3 = New MeasureData(context.SourceMeasuredValues.ReagentValues("B3").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("B3")
                   srcRunResults.Reagents.B3(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.B3(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.B3(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.B3(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.B3(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Kminus is copied only when present. Unlike PK1, PK2 and OKO, ExecuteCalculate
           ' tolerates its absence from the filtered data.
           If context.SourceMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso (context.SourceMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Kminus").Count > 0) Then
               srcRunResults.Reagents.Kminus = New MeasureData(context.SourceMeasuredValues.ReagentValues("Kminus").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.SourceMeasuredValues.ReagentValues("Kminus")
                   srcRunResults.Reagents.Kminus(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.Kminus(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.Kminus(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            srcRunResults.Reagents.Kminus(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            srcRunResults.Reagents.Kminus(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' The sample list must exist because its Count is read directly. With no samples, the
           ' upper bound is -1 and the array is empty, so every later sample loop does nothing.
           srcRunResults.Samples = New SampleMeasureData(context.SourceMeasuredValues.Samples.Count - 1) {}
           ' index is declared at method level, unlike the block-scoped indx counters, because the
           ' same variable drives all three sample loops.
           Dim index As Integer = 0
           ' Samples have no presence guard like the reagents have. Each entry in the list becomes
           ' one SampleMeasureData, even when it carries no "HCV" point.
           For Each MeasureContext In context.SourceMeasuredValues.Samples
               ' SampleMeasureData inherits the HCV point from MeasureData, so the Ct copying
               ' below is the same as for the reagents.
               srcRunResults.Samples(index) = New SampleMeasureData
               ' Age and Sex are assigned straight across, with no conversion or range check.
               srcRunResults.Samples(index).Age = MeasureContext.Age
               srcRunResults.Samples(index).Sex = MeasureContext.Sex
               ' Only "NotDetermined" is mapped. Any other text leaves the enum default, which is
               ' also NotDetermined (0).
               If MeasureContext.Biomaterial = "NotDetermined" Then srcRunResults.Samples(index).Biomaterial = E_Biomaterials.NotDetermined
               ' A sample without an "HCV" point keeps both Cts at 0 and so counts as having data
               ' in ExecuteCalculate's presence scan.
               If MeasureContext.Points.ContainsKey("HCV") Then
                   If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                       If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                        srcRunResults.Samples(index).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                       If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                        srcRunResults.Samples(index).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                   End If
                   If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                       If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                        srcRunResults.Samples(index).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                       If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                        srcRunResults.Samples(index).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                   End If
               End If

               ' index ends equal to the sample count, which is why the next sample loop must
               ' start by resetting it.
               index += 1
           Next

           ' Processed copy, filled the same way as the source copy.
           Dim processedRunResults As New RunResultsData

           ' The processed copy reads context.ProcessedMeasuredValues, which must itself exist
           ' along with its ReagentValues dictionary. Only the individual reagent entries may be
           ' missing.
           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("PK1") AndAlso (context.ProcessedMeasuredValues.ReagentValues("PK1") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("PK1").Count > 0) Then
               processedRunResults.Reagents.PK1 = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("PK1").Count - 1) {}
               ' Each processed block again declares its own indx, sharing no state with the
               ' source blocks above.
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("PK1")
                   processedRunResults.Reagents.PK1(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.PK1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.PK1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.PK1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.PK1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' PK2 in the processed copy follows the same rules as in the source copy: present with
           ' at least one replicate, or left Nothing.
           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("PK2") AndAlso (context.ProcessedMeasuredValues.ReagentValues("PK2") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("PK2").Count > 0) Then
               processedRunResults.Reagents.PK2 = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("PK2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("PK2")
                   processedRunResults.Reagents.PK2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.PK2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.PK2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.PK2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.PK2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' The processed OKO array is sized from the processed list, so it may hold a different
           ' number of replicates than the source OKO array.
           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("OKO") AndAlso (context.ProcessedMeasuredValues.ReagentValues("OKO") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("OKO").Count > 0) Then
               processedRunResults.Reagents.OKO = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("OKO").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("OKO")
                   processedRunResults.Reagents.OKO(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.OKO(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.OKO(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.OKO(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.OKO(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' The processed K1 block reads the same "HCV", "Green" and "Yellow" keys as every other
           ' block. A key renamed in one block must be renamed in all thirty reagent blocks and
           ' the three sample loops.
           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("K1") AndAlso (context.ProcessedMeasuredValues.ReagentValues("K1") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("K1").Count > 0) Then
               processedRunResults.Reagents.K1 = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("K1").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("K1")
                   processedRunResults.Reagents.K1(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.K1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.K1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.K1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.K1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("K2") AndAlso (context.ProcessedMeasuredValues.ReagentValues("K2") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("K2").Count > 0) Then
               processedRunResults.Reagents.K2 = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("K2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("K2")
                   processedRunResults.Reagents.K2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.K2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.K2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.K2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.K2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("K3") AndAlso (context.ProcessedMeasuredValues.ReagentValues("K3") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("K3").Count > 0) Then
               processedRunResults.Reagents.K3 = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("K3").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("K3")
                   processedRunResults.Reagents.K3(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.K3(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.K3(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.K3(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.K3(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' The processed B1 copy mirrors the source one, including the 0 Ct left by a replicate
           ' without keys.
           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("B1") AndAlso (context.ProcessedMeasuredValues.ReagentValues("B1") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("B1").Count > 0) Then
               processedRunResults.Reagents.B1 = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("B1").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("B1")
                   processedRunResults.Reagents.B1(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.B1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.B1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.B1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.B1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("B2") AndAlso (context.ProcessedMeasuredValues.ReagentValues("B2") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("B2").Count > 0) Then
               processedRunResults.Reagents.B2 = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("B2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("B2")
                   processedRunResults.Reagents.B2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.B2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.B2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.B2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.B2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("B3") AndAlso (context.ProcessedMeasuredValues.ReagentValues("B3") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("B3").Count > 0) Then
               processedRunResults.Reagents.B3 = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("B3").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("B3")
                   processedRunResults.Reagents.B3(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.B3(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.B3(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.B3(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.B3(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' The processed Kminus array stays Nothing when the processed data has no Kminus entry
           ' or an empty list.
           If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso (context.ProcessedMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Kminus").Count > 0) Then
               processedRunResults.Reagents.Kminus = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("Kminus").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.ProcessedMeasuredValues.ReagentValues("Kminus")
                   processedRunResults.Reagents.Kminus(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.Kminus(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.Kminus(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            processedRunResults.Reagents.Kminus(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            processedRunResults.Reagents.Kminus(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' The processed sample array is sized independently of the source one, so the three
           ' copies may hold different sample counts. Nothing in this method compares those
           ' counts.
           processedRunResults.Samples = New SampleMeasureData(context.ProcessedMeasuredValues.Samples.Count - 1) {}
           ' The sample index is shared with the source loop and must be reset here.
           index = 0
           ' Each processed sample is a new object, so changes to one copy never affect the
           ' matching sample in the other copies.
           For Each MeasureContext In context.ProcessedMeasuredValues.Samples
               processedRunResults.Samples(index) = New SampleMeasureData
               processedRunResults.Samples(index).Age = MeasureContext.Age
               processedRunResults.Samples(index).Sex = MeasureContext.Sex
               If MeasureContext.Biomaterial = "NotDetermined" Then processedRunResults.Samples(index).Biomaterial = E_Biomaterials.NotDetermined
               If MeasureContext.Points.ContainsKey("HCV") Then
                   If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                       If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                        processedRunResults.Samples(index).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                       If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                        processedRunResults.Samples(index).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                   End If
                   If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                       If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                        processedRunResults.Samples(index).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                       If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                        processedRunResults.Samples(index).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                   End If
               End If

               index += 1
           Next

           ' Filtered copy. This is the one ExecuteCalculate calculates from.
           Dim filteredRunResults As New RunResultsData

           ' The "Count > 0" guard treats an empty PK1 list like a missing one, and in the
           ' filtered copy that leaves PK1 Nothing for ExecuteCalculate.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("PK1") AndAlso (context.FilteredMeasuredValues.ReagentValues("PK1") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("PK1").Count > 0) Then
               filteredRunResults.Reagents.PK1 = New MeasureData(context.FilteredMeasuredValues.ReagentValues("PK1").Count - 1) {}
               Dim indx As Integer = 0
               ' Each filtered PK1 replicate later goes through CalculatePK, which quantifies it
               ' with both calibration lines and range-checks its QuantME.
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("PK1")
                   filteredRunResults.Reagents.PK1(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.PK1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.PK1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.PK1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.PK1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Filtered PK2 replicates are quantified exactly like PK1 but checked against the PKO2
           ' bounds.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("PK2") AndAlso (context.FilteredMeasuredValues.ReagentValues("PK2") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("PK2").Count > 0) Then
               filteredRunResults.Reagents.PK2 = New MeasureData(context.FilteredMeasuredValues.ReagentValues("PK2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("PK2")
                   filteredRunResults.Reagents.PK2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.PK2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.PK2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.PK2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.PK2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Filtered OKO replicates go to CalculateOKO, which ignores the calibration lines.
           ' Their results therefore do not depend on whether calibration succeeded.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("OKO") AndAlso (context.FilteredMeasuredValues.ReagentValues("OKO") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("OKO").Count > 0) Then
               filteredRunResults.Reagents.OKO = New MeasureData(context.FilteredMeasuredValues.ReagentValues("OKO").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("OKO")
                   filteredRunResults.Reagents.OKO(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.OKO(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.OKO(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.OKO(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.OKO(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Each filtered K1 replicate becomes one yellow calibration point. A replicate without
           ' an "HCV" point enters the fit at Y = 0, because 0 is not positive infinity and so
           ' does not set kFailure.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("K1") AndAlso (context.FilteredMeasuredValues.ReagentValues("K1") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("K1").Count > 0) Then
               filteredRunResults.Reagents.K1 = New MeasureData(context.FilteredMeasuredValues.ReagentValues("K1").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("K1")
                   filteredRunResults.Reagents.K1(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.K1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.K1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.K1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.K1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Filtered K2 replicates join the same yellow fit as K1 and K3. A second replicate with
           ' a different Ct at the same X widens the scatter the correlation check sees.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("K2") AndAlso (context.FilteredMeasuredValues.ReagentValues("K2") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("K2").Count > 0) Then
               filteredRunResults.Reagents.K2 = New MeasureData(context.FilteredMeasuredValues.ReagentValues("K2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("K2")
                   filteredRunResults.Reagents.K2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.K2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.K2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.K2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.K2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Filtered K3 completes the yellow fit. With all three K levels missing, the yellow fit
           ' receives no points and kFailure stays False.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("K3") AndAlso (context.FilteredMeasuredValues.ReagentValues("K3") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("K3").Count > 0) Then
               filteredRunResults.Reagents.K3 = New MeasureData(context.FilteredMeasuredValues.ReagentValues("K3").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("K3")
                   filteredRunResults.Reagents.K3(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.K3(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.K3(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.K3(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.K3(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Filtered B1 replicates become green calibration points. A green Ct of positive
           ' infinity on any one of them fails the whole B set.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("B1") AndAlso (context.FilteredMeasuredValues.ReagentValues("B1") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("B1").Count > 0) Then
               filteredRunResults.Reagents.B1 = New MeasureData(context.FilteredMeasuredValues.ReagentValues("B1").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("B1")
                   filteredRunResults.Reagents.B1(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.B1(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.B1(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.B1(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.B1(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Filtered B2 follows B1. Its points sit at log10(B2val) on the green chart.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("B2") AndAlso (context.FilteredMeasuredValues.ReagentValues("B2") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("B2").Count > 0) Then
               filteredRunResults.Reagents.B2 = New MeasureData(context.FilteredMeasuredValues.ReagentValues("B2").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("B2")
                   filteredRunResults.Reagents.B2(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.B2(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.B2(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.B2(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.B2(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' Filtered B3 is the last input to the green fit.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("B3") AndAlso (context.FilteredMeasuredValues.ReagentValues("B3") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("B3").Count > 0) Then
               filteredRunResults.Reagents.B3 = New MeasureData(context.FilteredMeasuredValues.ReagentValues("B3").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("B3")
                   filteredRunResults.Reagents.B3(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.B3(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.B3(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.B3(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.B3(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' When Kminus is absent from the filtered copy, ExecuteCalculate skips it in the
           ' presence scan and produces no Kminus results.
           If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso (context.FilteredMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Kminus").Count > 0) Then
               filteredRunResults.Reagents.Kminus = New MeasureData(context.FilteredMeasuredValues.ReagentValues("Kminus").Count - 1) {}
               Dim indx As Integer = 0
               For Each MeasureContext In context.FilteredMeasuredValues.ReagentValues("Kminus")
                   filteredRunResults.Reagents.Kminus(indx) = New MeasureData
                   If MeasureContext.Points.ContainsKey("HCV") Then
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.Kminus(indx).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.Kminus(indx).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                       End If
                       If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                            filteredRunResults.Reagents.Kminus(indx).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                           If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                            filteredRunResults.Reagents.Kminus(indx).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                       End If
                   End If
                   indx += 1
               Next
           End If

           ' The filtered sample list must also exist. ExecuteCalculate indexes it without a
           ' Nothing check.
           filteredRunResults.Samples = New SampleMeasureData(context.FilteredMeasuredValues.Samples.Count - 1) {}
           ' Without this reset, index would still hold the processed sample count. With 3
           ' processed and 3 filtered samples, it would start at 3, and the first write would hit
           ' slot 3 of a 0..2 array and throw IndexOutOfRangeException.
           index = 0
           ' Filtered samples are the ones that get quantified, and their order here is the order
           ' in which Calculate emits sample results.
           For Each MeasureContext In context.FilteredMeasuredValues.Samples
               filteredRunResults.Samples(index) = New SampleMeasureData
               filteredRunResults.Samples(index).Age = MeasureContext.Age
               filteredRunResults.Samples(index).Sex = MeasureContext.Sex
               If MeasureContext.Biomaterial = "NotDetermined" Then filteredRunResults.Samples(index).Biomaterial = E_Biomaterials.NotDetermined
               If MeasureContext.Points.ContainsKey("HCV") Then
                   If MeasureContext.Points("HCV").Channels.ContainsKey("Green") Then
                       If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("Ct") Then _
                        filteredRunResults.Samples(index).HCV.Green.Ct = CDbl(MeasureContext.Points("HCV").Channels("Green").Values("Ct"))
                       If MeasureContext.Points("HCV").Channels("Green").Values.ContainsKey("FluorescenceValues") Then _
                        filteredRunResults.Samples(index).HCV.Green.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Green").Values("FluorescenceValues"), Double())
                   End If
                   If MeasureContext.Points("HCV").Channels.ContainsKey("Yellow") Then
                       If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("Ct") Then _
                        filteredRunResults.Samples(index).HCV.Yellow.Ct = CDbl(MeasureContext.Points("HCV").Channels("Yellow").Values("Ct"))
                       If MeasureContext.Points("HCV").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then _
                        filteredRunResults.Samples(index).HCV.Yellow.FluorescenceValues = DirectCast(MeasureContext.Points("HCV").Channels("Yellow").Values("FluorescenceValues"), Double())
                   End If
               End If

               ' After this loop, index equals the filtered sample count, which matches the length
               ' of the sample results ExecuteCalculate returns.
               index += 1
           Next

           ' All three copies are built before this call. ExecuteCalculate writes only into its
           ' own new EndResultsData and does not change the copies passed in.
           Dim measureResults As EndResultsData = ExecuteCalculate(serieValues, constValues, srcRunResults, processedRunResults, filteredRunResults)

           ' Every value placed in results below comes from measureResults. No input value is
           ' copied into it directly.
           Dim results As New ResultContext()

           ' Status and comments are copied as produced: RunComment1 goes to ErrorMessage1 and
           ' RunComment2 to ErrorMessage2.
           results.RunStatus = measureResults.RunStatus
           ' RunComment1 holds the English text and RunComment2 the Russian one, so ErrorMessage1
           ' and ErrorMessage2 keep that split. On a run without any failure both stay Nothing,
           ' because no success text is ever written to the run comments.
           results.ErrorMessage1 = measureResults.RunComment1
           results.ErrorMessage2 = measureResults.RunComment2

           'Результаты реагентов
           Dim EndResults As EndResult

           ' Only reagents that received a result array are emitted. After the "no source data"
           ' return, none are.
           If measureResults.Reagents.PK1 IsNot Nothing Then
               ' The list is registered in results before it is filled. Because List is a
               ' reference type, the entries added in the loop below are visible through
               ' results.ReagentResults.
               Dim reagentsResults As New List(Of EndResult)
               ' Add expects the key to be absent, unlike the ContainsKey pattern used for the
               ' inner dictionaries. Each reagent key is added at most once in this method.
               results.ReagentResults.Add("PK1", reagentsResults)

               If measureResults.Reagents.PK1 IsNot Nothing Then
                   ' Results are added in input order, so the n-th entry matches the n-th
                   ' replicate of this reagent in the context.
                   For Each item In measureResults.Reagents.PK1
                       ' One EndResult is created per replicate and appended before its fields are
                       ' set, relying on the same reference behaviour as the list.
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       ' The whole DigitalTestResult object is stored, so Result, Prefix, IsError
                       ' and both messages reach the host together.
                       If item.QuantC IsNot Nothing Then
                           ' The ContainsKey branch avoids a duplicate-key exception if a new
                           ' EndResult already carries a "QuantC" entry. Either way, the entry
                           ' ends up holding this item's QuantC.
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       ' QuantME is stored under its own key, so the host can read the two scales
                       ' separately. QuantC is four times QuantME before clamping.
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       ' Concentrations and Ct values are always written, even when NaN or
                       ' positive infinity, so consumers must handle non-finite numbers.
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           ' For calibrators and the two controls this value is NaN. For PK rows
                           ' it is the rounded yellow-line concentration, or NaN when calibration
                           ' failed.
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           ' VKO_Concentration is the rounded green-line concentration. It is 0
                           ' for a replicate whose green Ct is positive infinity under a falling
                           ' line.
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           ' HCV_Ct is the yellow Ct as copied from the context: positive infinity
                           ' for no Ct, and 0 when the context had no Ct key.
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           ' VKO_Ct is the green Ct, reported for every reagent, including those
                           ' whose result does not depend on it.
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' PK2 rows are emitted with the same keys as PK1, so the host can read both controls
           ' with one routine.
           If measureResults.Reagents.PK2 IsNot Nothing Then
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("PK2", reagentsResults)

               If measureResults.Reagents.PK2 IsNot Nothing Then
                   For Each item In measureResults.Reagents.PK2
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' OKO rows always have NaN results. Their outcome is carried only by the IsError flag
           ' and the messages on QuantC and QuantME.
           If measureResults.Reagents.OKO IsNot Nothing Then
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("OKO", reagentsResults)

               If measureResults.Reagents.OKO IsNot Nothing Then
                   For Each item In measureResults.Reagents.OKO
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' K1 rows carry the "OK" or "Failure" flags set when their points were added. A
           ' rejected yellow line replaces those flags with the run comment.
           If measureResults.Reagents.K1 IsNot Nothing Then
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("K1", reagentsResults)

               If measureResults.Reagents.K1 IsNot Nothing Then
                   For Each item In measureResults.Reagents.K1
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' K2 rows follow the same rules as K1. A K level absent from the filtered data has no
           ' result array and so no key here.
           If measureResults.Reagents.K2 IsNot Nothing Then
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("K2", reagentsResults)

               If measureResults.Reagents.K2 IsNot Nothing Then
                   For Each item In measureResults.Reagents.K2
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' K3 rows complete the yellow calibrator output.
           If measureResults.Reagents.K3 IsNot Nothing Then
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("K3", reagentsResults)

               If measureResults.Reagents.K3 IsNot Nothing Then
                   For Each item In measureResults.Reagents.K3
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' B1 rows carry the green calibrator flags. A green line rejected by
           ' CheckCalibratorsRegression turns every B row into an error carrying the run comment.
           If measureResults.Reagents.B1 IsNot Nothing Then
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("B1", reagentsResults)

               If measureResults.Reagents.B1 IsNot Nothing Then
                   For Each item In measureResults.Reagents.B1
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' B2 rows are emitted like B1.
           If measureResults.Reagents.B2 IsNot Nothing Then
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("B2", reagentsResults)

               If measureResults.Reagents.B2 IsNot Nothing Then
                   For Each item In measureResults.Reagents.B2
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' B3 rows are emitted like B1 and B2.
           If measureResults.Reagents.B3 IsNot Nothing Then
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("B3", reagentsResults)

               If measureResults.Reagents.B3 IsNot Nothing Then
                   For Each item In measureResults.Reagents.B3
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           ' Appears only when Kminus was present in the filtered data.
           If measureResults.Reagents.Kminus IsNot Nothing Then
               ' The Kminus list holds one row per negative-control replicate, each flagged "K-
               ' failure" or "OK".
               Dim reagentsResults As New List(Of EndResult)
               results.ReagentResults.Add("Kminus", reagentsResults)

               If measureResults.Reagents.Kminus IsNot Nothing Then
                   For Each item In measureResults.Reagents.Kminus
                       EndResults = New EndResult
                       reagentsResults.Add(EndResults)

                       If item.QuantC IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantC") Then
                               EndResults.TestResults("QuantC") = item.QuantC
                           Else
                               EndResults.TestResults.Add("QuantC", item.QuantC)
                           End If
                       End If
                       If item.QuantME IsNot Nothing Then
                           If EndResults.TestResults.ContainsKey("QuantME") Then
                               EndResults.TestResults("QuantME") = item.QuantME
                           Else
                               EndResults.TestResults.Add("QuantME", item.QuantME)
                           End If
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                           EndResults.AdditionalResults("HCV_Concentration") = item.AdditionalResults.HCV_Concentration
                       Else
                           EndResults.AdditionalResults.Add("HCV_Concentration", item.AdditionalResults.HCV_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                           EndResults.AdditionalResults("VKO_Concentration") = item.AdditionalResults.VKO_Concentration
                       Else
                           EndResults.AdditionalResults.Add("VKO_Concentration", item.AdditionalResults.VKO_Concentration)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                           EndResults.AdditionalResults("HCV_Ct") = item.AdditionalResults.HCV_Ct
                       Else
                           EndResults.AdditionalResults.Add("HCV_Ct", item.AdditionalResults.HCV_Ct)
                       End If
                       If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                           EndResults.AdditionalResults("VKO_Ct") = item.AdditionalResults.VKO_Ct
                       Else
                           EndResults.AdditionalResults.Add("VKO_Ct", item.AdditionalResults.VKO_Ct)
                       End If

                   Next
               End If
           End If

           'Результаты измерения образцов 
           If measureResults.Samples IsNot Nothing Then
               ' Sample results follow the filtered sample order. No sample identifier is
               ' written, so position is the only link back to the input.
               For index2 As Integer = 0 To measureResults.Samples.Length - 1
                   ' Each sample row is added directly to SamplesResults, one per filtered sample,
                   ' in array order.
                   EndResults = New EndResult
                   results.SamplesResults.Add(EndResults)

                   ' Sample QuantC and QuantME are stored as objects, so a flagged sample still
                   ' passes its numeric result and prefix to the host along with the VKO message.
                   If measureResults.Samples(index2).QuantC IsNot Nothing Then
                       If EndResults.TestResults.ContainsKey("QuantC") Then
                           EndResults.TestResults("QuantC") = measureResults.Samples(index2).QuantC
                       Else
                           EndResults.TestResults.Add("QuantC", measureResults.Samples(index2).QuantC)
                       End If
                   End If
                   If measureResults.Samples(index2).QuantME IsNot Nothing Then
                       If EndResults.TestResults.ContainsKey("QuantME") Then
                           EndResults.TestResults("QuantME") = measureResults.Samples(index2).QuantME
                       Else
                           EndResults.TestResults.Add("QuantME", measureResults.Samples(index2).QuantME)
                       End If
                   End If
                   ' The sample concentrations are NaN after a calibration failure and rounded
                   ' whole numbers otherwise.
                   If EndResults.AdditionalResults.ContainsKey("HCV_Concentration") Then
                       EndResults.AdditionalResults("HCV_Concentration") = measureResults.Samples(index2).AdditionalResults.HCV_Concentration
                   Else
                       EndResults.AdditionalResults.Add("HCV_Concentration", measureResults.Samples(index2).AdditionalResults.HCV_Concentration)
                   End If
                   If EndResults.AdditionalResults.ContainsKey("VKO_Concentration") Then
                       EndResults.AdditionalResults("VKO_Concentration") = measureResults.Samples(index2).AdditionalResults.VKO_Concentration
                   Else
                       EndResults.AdditionalResults.Add("VKO_Concentration", measureResults.Samples(index2).AdditionalResults.VKO_Concentration)
                   End If
                   ' A sample's HCV_Ct is reported even when its result is NaN, so the host can
                   ' still show the raw yellow Ct.
                   If EndResults.AdditionalResults.ContainsKey("HCV_Ct") Then
                       EndResults.AdditionalResults("HCV_Ct") = measureResults.Samples(index2).AdditionalResults.HCV_Ct
                   Else
                       EndResults.AdditionalResults.Add("HCV_Ct", measureResults.Samples(index2).AdditionalResults.HCV_Ct)
                   End If
                   ' VKO_Ct is the value CalculateEndResult compared with VKOConstraint, so the
                   ' host can show why a sample was flagged.
                   If EndResults.AdditionalResults.ContainsKey("VKO_Ct") Then
                       EndResults.AdditionalResults("VKO_Ct") = measureResults.Samples(index2).AdditionalResults.VKO_Ct
                   Else
                       EndResults.AdditionalResults.Add("VKO_Ct", measureResults.Samples(index2).AdditionalResults.VKO_Ct)
                   End If

               Next
           End If

           ' Run metrics are written even when calibration failed; they are 0 in that case.
           If results.AdditionalResults.ContainsKey("Efficiency_VKO") Then
               ' Efficiency_VKO is the green-line efficiency derived from the B calibrators,
               ' rounded to two places.
               results.AdditionalResults("Efficiency_VKO") = measureResults.AdditionalResults.Efficiency_VKO
           Else
               results.AdditionalResults.Add("Efficiency_VKO", measureResults.AdditionalResults.Efficiency_VKO)
           End If

           ' CorrelationCoeff_VKO belongs to the green line and CorrelationCoeff_HCV to the yellow
           ' one, matching the channel mapping in FillCt.
           If results.AdditionalResults.ContainsKey("CorrelationCoeff_VKO") Then
               results.AdditionalResults("CorrelationCoeff_VKO") = measureResults.AdditionalResults.CorrelationCoeff_VKO
           Else
               results.AdditionalResults.Add("CorrelationCoeff_VKO", measureResults.AdditionalResults.CorrelationCoeff_VKO)
           End If
           If results.AdditionalResults.ContainsKey("CorrelationCoeff_HCV") Then
               results.AdditionalResults("CorrelationCoeff_HCV") = measureResults.AdditionalResults.CorrelationCoeff_HCV
           Else
               results.AdditionalResults.Add("CorrelationCoeff_HCV", measureResults.AdditionalResults.CorrelationCoeff_HCV)
           End If
           ' Efficiency_HCV is the yellow-line efficiency from the K calibrators. Like the other
           ' metrics, it is written with the ContainsKey pattern.
           If results.AdditionalResults.ContainsKey("Efficiency_HCV") Then
               results.AdditionalResults("Efficiency_HCV") = measureResults.AdditionalResults.Efficiency_HCV
           Else
               results.AdditionalResults.Add("Efficiency_HCV", measureResults.AdditionalResults.Efficiency_HCV)
           End If

           ' Calibration points include every replicate, including those with an infinite Ct. A
           ' line's K and B stay at their defaults when that calibration failed.
           results.Graphs.Add("GreenCalibrationChart", New GraphContext())
           ' The GraphPoints object from measureResults is handed over as is, so the host gets the
           ' point list ExecuteCalculate filled, with the B1 replicates first, then B2, then B3.
           results.Graphs("GreenCalibrationChart").Components.Add("CalibrationPoints", measureResults.Graphs.GreenCalibrationChart.CalibrationPoints)
           ' CalibrationLine holds K (slope) and B (intercept) of Ct = K * log10(C) + B. After a
           ' green calibrator failure, both keep whatever a new GraphLine starts with.
           results.Graphs("GreenCalibrationChart").Components.Add("CalibrationLine", measureResults.Graphs.GreenCalibrationChart.CalibrationLine)

           ' The yellow chart is registered separately, so the host finds each line under its own
           ' chart name.
           results.Graphs.Add("YellowCalibrationChart", New GraphContext())
           ' Yellow points are in K1, K2, K3 replicate order.
           results.Graphs("YellowCalibrationChart").Components.Add("CalibrationPoints", measureResults.Graphs.YellowCalibrationChart.CalibrationPoints)
           results.Graphs("YellowCalibrationChart").Components.Add("CalibrationLine", measureResults.Graphs.YellowCalibrationChart.CalibrationLine)

           ' The returned context always carries both chart entries and all four run metrics, even
           ' after the "no source data" early return.
           Return results

       End Function

       ''' <summary>
       ''' Fits the green line from B1..B3 and the yellow line from K1..K3, validates both, then
       ''' evaluates OKO, Kminus, PK1, PK2 and the samples. Any calibration problem sets RunStatus
       ''' to Failure and makes every PK and sample result NaN. The controls are still evaluated.
       ''' </summary>
       Public Function ExecuteCalculate(ByVal SerieValues As SerieData, ByVal ConstValues As ConstData, SrcRunResults As RunResultsData, ProcessedRunResults As RunResultsData, FilteredRunResults As RunResultsData) As EndResultsData
           ' A new EndResultsData already has empty graphs and Nothing result arrays. Every later
           ' step writes into this one object.
           Dim resultsData As New EndResultsData

           'Вычисляется наличие Ct для вввода в расчет
           resultsData.RunStatus = E_RunStatus.OK

           ' The run starts as OK. Each later failure moves it to Failure, and nothing moves it
           ' back.
           Dim containsCtValue As Boolean = False

           ' Or evaluates every call, which is harmless here because CheckCtForNotNull has no
           ' side effects.
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.B1)
           ' Every reagent is scanned, calibrators and controls included. A run whose samples are
           ' all empty therefore still counts as having data when any calibrator produced a Ct.
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.B2)
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.B3)
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.K1)
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.K2)
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.K3)
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.OKO)
           ' PK1 and PK2 take part in the scan like any reagent. A positive control with a Ct is
           ' enough to avoid the early return.
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.PK1)
           containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.PK2)
           If FilteredRunResults.Reagents.Kminus IsNot Nothing Then _
            containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Reagents.Kminus)
           ' indx is the sample cursor for the presence scan only. The result loops below use
           ' their own For counters.
           Dim indx As Integer = 0
           ' The loop stops at the first sample with a Ct. If a reagent already had one, it does
           ' not run at all.
           While indx < FilteredRunResults.Samples.Length And Not containsCtValue
               ' The MeasureData overload of CheckCtForNotNull accepts the SampleMeasureData
               ' through inheritance. For example, three samples whose Cts are all infinite leave
               ' containsCtValue False when indx reaches 3.
               containsCtValue = containsCtValue Or CheckCtForNotNull(FilteredRunResults.Samples(indx))
               indx += 1
           End While

           ' Returning here leaves every result array Nothing and both calibration lines at their
           ' defaults. Calculate then emits only the status, the comments and zeroed run metrics.
           If Not containsCtValue Then
               ' "No source data" therefore means every Ct of every filtered reagent and sample is
               ' positive infinity. A single finite Ct, or a 0 left by a missing key, avoids this
               ' return.
               resultsData.RunStatus = E_RunStatus.Failure
               resultsData.RunComment1 = "Failure, there is no source data"
               resultsData.RunComment2 = "Сбой расчёта, нет исходных данных"

               Return resultsData
           End If

           ' regressionsRunCheck gates all quantification. It starts True and is only ever
           ' cleared, by a calibrator failure or a rejected line.
           Dim regressionsRunCheck As Boolean = True
           ' The green line is fitted from B1..B3 and later inverted to get the VKO concentration.
           ' It is passed to every CalculatePK and CalculateEndResult call even when rejected, and
           ' isRegressionsRight then keeps it from being used.
           Dim bLineReg As New LinearRegression
           ' bFailure is passed ByRef to all three AddBCalibrationPoints calls, so any one of them
           ' can set it.
           Dim bFailure As Boolean = False
           ' The call order affects only the order of chart points, not the fit.
           AddBCalibrationPoints(FilteredRunResults.Reagents.B1, SerieValues.B1val, resultsData.Reagents.B1, bLineReg, bFailure, resultsData)
           ' If a B level is absent from the filtered data, its call adds nothing and leaves
           ' resultsData.Reagents.B2 Nothing, so the fit uses the remaining levels.
           AddBCalibrationPoints(FilteredRunResults.Reagents.B2, SerieValues.B2val, resultsData.Reagents.B2, bLineReg, bFailure, resultsData)
           AddBCalibrationPoints(FilteredRunResults.Reagents.B3, SerieValues.B3val, resultsData.Reagents.B3, bLineReg, bFailure, resultsData)

           ' When any B replicate lacks a green Ct, the green line, its correlation and its
           ' efficiency are not reported and stay 0.
           If bFailure Then
               ' This failure does not stop the method. The K line is still fitted, and all
               ' controls and samples are still evaluated, only with regressionsRunCheck False.
               resultsData.RunStatus = E_RunStatus.Failure
               resultsData.RunComment1 = "Calibrators B1, B2, B3 failure"
               resultsData.RunComment2 = "Сбой калибраторов B1, B2, B3"
               ' Once this flag is cleared, the K branch cannot restore it, because it is combined
               ' there with And.
               regressionsRunCheck = False
           Else
               ' The slope and intercept are copied to the chart before the line is validated, so
               ' a line that CheckCalibratorsRegression later rejects is still drawn.
               resultsData.Graphs.GreenCalibrationChart.CalibrationLine.K = bLineReg.Slope
               resultsData.Graphs.GreenCalibrationChart.CalibrationLine.B = bLineReg.Intercept

               ' The absolute value is used because a falling line gives a negative r. Rounding
               ' to four places is for output; CheckCalibratorsRegression reads the raw
               ' coefficient again.
               resultsData.AdditionalResults.CorrelationCoeff_VKO = Math.Round(Math.Abs(bLineReg.CorrelationCoefficient), 4)
               ' Amplification efficiency from the slope: 10 ^ (-1 / Slope) - 1. Example: Slope
               ' -3.3219 gives 10 ^ 0.30103 = 2.0, so the efficiency is 1.00 (each cycle
               ' doubles). Slope -3.5 gives 1.931, so the efficiency is 0.93. The two-place
               ' rounded value is what gets checked against the limits.
               resultsData.AdditionalResults.Efficiency_VKO = Math.Round(10 ^ (-1 / bLineReg.Slope) - 1, 2)

               ' This passes the rounded efficiency, so the limits apply to the reported
               ' two-decimal figure.
               regressionsRunCheck = regressionsRunCheck And CheckCalibratorsRegression(bLineReg, ConstValues, resultsData.AdditionalResults.Efficiency_VKO, resultsData, resultsData.Reagents.B1, resultsData.Reagents.B2, resultsData.Reagents.B3)
           End If

           ' kLineReg is a separate accumulator, so yellow points never enter the green fit.
           Dim kLineReg As New LinearRegression
           Dim kFailure As Boolean = False
           ' The K levels are fitted in K1, K2, K3 order, which affects only the order of the
           ' chart points.
           AddKCalibrationPoints(FilteredRunResults.Reagents.K1, SerieValues.K1val, resultsData.Reagents.K1, kLineReg, kFailure, resultsData)
           AddKCalibrationPoints(FilteredRunResults.Reagents.K2, SerieValues.K2val, resultsData.Reagents.K2, kLineReg, kFailure, resultsData)
           AddKCalibrationPoints(FilteredRunResults.Reagents.K3, SerieValues.K3val, resultsData.Reagents.K3, kLineReg, kFailure, resultsData)

           ' This appends to an existing B message instead of replacing it, so both calibrator
           ' failures appear. The Russian and English texts are kept in separate comments.
           If kFailure Then
               ' As on the B side, a K failure ends quantification for the run but not the
               ' evaluation of the controls.
               resultsData.RunStatus = E_RunStatus.Failure
               ' String.IsNullOrEmpty also covers the Nothing the comment holds when no B message
               ' was written.
               If String.IsNullOrEmpty(resultsData.RunComment1) Then
                   resultsData.RunComment1 = "Calibrators K1, K2, K3 failure"
                   resultsData.RunComment2 = "Сбой калибраторов K1, K2, K3"
               Else
                   ' For example, after a B failure RunComment1 becomes "Calibrators B1, B2, B3
                   ' failure; Calibrators K1, K2, K3 failure".
                   resultsData.RunComment1 &= "; Calibrators K1, K2, K3 failure"
                   resultsData.RunComment2 &= "; Сбой калибраторов K1, K2, K3"
               End If
               regressionsRunCheck = False
           Else
               ' As for the green line, the yellow slope and intercept reach the chart before
               ' CheckCalibratorsRegression judges them.
               resultsData.Graphs.YellowCalibrationChart.CalibrationLine.K = kLineReg.Slope
               resultsData.Graphs.YellowCalibrationChart.CalibrationLine.B = kLineReg.Intercept

               ' This is the same metric as for the green line, applied to the yellow fit. For
               ' example, an r of -0.99876 is reported as 0.9988.
               resultsData.AdditionalResults.CorrelationCoeff_HCV = Math.Round(Math.Abs(kLineReg.CorrelationCoefficient), 4)
               ' Example: a K slope of -3.1 gives 10 ^ (1 / 3.1) = 10 ^ 0.3226, about 2.10, so the
               ' efficiency is reported as 1.10.
               resultsData.AdditionalResults.Efficiency_HCV = Math.Round(10 ^ (-1 / kLineReg.Slope) - 1, 2)

               ' And (not AndAlso) makes the K check run even after a B failure. The K
               ' calibrators then get their own flags, and a failing K check rewrites the run
               ' comment.
               regressionsRunCheck = regressionsRunCheck And CheckCalibratorsRegression(kLineReg, ConstValues, resultsData.AdditionalResults.Efficiency_HCV, resultsData, resultsData.Reagents.K1, resultsData.Reagents.K2, resultsData.Reagents.K3)
           End If

           'РАСЧЕТ ОКО
           resultsData.Reagents.OKO = New EndResultData(FilteredRunResults.Reagents.OKO.Length - 1) {}
           ' OKO must be present in the filtered data. Unlike Kminus, it is read without a
           ' Nothing check. PK1 and PK2 below follow the same rule.
           For index As Integer = 0 To FilteredRunResults.Reagents.OKO.Length - 1
               ' Each OKO replicate is judged on its own. A failing replicate leaves RunStatus and
               ' the other replicates unchanged.
               resultsData.Reagents.OKO(index) = CalculateOKO(FilteredRunResults.Reagents.OKO(index))
           Next

           'РАСЧЕТ К-
           If FilteredRunResults.Reagents.Kminus IsNot Nothing Then
               ' Kminus is optional. When it is absent, no Kminus results are produced and
               ' Calculate emits no "Kminus" entry.
               resultsData.Reagents.Kminus = New EndResultData(FilteredRunResults.Reagents.Kminus.Length - 1) {}
               For index As Integer = 0 To FilteredRunResults.Reagents.Kminus.Length - 1
                   ' Kminus likewise leaves RunStatus alone. A failing negative control shows only
                   ' on its own replicate's flags.
                   resultsData.Reagents.Kminus(index) = CalculateKminus(FilteredRunResults.Reagents.Kminus(index))
               Next
           End If

           'РАСЧЕТ ПК1
           resultsData.Reagents.PK1 = New EndResultData(FilteredRunResults.Reagents.PK1.Length - 1) {}
           ' PK1 results are computed even after a calibration failure. They then carry NaN
           ' results, and CalculatePK skips its range check.
           For index As Integer = 0 To FilteredRunResults.Reagents.PK1.Length - 1
               ' PK1 is checked against the PKO1 bounds and PK2 against the PKO2 bounds. Keep
               ' that pairing when editing either loop.
               resultsData.Reagents.PK1(index) = CalculatePK(FilteredRunResults.Reagents.PK1(index), ConstValues, SerieValues.PKO1min, SerieValues.PKO1max, bLineReg, kLineReg, SerieValues.VKOval, regressionsRunCheck)
           Next

           'РАСЧЁТ ПК2
           resultsData.Reagents.PK2 = New EndResultData(FilteredRunResults.Reagents.PK2.Length - 1) {}
           For index As Integer = 0 To FilteredRunResults.Reagents.PK2.Length - 1
               ' CalculatePK reads Slope and Intercept from both line objects and adds no points
               ' to them.
               resultsData.Reagents.PK2(index) = CalculatePK(FilteredRunResults.Reagents.PK2(index), ConstValues, SerieValues.PKO2min, SerieValues.PKO2max, bLineReg, kLineReg, SerieValues.VKOval, regressionsRunCheck)
           Next

           ' These are scratch targets for CalculateEndResult's ByRef outputs. Each sample
           ' overwrites them. Assigning Nothing to a Double gives 0.
           Dim tmpME As Double = Nothing
           ' tmpC receives quantC the same way tmpME receives quantME. Only the EndResultData each
           ' call returns is kept.
           Dim tmpC As Double = Nothing

           ' There is one result per filtered sample, in the same order, which is the order
           ' Calculate writes to SamplesResults.
           resultsData.Samples = New EndResultData(FilteredRunResults.Samples.Length - 1) {}
           ' Samples go through CalculateEndResult, which adds the VKO Ct limit check that PK
           ' controls do not get.
           For index As Integer = 0 To FilteredRunResults.Samples.Length - 1
               ' VKOval is the coeff multiplier in quantME for the PK controls and the samples
               ' alike. With regressionsRunCheck False, every sample result is NaN.
               resultsData.Samples(index) = CalculateEndResult(FilteredRunResults.Samples(index), ConstValues, bLineReg, kLineReg, SerieValues.VKOval, regressionsRunCheck, tmpME, tmpC)
           Next

           ' On this path the PK1, PK2, OKO and Samples arrays are always set. Kminus and each
           ' calibrator level are set only when present in the filtered data.
           Return resultsData
       End Function

       ''' <summary>
       ''' Adds every replicate of one K level to the yellow calibration line and its chart, and
       ''' creates that level's result entries. It is called once per level with the same lineReg
       ''' and kFailure, so the fit spans all replicates of K1..K3.
       ''' </summary>
       Public Sub AddKCalibrationPoints(ByVal measureData As MeasureData(), ByVal kVal As Double, ByRef endResult As EndResultData(), ByRef lineReg As LinearRegression, ByRef kFailure As Boolean, ByRef resultsData As EndResultsData)
           ' A Nothing level is skipped entirely: it adds no points and no result entries, and it
           ' has no effect on kFailure.
           If measureData IsNot Nothing Then
               ' Replaces the caller's array, a field passed ByRef. When measureData is Nothing,
               ' the caller's array stays Nothing.
               endResult = New EndResultData(measureData.Length - 1) {}
               For index As Integer = 0 To measureData.Length - 1
                   ' Each replicate gets its own result object, at the same index as the replicate
                   ' in the filtered array.
                   endResult(index) = New EndResultData
                   ' Calibrators are not quantified: their results and concentrations are NaN,
                   ' and only the Ct values are reported.
                   endResult(index).QuantC.Result = Double.NaN
                   ' QuantME is NaN for the same reason as QuantC, so neither scale shows a number
                   ' for a calibrator row.
                   endResult(index).QuantME.Result = Double.NaN
                   endResult(index).AdditionalResults.HCV_Concentration = Double.NaN
                   endResult(index).AdditionalResults.VKO_Concentration = Double.NaN
                   ' Both Cts are reported, even though only the yellow one enters the yellow fit.
                   endResult(index).AdditionalResults.HCV_Ct = measureData(index).HCV.Yellow.Ct
                   endResult(index).AdditionalResults.VKO_Ct = measureData(index).HCV.Green.Ct

                   ' A new point object per replicate is needed because the chart list keeps each
                   ' object; reusing one would make every entry show the last replicate.
                   Dim point As New CalculationLib.GraphComponents.GraphPoint
                   ' X is the decimal log of the level's nominal concentration from the serie.
                   ' For example, 1000000 gives 6. All replicates of a level share this X. A
                   ' serie value left at 0 gives -Infinity, and a negative one gives NaN.
                   point.X = Math.Log10(kVal)
                   ' All replicates of one level share X, so their differing Ys show the replicate
                   ' scatter that lowers the correlation.
                   point.Y = measureData(index).HCV.Yellow.Ct
                   ' The point reaches the chart before the Ct check, so a replicate without a Ct
                   ' appears on the chart at Y = positive infinity.
                   resultsData.Graphs.YellowCalibrationChart.CalibrationPoints.Points.Add(point)

                   ' The point enters the fit before the Ct check below, so a replicate without a
                   ' Ct adds a point with Y = +Infinity. Such a fit is never used for
                   ' concentrations, because kFailure makes regressionsRunCheck False in
                   ' ExecuteCalculate.
                   lineReg.Add(point.X, point.Y)

                   ' kFailure is only ever set to True here, never cleared. One replicate without
                   ' a yellow Ct in any of the three calls fails the whole K set.
                   If measureData(index).HCV.Yellow.Ct = Double.PositiveInfinity Then
                       ' Setting the flag does not stop the loop. The remaining replicates still
                       ' get their points and result entries.
                       kFailure = True
                       ' Both flags are set directly here rather than through FillError, with the
                       ' same text pair FillError would write.
                       endResult(index).QuantC.IsError = True
                       endResult(index).QuantME.IsError = True

                       endResult(index).QuantC.ErrorMessage1 = "Failure"
                       endResult(index).QuantC.ErrorMessage2 = "Сбой"
                       endResult(index).QuantME.ErrorMessage1 = "Failure"
                       endResult(index).QuantME.ErrorMessage2 = "Сбой"
                   Else
                       ' A replicate with a Ct is marked passing for now. The line as a whole is
                       ' judged later by CheckCalibratorsRegression.
                       endResult(index).QuantC.IsError = False
                       endResult(index).QuantME.IsError = False

                       ' These "OK" texts are overwritten when CheckCalibratorsRegression later
                       ' rejects the line.
                       endResult(index).QuantC.ErrorMessage1 = "OK"
                       endResult(index).QuantC.ErrorMessage2 = "OK"
                       endResult(index).QuantME.ErrorMessage1 = "OK"
                       endResult(index).QuantME.ErrorMessage2 = "OK"
                   End If
               Next
           End If
       End Sub

       ''' <summary>
       ''' Mirrors AddKCalibrationPoints for the green channel and the B levels. The two methods
       ''' must stay in step because ExecuteCalculate treats both lines alike.
       ''' </summary>
       Public Sub AddBCalibrationPoints(ByVal measureData As MeasureData(), ByVal bVal As Double, ByRef endResult As EndResultData(), ByRef lineReg As LinearRegression, ByRef bFailure As Boolean, ByRef resultsData As EndResultsData)
           ' As on the K side, a Nothing level contributes no points and leaves the caller's B
           ' array Nothing.
           If measureData IsNot Nothing Then
               endResult = New EndResultData(measureData.Length - 1) {}
               ' One pass per replicate, each adding one green point and one result entry.
               For index As Integer = 0 To measureData.Length - 1
                   endResult(index) = New EndResultData
                   endResult(index).QuantC.Result = Double.NaN
                   endResult(index).QuantME.Result = Double.NaN
                   endResult(index).AdditionalResults.HCV_Concentration = Double.NaN
                   endResult(index).AdditionalResults.VKO_Concentration = Double.NaN
                   ' The yellow Ct of a B replicate is reported but plays no part in the green
                   ' fit.
                   endResult(index).AdditionalResults.HCV_Ct = measureData(index).HCV.Yellow.Ct
                   endResult(index).AdditionalResults.VKO_Ct = measureData(index).HCV.Green.Ct

                   Dim point As New CalculationLib.GraphComponents.GraphPoint
                   ' X is log10 of the B level's nominal concentration, and Y is the green Ct. A
                   ' B value left at 0 gives X = -Infinity.
                   point.X = Math.Log10(bVal)
                   ' Only the green channel feeds this fit. A B replicate with a yellow Ct and no
                   ' green Ct still fails the B set.
                   point.Y = measureData(index).HCV.Green.Ct
                   ' Green points go to the green chart only; the yellow chart is filled by
                   ' AddKCalibrationPoints.
                   resultsData.Graphs.GreenCalibrationChart.CalibrationPoints.Points.Add(point)

                   ' As in the K version, the point is added before the Ct check. An infinite Y
                   ' only reaches a fit that is discarded through bFailure.
                   lineReg.Add(point.X, point.Y)
                   ' bFailure is only ever set to True, so one replicate without a green Ct fails
                   ' all three B levels.
                   If measureData(index).HCV.Green.Ct = Double.PositiveInfinity Then
                       ' One replicate is enough. For example, two good B1 replicates and one B1
                       ' replicate without a green Ct still fail B1, B2 and B3 together.
                       bFailure = True
                       endResult(index).QuantC.IsError = True
                       endResult(index).QuantME.IsError = True

                       endResult(index).QuantC.ErrorMessage1 = "Failure"
                       endResult(index).QuantC.ErrorMessage2 = "Сбой"
                       endResult(index).QuantME.ErrorMessage1 = "Failure"
                       endResult(index).QuantME.ErrorMessage2 = "Сбой"
                   Else
                       ' Passing replicates start with "OK", which a later rejection of the green
                       ' line overwrites.
                       endResult(index).QuantC.IsError = False
                       endResult(index).QuantME.IsError = False

                       endResult(index).QuantC.ErrorMessage1 = "OK"
                       endResult(index).QuantC.ErrorMessage2 = "OK"
                       endResult(index).QuantME.ErrorMessage1 = "OK"
                       endResult(index).QuantME.ErrorMessage2 = "OK"
                   End If
               Next
           End If
       End Sub

       ''' <summary>
       ''' Computes a positive-control result like a sample. Instead of the VKO Ct limit, it checks
       ''' QuantME against the serie's bounds for that control.
       ''' </summary>
       Public Function CalculatePK(measureData As MeasureData, constData As ConstData, pkoMin As Double, pkoMax As Double,
                                   bLineReg As LinearRegression, kLineReg As LinearRegression,
                                   coeff As Double, isRegressionsRight As Boolean) As EndResultData
           ' Both locals are declared without an initialiser, so they start at 0 and are filled
           ' through the ByRef parameters of CalculateEndResultBase.
           Dim quantC As Double, quantME As Double
           ' quantME and quantC are locals starting at 0. If the base calculation skips its
           ' concentration branch, the range check above sees 0.
           Dim endResult As EndResultData = CalculateEndResultBase(measureData, constData, bLineReg, kLineReg, coeff, isRegressionsRight, quantME, quantC)
           'Проверим диапазон
           If isRegressionsRight And (quantME < pkoMin Or quantME > pkoMax) Then
               ' The bounds are inclusive, so a quantME equal to pkoMin or pkoMax passes. The
               ' check uses the unclamped quantME, so a control far above 5000000 is compared
               ' with its real value. A quantME of 0, reported as NaN, is out of range whenever
               ' pkoMin is above 0. When the calibration lines were rejected, the Else branch
               ' runs and the control gets "OK" while its results stay NaN; the run status
               ' already carries Failure in that case. If the PKO bounds were absent from the
               ' context, both are 0 and any positive quantME is out of range.
               FillError(endResult, True, "Value of concentration is out of range", "Значение концентрации выходит за границы допустимых значений")
           Else
               ' CalculateEndResultBase never sets the flags itself, so this branch is what marks
               ' a control as passing. For example, with PKO1 bounds 100..1000, a quantME of 250
               ' lands here.
               FillError(endResult, False, "OK", "OK")
           End If

           ' The returned result keeps the clamped display values and prefixes from the base
           ' calculation, with the range verdict written on top.
           Return endResult
       End Function

       ''' <summary>
       ''' Builds the result for one negative-control replicate. It does not depend on the
       ''' calibration lines, so it is evaluated even when the run's calibration failed.
       ''' </summary>
       Public Function CalculateKminus(measureData As MeasureData) As EndResultData
           ' CreateReagentEndResult has already copied both Cts and set both concentrations to
           ' NaN.
           Dim endResult As EndResultData = CreateReagentEndResult(measureData)

           ' This control is not quantified. Only its Ct values and the pass/fail flag are
           ' reported.
           endResult.QuantC.Result = Double.NaN
           endResult.QuantME.Result = Double.NaN

           ' The negative control passes only when neither channel produced a Ct, meaning both
           ' are positive infinity. A Ct in either the yellow or the green channel fails it.
           If endResult.AdditionalResults.HCV_Ct = Double.PositiveInfinity And endResult.AdditionalResults.VKO_Ct = Double.PositiveInfinity Then
               ' Example: a yellow Ct of positive infinity with a green Ct of 35 fails the
               ' control, because the green channel produced a Ct. A channel left at 0 by a
               ' missing Ct key also fails it.
               FillError(endResult, False, "OK", "OK")
           Else
               ' The failure text goes to both QuantC and QuantME through FillError, in both
               ' languages.
               FillError(endResult, True, "K- failure", "Сбой K-")
           End If

           Return endResult
       End Function

       ''' <summary>
       ''' Builds the result for one OKO replicate. Like Kminus, it is independent of calibration.
       ''' </summary>
       Public Function CalculateOKO(measureData As MeasureData) As EndResultData
           ' The OKO result starts the same way as the Kminus one: Cts copied and concentrations
           ' NaN.
           Dim endResult As EndResultData = CreateReagentEndResult(measureData)

           endResult.QuantC.Result = Double.NaN
           endResult.QuantME.Result = Double.NaN

           ' Only the yellow (HCV) channel decides here: any finite Ct fails the control. The
           ' green Ct is reported but not examined.
           If endResult.AdditionalResults.HCV_Ct < Double.PositiveInfinity Then
               ' A yellow Ct left at 0 by a missing key is below infinity and fails the OKO. A NaN
               ' Ct compares False and therefore passes, whereas CheckCtForNotNull counts NaN as
               ' present.
               FillError(endResult, True, "ОКО failure", "Сбой ОКО")
           Else
               ' A passing OKO gets the plain "OK" pair, like every other passing control.
               FillError(endResult, False, "OK", "OK")
           End If

           Return endResult
       End Function

       ''' <summary>
       ''' Sets the same flag and text on QuantC and QuantME so the two results never disagree.
       ''' Callers pass the English text as message1 and the Russian as message2.
       ''' </summary>
       Public Sub FillError(ByRef endResult As EndResultData, isError As Boolean, message1 As String, message2 As String)
           ' EndResultData is a class, so these writes reach the caller's object whether or not
           ' the parameter is ByRef. The For Each loops in CheckCalibratorsRegression rely on
           ' that.
           endResult.QuantC.IsError = isError
           endResult.QuantME.IsError = isError

           ' The messages are written unconditionally, so a passing call replaces any earlier
           ' failure text with "OK".
           endResult.QuantC.ErrorMessage1 = message1
           endResult.QuantC.ErrorMessage2 = message2
           endResult.QuantME.ErrorMessage1 = message1
           endResult.QuantME.ErrorMessage2 = message2
       End Sub

       ''' <summary>
       ''' This fixes the channel mapping for every result: yellow is HCV and green is VKO.
       ''' Swapping it here would make CalculateEndResultBase read each Ct against the other
       ''' channel's line.
       ''' </summary>
       Public Sub FillCt(measureData As MeasureData, ByRef endResult As EndResultData)
           ' A channel whose Ct was never set keeps 0, and that 0 is copied as is.
           endResult.AdditionalResults.HCV_Ct = measureData.HCV.Yellow.Ct
           endResult.AdditionalResults.VKO_Ct = measureData.HCV.Green.Ct
       End Sub

       Public Function CreateEndResult(measureData As MeasureData) As EndResultData
           ' A new EndResultData creates fresh QuantC, QuantME and additional-result objects. Its
           ' concentrations start at 0 until a caller sets them.
           Dim endResult As New EndResultData
           FillCt(measureData, endResult)

           ' Callers get an object that no other result shares, so later changes to one replicate
           ' never reach another.
           Return endResult
       End Function

       ''' <summary>
       ''' Used for controls that are not quantified. Setting both concentrations to NaN keeps the
       ''' output from showing a 0 concentration for them.
       ''' </summary>
       Public Function CreateReagentEndResult(measureData As MeasureData) As EndResultData
           ' Building on CreateEndResult keeps the Ct mapping in one place, FillCt, for both
           ' quantified and unquantified results.
           Dim endResult As EndResultData = CreateEndResult(measureData)

           endResult.AdditionalResults.VKO_Concentration = Double.NaN
           endResult.AdditionalResults.HCV_Concentration = Double.NaN

           Return endResult
       End Function

       ''' <summary>
       ''' Turns one measurement's two Ct values into concentrations using the K (yellow) and B
       ''' (green) lines, then derives QuantME and QuantC. quantME and quantC are also returned
       ''' ByRef, rounded but not clamped, so CalculatePK can range-check the real value rather
       ''' than the reported "&lt;50" or "&gt;5000000".
       ''' </summary>
       Public Function CalculateEndResultBase(measureData As MeasureData, constData As ConstData, bLineReg As LinearRegression, kLineReg As LinearRegression,
            coeff As Double, isRegressionsRight As Boolean, ByRef quantME As Double, ByRef quantC As Double) As EndResultData
           ' HCV_Ct comes from the yellow channel and VKO_Ct from the green one (see FillCt). The
           ' K line is read with HCV_Ct and the B line with VKO_Ct, and that pairing must be
           ' kept.
           Dim endResult As EndResultData = CreateEndResult(measureData)

           ' Without accepted calibration lines no concentration can be derived. In that case
           ' every concentration and result is set to NaN.
           If (isRegressionsRight) Then
               ' When either slope is 0, nothing below runs. The concentrations, both results and
               ' the ByRef quantME/quantC then keep whatever they held before the call. Calls
               ' from ExecuteCalculate pass True only after CheckCalibratorsRegression accepted
               ' both lines, and it rejects a zero slope. So this test matters only for direct
               ' callers.
               If kLineReg.Slope <> 0 And bLineReg.Slope <> 0 Then
                   ' The calibration line is Ct = Slope * log10(concentration) + Intercept, and
                   ' this line inverts it. Example: with Slope -3.32, Intercept 40 and a yellow
                   ' Ct of 26.72, (26.72 - 40) / -3.32 = 4, so the concentration is 10 ^ 4 =
                   ' 10000. A yellow Ct of positive infinity with a negative slope gives 10 ^
                   ' -Infinity, which is 0.
                   Dim kConcentration As Double = 10 ^ ((endResult.AdditionalResults.HCV_Ct - kLineReg.Intercept) / kLineReg.Slope)
                   ' This applies the same inversion to the green line fitted from B1..B3. The
                   ' result is the divisor of quantME below, so it sets the scale of every
                   ' reported quantity.
                   Dim bConcentration As Double = 10 ^ ((endResult.AdditionalResults.VKO_Ct - bLineReg.Intercept) / bLineReg.Slope)

                   ' The reported concentrations are rounded to whole units. For example, 12345.6
                   ' becomes 12346.
                   endResult.AdditionalResults.HCV_Concentration = Math.Round(kConcentration)
                   ' With a falling green line and a green Ct of positive infinity, this is 0.
                   ' quantME then divides by 0: for example, 10000 * 500 / 0 gives positive
                   ' infinity, which is reported as ">5000000".
                   endResult.AdditionalResults.VKO_Concentration = Math.Round(bConcentration)

                   ' quantME uses the unrounded concentrations, not the rounded ones stored just
                   ' above. Example: an HCV concentration of 10000, a VKO concentration of 20000
                   ' and coeff (VKOval) 500 give 10000 * 500 / 20000 = 250. Math.Round defaults
                   ' to round-half-to-even, so 250.5 becomes 250 and 251.5 becomes 252.
                   quantME = Math.Round(kConcentration * coeff / bConcentration)
                   ' QuantC is always four times QuantME. That is why the clamps below pair 50
                   ' with 200 and 5000000 with 20000000. Changing the factor means changing those
                   ' four limits with it.
                   quantC = quantME * 4

                   ' A quantME of 0 is reported as no number, not as "<50". This happens, for
                   ' example, when the yellow Ct is positive infinity and kConcentration is
                   ' therefore 0.
                   If quantME = 0 Then
                       ' Both scales go to NaN together, so the host never sees a QuantC without
                       ' its QuantME.
                       endResult.QuantME.Result = Double.NaN
                       endResult.QuantC.Result = Double.NaN
                   ElseIf quantME < 50 Then
                       ' Example: a quantME of 30 is shown as "<50" for QuantME and "<200" for
                       ' QuantC, while the ByRef quantME keeps 30 for CalculatePK.
                       endResult.QuantME.Result = 50
                       endResult.QuantME.Prefix = E_DigitalResultPrefix.Less
                       endResult.QuantC.Result = 200
                       endResult.QuantC.Prefix = E_DigitalResultPrefix.Less
                   ElseIf quantME > 5000000 Then
                       ' Example: HCV concentration 10000, coeff 500 and VKO concentration 800
                       ' give 6250000, reported as ">5000000" and ">20000000".
                       endResult.QuantME.Result = 5000000
                       endResult.QuantME.Prefix = E_DigitalResultPrefix.More
                       endResult.QuantC.Result = 20000000
                       endResult.QuantC.Prefix = E_DigitalResultPrefix.More
                   Else
                       ' The limits themselves land here. For example, 10000 * 500 / 1000 =
                       ' 5000000 is reported as 5000000 with no prefix. A NaN quantME also lands
                       ' here, because every comparison with NaN is False.
                       endResult.QuantME.Result = quantME
                       endResult.QuantC.Result = quantC
                   End If
               End If
           Else
               ' No line inversion happens on this path, so the NaN values here do not depend on
               ' the Cts.
               endResult.AdditionalResults.HCV_Concentration = Double.NaN
               endResult.AdditionalResults.VKO_Concentration = Double.NaN

               ' On this path the ByRef quantME and quantC are not written and keep the caller's
               ' values.
               endResult.QuantME.Result = Double.NaN
               endResult.QuantC.Result = Double.NaN
           End If

           ' The flags are left untouched here. CalculatePK and CalculateEndResult set them
           ' afterwards.
           Return endResult
       End Function

       ''' <summary>
       ''' Computes a sample result: the base quantification plus the VKO Ct limit check. The limit
       ''' check overrides the error flags but leaves the numeric results in place, so a flagged
       ''' sample still carries its concentration.
       ''' </summary>
       Public Function CalculateEndResult(measureData As MeasureData, constData As ConstData, bLineReg As LinearRegression, kLineReg As LinearRegression, coeff As Double, isRegressionsRight As Boolean, ByRef quantME As Double, ByRef quantC As Double) As EndResultData
           ' The ByRef quantME and quantC are passed straight through. ExecuteCalculate hands in
           ' shared scratch variables, so after the loop they hold the last sample's values.
           Dim endResult As EndResultData = CalculateEndResultBase(measureData, constData, bLineReg, kLineReg, coeff, isRegressionsRight, quantME, quantC)

           ' When calibration failed, the flags are left as the base calculation produced them.
           ' The failure is carried by the run status instead.
           If (isRegressionsRight) Then
               ' In PCR a higher Ct means less starting template. A green Ct above VKOConstraint
               ' therefore marks the sample for rearrangement. The comparison is strict, so a Ct
               ' equal to the limit passes. A green Ct of positive infinity always exceeds the
               ' limit and is flagged. If VKOConstraint was absent from the context, it is 0 and
               ' every positive finite Ct is flagged.
               If endResult.AdditionalResults.VKO_Ct > constData.VKOConstraint Then
                   ' Only the flags change. The clamped result and prefix from the base
                   ' calculation stay in place.
                   endResult.QuantME.IsError = True
                   endResult.QuantC.IsError = True

                   ' QuantC and QuantME get their own message assignments here rather than one
                   ' FillError call.
                   endResult.QuantC.ErrorMessage2 = "Концетрация ВКО ниже предельной. Требуется перестановка."
                   endResult.QuantC.ErrorMessage1 = "VKO limit value is exceeded. Rearrangement is needed."
                   endResult.QuantME.ErrorMessage2 = "Превышено предельное значение концетрации ВКО. Требуется перестановка."
                   endResult.QuantME.ErrorMessage1 = "VKO limit value is exceeded. Rearrangement is needed."
               Else
                   ' No message is written in this branch, so a passing sample keeps whatever
                   ' message text a new DigitalTestResult holds.
                   endResult.QuantME.IsError = False
                   endResult.QuantC.IsError = False
               End If
           End If

           ' A sample can therefore come back with a numeric result and IsError True at the same
           ' time.
           Return endResult
       End Function

       'Проверка на наличие Kt
       Public Function CheckCtForNotNull(repeatsMeasureData As MeasureData()) As Boolean
           ' A reagent that was absent from the context arrives as Nothing and counts as having
           ' no Ct.
           If repeatsMeasureData Is Nothing Then Return False

           ' The replicates are checked in array order, and the first one with a Ct ends the scan.
           For Each item In repeatsMeasureData
               ' Stops at the first replicate that has a Ct in either channel.
               If CheckCtForNotNull(item) Then Return True
           Next

           ' An empty array also ends here and counts as having no Ct.
           Return False
       End Function

       ''' <summary>
       ''' The two channel tests are joined with Or, so one channel with a Ct is enough. For
       ''' example, a green Ct of 30 with a yellow Ct of positive infinity returns True.
       ''' </summary>
       Public Function CheckCtForNotNull(measureData As MeasureData) As Boolean
           ' Positive infinity is the only value read as "no Ct". Zero, NaN and every other value
           ' count as a present Ct, because NaN <> Infinity is True.
           Return ((measureData.HCV.Green.Ct <> Double.PositiveInfinity) Or (measureData.HCV.Yellow.Ct <> Double.PositiveInfinity))
       End Function

       ''' <summary>
       ''' Validates one calibration line. It returns False and sets the run to Failure when the
       ''' slope is 0, when |r| is below CorrCoeffMin, or when the efficiency is outside
       ''' EfficiencyMin..EfficiencyMax (both bounds inclusive). On failure, every replicate of the
       ''' three calibrator levels is marked with the run comment. A level absent from the run
       ''' arrives as Nothing and has no replicate to mark.
       ''' </summary>
       Public Function CheckCalibratorsRegression(ByRef lineReg As LinearRegression, constData As ConstData, efficiency As Double, ByRef resultsData As EndResultsData, ByRef calibrators1ResultsData As EndResultData(), ByRef calibrators2ResultsData As EndResultData(), ByRef calibrators3ResultsData As EndResultData()) As Boolean
           ' With a zero slope, -1 / Slope is infinite and the caller's efficiency comes out as
           ' 10 ^ -Infinity - 1 = -1. This early return skips the per-calibrator flags, so those
           ' results keep the "OK" written when their points were added.
           If lineReg.Slope = 0 Then
               ' Failure is recorded on the shared resultsData, so the caller's
               ' regressionsRunCheck and the run status agree.
               resultsData.RunStatus = E_RunStatus.Failure
               ' These assignments replace any run comment set before this call.
               resultsData.RunComment2 = "Сбой калибраторов"
               ' This early return also skips the correlation and efficiency checks, so the
               ' comment names no specific cause.
               resultsData.RunComment1 = "Calibrators failure"
               Return False
           End If

           ' failure1 collects the English labels and failure2 the Russian ones, in parallel, so
           ' both comments list the same failures in the same order.
           Dim failure1 As New StringBuilder
           Dim failure2 As New StringBuilder

           ' result starts True and each failing check clears it. The three checks run
           ' independently, so all failing causes are collected.
           Dim result As Boolean = True

           'Проверка на линейность
           If Math.Abs(lineReg.CorrelationCoefficient) < constData.CorrCoeffMin Then
               ' The value compared is the absolute, unrounded correlation coefficient from the
               ' fit. The absolute value is needed because a falling calibration line gives a
               ' negative r. The label text is the same in both languages.
               failure1.Append("R^2")
               ' The label is appended first, so when correlation fails it always leads the list.
               failure2.Append("R^2")
               result = False
           End If

           ' efficiency is the caller's value rounded to two places. For example, a raw 0.896
           ' arrives as 0.9 and passes an EfficiencyMin of 0.9.
           If efficiency < constData.EfficiencyMin Then
               ' The failures are joined as a comma list, for example "Failure: R^2, low
               ' efficiency.".
               If failure1.Length > 0 Then failure1.Append(", ")
               ' The separator is added only when something is already listed, so a single failure
               ' carries no leading comma.
               If failure2.Length > 0 Then failure2.Append(", ")

               ' Example: with EfficiencyMin 0.9, an efficiency of 0.85 adds "low efficiency".
               failure1.Append("low efficiency")
               failure2.Append("низкая эффективность")
               result = False
           End If
           ' This check is independent of the low check. Both can fire together only if
           ' EfficiencyMin is greater than EfficiencyMax.
           If efficiency > constData.EfficiencyMax Then
               ' The separator logic is the same as for the low check.
               If failure1.Length > 0 Then failure1.Append(", ")
               If failure2.Length > 0 Then failure2.Append(", ")

               ' Example: with EfficiencyMax 1.1 and no other failure, an efficiency of 1.15 gives
               ' the comment "Failure: high efficiency.".
               failure1.Append("high efficiency")
               failure2.Append("завышенная эффективность")
               result = False
           End If

           If Not result Then
               ' Setting Failure here needs no check of the previous status, because nothing ever
               ' moves it back to OK.
               resultsData.RunStatus = E_RunStatus.Failure
               ' The comment is assigned, not appended. When the K check fails after a B failure,
               ' the B text is replaced by the K text.
               resultsData.RunComment1 = String.Format("Failure: {0}.", failure1.ToString)
               ' Both comments are built from their own list, so they always name the same causes.
               resultsData.RunComment2 = String.Format("Сбой: {0}.", failure2.ToString)

               'устанавливаем по всем калибраторам ошибки
               For Each calibrator In If(calibrators1ResultsData, New EndResultData() {})
                   ' Every replicate of every level gets the failing flag and the run comment
                   ' text. This overwrites the "OK" written by AddBCalibrationPoints or
                   ' AddKCalibrationPoints.
                   FillError(calibrator, True, resultsData.RunComment1, resultsData.RunComment2)
               Next

               ' If() returns the empty array in place of Nothing, so an absent level makes this
               ' loop do nothing instead of throwing.
               For Each calibrator In If(calibrators2ResultsData, New EndResultData() {})
                   FillError(calibrator, True, resultsData.RunComment1, resultsData.RunComment2)
               Next

               ' The third level is treated like the first two; together the three loops cover
               ' every replicate of the line being checked.
               For Each calibrator In If(calibrators3ResultsData, New EndResultData() {})
                   FillError(calibrator, True, resultsData.RunComment1, resultsData.RunComment2)
               Next
           End If

           ' The caller combines this value with And into regressionsRunCheck, so one rejected
           ' line is enough to stop quantification.
           Return result
       End Function

       ''' <summary>
       ''' Values per serie. K1val..K3val and B1val..B3val are nominal concentrations; their log10
       ''' is the X of the calibration points. PKO1min/PKO1max and PKO2min/PKO2max are inclusive
       ''' QuantME bounds for PK1 and PK2. VKOval is the multiplier in quantME. Entries missing
       ''' from the context stay 0.
       ''' </summary>
       Public Class SerieData
           ''' <summary>
           ''' K1val..K3val each feed Math.Log10 in AddKCalibrationPoints, so they need to be
           ''' positive to give finite chart X values.
           ''' </summary>
           Public K1val As Double
           Public K2val As Double
           Public K3val As Double
           ''' <summary>
           ''' PKO2max is the inclusive upper QuantME bound for PK2, compared with the unclamped,
           ''' rounded value.
           ''' </summary>
           Public PKO2max As Double
           ''' <summary>
           ''' B1val..B3val feed Math.Log10 in AddBCalibrationPoints in the same way.
           ''' </summary>
           Public B1val As Double
           Public PKO1max As Double
           Public B3val As Double
           Public B2val As Double
           Public PKO1min As Double
           Public PKO2min As Double
           ''' <summary>
           ''' VKOval is passed as coeff to CalculatePK and CalculateEndResult for every PK
           ''' replicate and every sample.
           ''' </summary>
           Public VKOval As Double
       End Class
       ''' <summary>
       ''' Method limits. CorrCoeffMin is compared with |r|. EfficiencyMin and EfficiencyMax are
       ''' compared with the two-decimal efficiency, where 1.00 means doubling per cycle.
       ''' VKOConstraint is the upper green Ct limit for samples. Entries missing from the context
       ''' stay 0.
       ''' </summary>
       Public Class ConstData
           Public LinearityMin As Double
           ''' <summary>
           ''' VKOConstraint is compared with each sample's green Ct using a strict greater-than.
           ''' </summary>
           Public VKOConstraint As Double
           Public LinearityMax As Double
           ''' <summary>
           ''' With the default 0, any correlation passes, because an absolute value is never below
           ''' 0.
           ''' </summary>
           Public CorrCoeffMin As Double
           ''' <summary>
           ''' EfficiencyMax is compared with the two-decimal efficiency using a strict
           ''' greater-than, so a value equal to the limit passes.
           ''' </summary>
           Public EfficiencyMax As Double
           Public EfficiencyMin As Double
       End Class
       ''' <summary>
       ''' E_Biomaterials has a single member, so every sample holds NotDetermined whatever text the
       ''' context gave.
       ''' </summary>
       Public Enum E_Biomaterials
           NotDetermined = 0
       End Enum

       ''' <summary>
       ''' A Ct of positive infinity means the channel produced no Ct. Every pass/fail rule here
       ''' depends on that convention. A channel with no Ct entry in the context keeps the Double
       ''' default.
       ''' </summary>
       Public Class ChannelData

           ''' <summary>
           ''' Ct is the value every pass/fail rule reads. It stays 0 when the context gives no Ct
           ''' key.
           ''' </summary>
           Public Ct As Double
           ''' <summary>
           ''' FluorescenceValues stays Nothing when the context has no such key.
           ''' </summary>
           Public FluorescenceValues As Double()

       End Class
       ''' <summary>
       ''' Green carries the VKO signal and Yellow the HCV signal, as FillCt reads them.
       ''' </summary>
       Public Class PointData

           ''' <summary>
           ''' Both channels are created with the point, so callers can write a Ct without checking
           ''' for Nothing.
           ''' </summary>
           Public Green As ChannelData = New ChannelData()
           Public Yellow As ChannelData = New ChannelData()

       End Class

       Public Class MeasureData

           ''' <summary>
           ''' HCV is named after the context point key "HCV" and holds both the yellow and the
           ''' green channel.
           ''' </summary>
           Public HCV As PointData = New PointData()

       End Class

       ''' <summary>
       ''' Inherits MeasureData so samples go through the same calculation methods as the controls.
       ''' </summary>
       Public Class SampleMeasureData
           Inherits MeasureData

           ''' <summary>
           ''' Biomaterial keeps its enum default unless the context says "NotDetermined", and both
           ''' end as the same value.
           ''' </summary>
           Public Biomaterial As E_Biomaterials
           ''' <summary>
           ''' Age is copied as given, with no range check.
           ''' </summary>
           Public Age As Double
           Public Sex As E_Sex
       End Class

       ''' <summary>
       ''' Each array holds the replicates of one reagent in context order. Nothing means the
       ''' reagent was not on the run.
       ''' </summary>
       Public Class ReagentsData
           ''' <summary>
           ''' PK1 and PK2 must be non-Nothing in the filtered copy, because ExecuteCalculate reads
           ''' their Length directly.
           ''' </summary>
           Public PK1 As MeasureData()
           Public PK2 As MeasureData()
           ''' <summary>
           ''' OKO follows the same rule as PK1 and PK2 in the filtered copy.
           ''' </summary>
           Public OKO As MeasureData()
           Public K1 As MeasureData()
           Public K2 As MeasureData()
           Public K3 As MeasureData()
           Public B1 As MeasureData()
           Public B2 As MeasureData()
           Public B3 As MeasureData()
           ''' <summary>
           ''' Kminus is the only control array that may stay Nothing in the filtered copy.
           ''' </summary>
           Public Kminus As MeasureData()
       End Class

       Public Class RunResultsData

           ''' <summary>
           ''' Samples is Nothing on a new object. Calculate always assigns an array, which may be
           ''' empty.
           ''' </summary>
           Public Samples As SampleMeasureData()
           ''' <summary>
           ''' Reagents is created with the object, so Calculate can assign the reagent arrays
           ''' without creating a container first.
           ''' </summary>
           Public Reagents As New ReagentsData()

       End Class

       Public Class ReagentsEndResultsData
           ''' <summary>
           ''' Each array here is filled by ExecuteCalculate. The calibrator arrays are filled
           ''' through the ByRef parameters of AddBCalibrationPoints and AddKCalibrationPoints.
           ''' </summary>
           Public PK1 As EndResultData()
           Public PK2 As EndResultData()
           Public OKO As EndResultData()
           Public K1 As EndResultData()
           Public K2 As EndResultData()
           Public K3 As EndResultData()
           Public B1 As EndResultData()
           Public B2 As EndResultData()
           Public B3 As EndResultData()
           ''' <summary>
           ''' Kminus results exist only when filtered Kminus data did.
           ''' </summary>
           Public Kminus As EndResultData()
       End Class

       Public Class SampleAdditionalResultData
           ''' <summary>
           ''' HCV_Concentration is the rounded yellow-line concentration, or NaN for controls,
           ''' calibrators and failed runs.
           ''' </summary>
           Public HCV_Concentration As Double
           Public VKO_Concentration As Double
           ''' <summary>
           ''' HCV_Ct and VKO_Ct are filled for every result, whatever the calibration outcome.
           ''' </summary>
           Public HCV_Ct As Double
           Public VKO_Ct As Double
       End Class
       Public Class AdditionalResultData
           Public Efficiency_VKO As Double
           Public CorrelationCoeff_VKO As Double
           Public CorrelationCoeff_HCV As Double
           Public Efficiency_HCV As Double
       End Class

       ''' <summary>
       ''' Run-level line metrics. They stay 0 when their calibration failed or when the run had no
       ''' source data.
       ''' </summary>
       Public Class RunAdditionalResultData
           ''' <summary>
           ''' Efficiency_VKO and CorrelationCoeff_VKO describe the green line, fitted from B1..B3.
           ''' </summary>
           Public Efficiency_VKO As Double
           Public CorrelationCoeff_VKO As Double
           ''' <summary>
           ''' CorrelationCoeff_HCV and Efficiency_HCV describe the yellow line, fitted from K1..K3.
           ''' </summary>
           Public CorrelationCoeff_HCV As Double
           Public Efficiency_HCV As Double
       End Class

       ''' <summary>
       ''' QuantC is always four times QuantME. Concentrations may be NaN and Ct values may be
       ''' positive infinity.
       ''' </summary>
       Public Class EndResultData
           ''' <summary>
           ''' QuantC and QuantME are created with the object, so every result has both even when
           ''' their values are NaN.
           ''' </summary>
           Public QuantC As New DigitalTestResult
           Public QuantME As New DigitalTestResult
           ''' <summary>
           ''' AdditionalResults is also created up front, which lets FillCt write Ct values without
           ''' a Nothing check.
           ''' </summary>
           Public AdditionalResults As New SampleAdditionalResultData
       End Class

       ''' <summary>
       ''' Green chart: B calibrator points and the line fitted from them. K is the slope and B the
       ''' intercept in Ct = K * log10(C) + B.
       ''' </summary>
       Public Class GreenCalibrationChartData
           ''' <summary>
           ''' CalibrationPoints starts with an empty point list, which AddBCalibrationPoints
           ''' appends to.
           ''' </summary>
           Public CalibrationPoints As New GraphComponents.GraphPoints
           ''' <summary>
           ''' CalibrationLine keeps its initial values unless the green calibration passes the
           ''' replicate Ct check.
           ''' </summary>
           Public CalibrationLine As New GraphComponents.GraphLine
       End Class
       ''' <summary>
       ''' Yellow chart: K calibrator points and the line fitted from them, with the same K and B
       ''' meaning.
       ''' </summary>
       Public Class YellowCalibrationChartData
           ''' <summary>
           ''' CalibrationPoints here collects the K calibrator points.
           ''' </summary>
           Public CalibrationPoints As New GraphComponents.GraphPoints
           Public CalibrationLine As New GraphComponents.GraphLine
       End Class

       Public Class GraphsData
           ''' <summary>
           ''' Both charts are created with the object, so Calculate can always register both, even
           ''' when ExecuteCalculate returned early.
           ''' </summary>
           Public GreenCalibrationChart As New GreenCalibrationChartData
           Public YellowCalibrationChart As New YellowCalibrationChartData
       End Class

       ''' <summary>
       ''' The reagent and sample arrays stay Nothing until ExecuteCalculate fills them. After the
       ''' "no source data" return they remain Nothing.
       ''' </summary>
       Public Class EndResultsData

           ''' <summary>
           ''' Samples has one result per filtered sample once the calibration section has run.
           ''' </summary>
           Public Samples As EndResultData()
           Public Reagents As New ReagentsEndResultsData
           ''' <summary>
           ''' RunStatus starts as OK, so a run that passes every check returns OK without any
           ''' further assignment.
           ''' </summary>
           Public RunStatus As E_RunStatus = E_RunStatus.OK
           ''' <summary>
           ''' RunComment1 is Nothing until some failure writes it.
           ''' </summary>
           Public RunComment1 As String
           Public RunComment2 As String

           ''' <summary>
           ''' Graphs holds both charts from the start, so the calibration helpers can add points to
           ''' them right away.
           ''' </summary>
           Public Graphs As New GraphsData
           Public AdditionalResults As New RunAdditionalResultData
       End Class

End Class
