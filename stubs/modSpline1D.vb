' Stand-in for the 1-D spline module of an outside numerical library that no package registry
' serves. It holds only what Rotor.calculate calls and hands the work on to MathNet.Numerics.
Imports MathNet.Numerics.Interpolation

Friend Class Spline1DInterpolant
    Friend Spline As LinearSpline
End Class

Friend Module modSpline1D
    ''' <summary>
    ''' Linear spline through the first N points of X and Y, X ascending. The rest of each array
    ''' is not used.
    ''' </summary>
    Public Sub Spline1DBuildLinear(ByVal X() As Double, ByVal Y() As Double, ByVal N As Integer, ByRef C As Spline1DInterpolant)
        C.Spline = LinearSpline.InterpolateSorted(X.Take(N).ToArray(), Y.Take(N).ToArray())
    End Sub

    ''' <summary>
    ''' Beyond the first and last point the end segments go on straight.
    ''' </summary>
    Public Function Spline1DCalc(ByRef C As Spline1DInterpolant, ByVal X As Double) As Double
        Return C.Spline.Interpolate(X)
    End Function
End Module
