' Replaces the NumericalMethods library, which is not in this repository, with the one class that
' the Calculator plug-in uses: an ordinary least-squares line through all points added.
Namespace Approximation

    Public Class LinearRegression
        Private ReadOnly _x As New List(Of Double)
        Private ReadOnly _y As New List(Of Double)

        ''' <summary>
        ''' Infinite or NaN values are kept as given and make the line NaN.
        ''' </summary>
        Public Sub Add(ByVal x As Double, ByVal y As Double)
            _x.Add(x)
            _y.Add(y)
        End Sub

        ''' <summary>
        ''' 0 where no line can be fitted: fewer than two points, or every x the same.
        ''' </summary>
        Public ReadOnly Property Slope As Double
            Get
                Dim sxx, sxy, syy As Double
                Sums(sxx, sxy, syy)
                If sxx = 0 Then Return 0
                Return sxy / sxx
            End Get
        End Property

        Public ReadOnly Property Intercept As Double
            Get
                Return Mean(_y) - Slope * Mean(_x)
            End Get
        End Property

        ''' <summary>
        ''' Pearson's r, with its sign; 0 where x or y does not vary.
        ''' </summary>
        Public ReadOnly Property CorrelationCoefficient As Double
            Get
                Dim sxx, sxy, syy As Double
                Sums(sxx, sxy, syy)
                If sxx * syy = 0 Then Return 0
                Return sxy / Math.Sqrt(sxx * syy)
            End Get
        End Property

        ''' <summary>
        ''' Taken about the first value, so that equal values give exactly their value and their
        ''' deviations exactly 0. No points give 0.
        ''' </summary>
        Private Shared Function Mean(ByVal values As List(Of Double)) As Double
            If values.Count = 0 Then Return 0
            Dim sum As Double = 0
            For Each v In values
                sum += v - values(0)
            Next
            Return values(0) + sum / values.Count
        End Function

        Private Sub Sums(ByRef sxx As Double, ByRef sxy As Double, ByRef syy As Double)
            Dim mx As Double = Mean(_x)
            Dim my As Double = Mean(_y)
            For i = 0 To _x.Count - 1
                sxx += (_x(i) - mx) * (_x(i) - mx)
                sxy += (_x(i) - mx) * (_y(i) - my)
                syy += (_y(i) - my) * (_y(i) - my)
            Next
        End Sub
    End Class

End Namespace
