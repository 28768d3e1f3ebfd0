' Stand-in for CalculationLib, the calculator contract of the host program (a real-time PCR
' analysis program, which can't be had here). It holds only the members that the calculator
' uses: the context that the host hands to ICalculator.Calculate and the ResultContext that the
' host reads back.
Namespace CalculationLib

    Public Interface ICalculator
        Function Calculate(context As CalculationContext) As ResultContext
    End Interface

    Public Enum E_RunStatus
        OK
        Failure
    End Enum

    Public Enum E_Sex
        NotDetermined
    End Enum

    Public Enum E_DigitalResultPrefix
        None
        Less
        More
    End Enum

    Public Class CalculationContext
        Public SerieValues As New Dictionary(Of String, Object)
        Public ConstantValues As New Dictionary(Of String, Object)
        Public SourceMeasuredValues As New MeasuredValuesContext
        Public ProcessedMeasuredValues As New MeasuredValuesContext
        Public FilteredMeasuredValues As New MeasuredValuesContext
    End Class

    Public Class MeasuredValuesContext
        Public ReagentValues As New Dictionary(Of String, List(Of MeasurementContext))
        Public Samples As New List(Of SampleMeasurementContext)
    End Class

    Public Class MeasurementContext
        Public Points As New Dictionary(Of String, PointContext)
    End Class

    Public Class SampleMeasurementContext
        Inherits MeasurementContext

        Public Age As Double
        Public Sex As E_Sex
        Public Biomaterial As String
    End Class

    Public Class PointContext
        Public Channels As New Dictionary(Of String, ChannelContext)
    End Class

    Public Class ChannelContext
        Public Values As New Dictionary(Of String, Object)
    End Class

    Public Class ResultContext
        Public RunStatus As E_RunStatus
        Public ErrorMessage1 As String
        Public ErrorMessage2 As String
        Public ReagentResults As New Dictionary(Of String, List(Of EndResult))
        Public SamplesResults As New List(Of EndResult)
        Public AdditionalResults As New Dictionary(Of String, Double)
        Public Graphs As New Dictionary(Of String, GraphContext)
    End Class

    Public Class EndResult
        Public TestResults As New Dictionary(Of String, DigitalTestResult)
        Public AdditionalResults As New Dictionary(Of String, Double)
    End Class

    Public Class DigitalTestResult
        Public Result As Double
        Public Prefix As E_DigitalResultPrefix
        Public IsError As Boolean
        Public ErrorMessage1 As String
        Public ErrorMessage2 As String
    End Class

    Public Class GraphContext
        Public Components As New Dictionary(Of String, Object)
    End Class

    Namespace GraphComponents

        Public Class GraphPoint
            Public X As Double
            Public Y As Double
        End Class

        Public Class GraphPoints
            Public Points As New List(Of GraphPoint)
        End Class

        Public Class GraphLine
            Public K As Double
            Public B As Double
        End Class

    End Namespace

End Namespace
