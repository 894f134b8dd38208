' Supplies general math helpers and the shared pricing objects used by the price calculations.
' modAP builds inverse trigonometric, hyperbolic and rounding functions from System.Math's Atan
' and Exp. modBlackbox holds single instances that all callers share, including pCurrentList,
' whose loaded file name the getPrice methods compare before reopening.
Imports System.Math, Microsoft.VisualBasic

Friend Module modAP
    Public Const MachineEpsilon As Double = 0.0000000000000005
    Public Const MaxRealNumber As Double = 1.0E+300
    Public Const MinRealNumber As Double = 1.0E-300
    Const BigNumber As Double = 1.0E+70
    Const SmallNumber As Double = 1.0E-70
    Const PiNumber As Double = 3.14159265358979

    Function MaxReal(ByVal M1 As Double, ByVal M2 As Double) As Double
        If M1 > M2 Then Return M1 Else Return M2
    End Function
    Function MinReal(ByVal M1 As Double, ByVal M2 As Double) As Double
        If M1 < M2 Then Return M1 Else Return M2
    End Function
    Function MaxInt(ByVal M1 As Integer, ByVal M2 As Integer) As Integer
        If M1 > M2 Then Return M1 Else Return M2
    End Function
    Function MinInt(ByVal M1 As Integer, ByVal M2 As Integer) As Integer
        If M1 < M2 Then Return M1 Else Return M2
    End Function
    Function ArcSin(ByVal X As Double) As Double
        Dim X1 As Double
        ' Uses arcsin x = atan(x / √(1 − x²)). When the root is nearly 0 (|X| ≈ 1), a huge signed
        ' argument makes Atan return about ±π/2 instead of dividing by zero.
        X1 = Sqrt(1 - X * X)
        If X1 < SmallNumber Then
            Return Atan(BigNumber * Sign(X))
        Else
            Return Atan(X / X1)
        End If
    End Function
    Function ArcCos(ByVal X As Double) As Double
        Dim X1 As Double
        X1 = Sqrt(1 - X * X)
        If X1 < SmallNumber Then
            ' 2 * Atan(1) is π/2, so the result is π/2 − arcsin X.
            Return Atan(BigNumber * Sign(-X)) + 2 * Atan(1)
        Else
            Return Atan(-X / X1) + 2 * Atan(1)
        End If
    End Function
    Function SinH(ByVal X As Double) As Double
        Return (Exp(X) - Exp(-X)) / 2
    End Function
    Function CosH(ByVal X As Double) As Double
        Return (Exp(X) + Exp(-X)) / 2
    End Function
    Function TanH(ByVal X As Double) As Double
        Dim Z As Double
        ' Exp is only taken of a non-positive argument, so a large |X| cannot overflow. For X = 20
        ' the result is within rounding of 1.
        If X > 0 Then
            Z = Exp(-X)
            Z = Z * Z
            Return (1 - Z) / (1 + Z)
        Else
            Z = Exp(X)
            Z = Z * Z
            Return (Z - 1) / (Z + 1)
        End If
    End Function

    Function Pi() As Double
        ' ArcCos(-1) takes the near-zero branch and yields π/2 + π/2.
        Return ArcCos(-1)
    End Function
    Function Power(ByVal Base As Double, ByVal Exponent As Double) As Double
        Return Base ^ Exponent
    End Function
    Function Square(ByVal X As Double) As Double
        Return X * X
    End Function
    Function Log10(ByVal X As Double) As Double
        Return Log(X) / Log(10)
    End Function
    Function Ceil(ByVal X As Double) As Double
        ' Int rounds toward minus infinity, so negating twice rounds up: 2.3 gives 3 and -2.3
        ' gives -2.
        Return -Int(-X)
    End Function
    Function RandomInteger(ByVal X As Integer) As Integer
        ' Rnd lies in [0, 1) and CInt rounds, so results range from 0 to X inclusive.
        Return CInt(Rnd() * X)
    End Function
    Function Atn2(ByVal Y As Double, ByVal X As Double) As Double
        ' When X is tiny relative to Y, the angle is ±π/2 and no division happens. For X < 0, π is
        ' added or subtracted to reach the right quadrant, so Atn2(1, -1) = −π/4 + π = 3π/4.
        If SmallNumber * Abs(Y) < Abs(X) Then
            If X < 0 Then
                If Y = 0 Then
                    Return Pi()
                Else
                    Return Atan(Y / X) + Pi() * Sign(Y)
                End If
            Else
                Return Atan(Y / X)
            End If
        Else
            Return Sign(Y) * Pi() / 2
        End If
    End Function
End Module

Friend Module modBlackbox

    ''' <summary>
    ''' Shared by Accessory.getPrice and Casing.getPrice, so a file opened by one is already loaded
    ''' for the other's next call.
    ''' </summary>
    Public pCurrentList As New PriceList

    Public sPriceAccessory As New PriceAccessory

    Public sPriceCasing As New PriceCasing

    Public sPriceMotor As New PriceMotor

    Public sPriceRotor As New PriceRotor
End Module
