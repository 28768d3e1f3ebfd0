' Stand-in for NumericalMethods.Approximation.LinearRegression, an outside library that can't be
' had here. It collects points and hands the least-squares line and Pearson's r on to
' MathNet.Numerics. With fewer than two points every figure reads 0.
Namespace NumericalMethods.Approximation

    Public Class LinearRegression
        Private ReadOnly xValues As New List(Of Double)
        Private ReadOnly yValues As New List(Of Double)

        Public Sub Add(x As Double, y As Double)
            xValues.Add(x)
            yValues.Add(y)
        End Sub

        Public ReadOnly Property Slope As Double
            Get
                Return Line().Slope
            End Get
        End Property

        Public ReadOnly Property Intercept As Double
            Get
                Return Line().Intercept
            End Get
        End Property

        Public ReadOnly Property CorrelationCoefficient As Double
            Get
                If xValues.Count < 2 Then Return 0
                Return MathNet.Numerics.Statistics.Correlation.Pearson(xValues, yValues)
            End Get
        End Property

        Private Function Line() As (Intercept As Double, Slope As Double)
            If xValues.Count < 2 Then Return (0, 0)
            Return MathNet.Numerics.Fit.Line(xValues.ToArray(), yValues.ToArray())
        End Function
    End Class

End Namespace
