Module modPsychrometrics

    Public Function fVärmekapacitetLuft(ByVal T As Double) As Double
        'Applies at atm pressure over the range 150k to 250k
        Return 1.006256 + (21.2536 * 10 ^ -6) * T + (4.180195 * 10 ^ -7) * T * T - (1.521916 * 10 ^ -10) * T ^ 3
    End Function

    Public Function fVärmekapacitetÅnga(ByVal Temperatur As Double) As Double
        Return 1.858449 + 1.004405 * 10 ^ -3 * Temperatur - 6.275304 * 10 ^ -6 * Temperatur ^ 2 + 1.340852 * 10 ^ -7 * Temperatur ^ 3
    End Function

    Public Function fEntalpiVatten(ByVal Temperatur As Double) As Double
        'Om vid 0 grader så bildas is i stället för vatten
        If Temperatur > 100 Then
            fEntalpiVatten = 2500 - 2.0425 * Temperatur - 0.003813 * Temperatur ^ 2
            fEntalpiVatten = 2501 + 1.86 * Temperatur
        ElseIf Temperatur >= 0 Then
            fEntalpiVatten = 4.19 * Temperatur
        Else
            fEntalpiVatten = -334 + 2.09 * Temperatur
        End If
    End Function

    ''' <summary>
    ''' Returns grams of water per kg of dry air. Saturation pressure is capped one pascal below air
    ''' pressure so the divisor stays positive at or above boiling.
    ''' </summary>
    Public Function fAbsFukt(ByVal Lufttryck As Double, ByVal Temperatur As Double, ByVal RelFukt As Double) As Double
        Dim Mattningstryck As Double

        Mattningstryck = fMattningstryck(Temperatur)
        If Mattningstryck > Lufttryck - 1 Then Mattningstryck = Lufttryck - 1
        fAbsFukt = 0.6222 * (RelFukt / 100) / (Lufttryck / Mattningstryck - RelFukt / 100) * 1000
    End Function

    ''' <summary>
    ''' Example: 101325 Pa and 20 °C give a saturation pressure of about 2337 Pa, so about 14.7
    ''' g/kg.
    ''' </summary>
    Public Function fAbsFuktMax(ByVal Lufttryck As Double, ByVal Temperatur As Double) As Double
        'Beräknar max absolut fukthalt i ånga vid aktuell temperatur och trycket lufttryck
        'Utgår ifrån att mättningstryck är < 50% av lufttryck            
        Dim Mattningstryck As Double

        Mattningstryck = fMattningstryck(Temperatur)
        If Mattningstryck > Lufttryck - 1 Then Mattningstryck = Lufttryck - 1
        fAbsFuktMax = 0.6222 * (Mattningstryck) / (Lufttryck - Mattningstryck) * 1000
    End Function

    ''' <summary>
    ''' 461.39 is the vapour gas constant in J/(kg K) and 0.6222 the water to dry-air mass ratio.
    ''' Dry air at 101325 Pa and 20 °C gives about 1.204 kg/m³.
    ''' </summary>
    Public Function fDensitet(ByVal Lufttryck As Double, ByVal Temperatur As Double, ByVal AbsFukt As Double) As Double
        Return (1 + AbsFukt / 1000) / (AbsFukt / 1000 + 0.6222) * Lufttryck / 461.39 / (273.15 + Temperatur)
    End Function

    ''' <summary>
    ''' Result is in Pa. At 0 °C the first branch gives exactly 611.
    ''' </summary>
    Public Function fMattningstryck(ByVal Temperatur As Double) As Double
        'Allt under 0 grader är avsett just under vatten, dvs. vätskefas
        'Compiled approximation
        'Returns the ambient watervapour saturation pressure at the specified temperature

        If Temperatur < 0.01 Then
            fMattningstryck = 611 * Math.Exp((0.08203575 * Temperatur) - (0.0005268726 * Temperatur ^ 2) - (0.00002066472 * Temperatur ^ 3) - (0.000000588887 * Temperatur ^ 4))
        ElseIf Temperatur <= 100 Then
            fMattningstryck = 611 * Math.Exp((0.07257 * Temperatur) - (0.0002937 * Temperatur ^ 2) + (0.000000981 * Temperatur ^ 3) - (0.000000001901 * Temperatur ^ 4))
        ElseIf Temperatur <= 200 Then
            fMattningstryck = 611 * Math.Exp((0.07142753 * Temperatur) - (0.0002600931 * Temperatur ^ 2) + (0.0000006432222999999999 * Temperatur ^ 3) - (0.0000000007410232 * Temperatur ^ 4))
        Else
            fMattningstryck = 2.74219312827204E-04 * Temperatur ^ 4.23882361499908
        End If
    End Function

    ''' <summary>
    ''' Nothing caps the result, so supersaturated input gives more than 100.
    ''' </summary>
    Public Function fRelFukt(ByVal Lufttryck As Double, ByVal Temperatur As Double, ByVal AbsFukt As Double) As Double
        'Returnerar relativa fukthalten av luften i fråga om temperatur, lufttryck och absolut fukthalt
        'Lufttryck i Pa
        'Temperatur i grader C
        'Absfukt i g/kgtl
        'Relfukt i %
        fRelFukt = AbsFukt / 1000 / (0.6222 + AbsFukt / 1000) * Lufttryck / fMattningstryck(Temperatur) * 100
    End Function

    Public Function fEntalpi(ByVal Lufttryck As Double, ByVal Temperatur As Double, ByVal AbsFukt As Double) As Double
        'Returns the airenthalpy in kJ/kg of dry air
        'Lufttryck given in Pascal
        'Temperatur given in Celsius
        'AbsFukt given in g/kgtl

        Dim AbsFuktMax, Vätskefas, Entalpi As Double

        'Beräknar max absolut fukthalt i ånga vid aktuell temperatur och trycket lufttryck
        AbsFuktMax = fAbsFuktMax(Lufttryck, Temperatur) / 1000

        'Beräknar om vatten föreligger i vätskefas
        If Temperatur >= 0 And AbsFukt / 1000 > AbsFuktMax Then
            ' Moisture above saturation counts as liquid water at or above 0 °C and as ice, with
            ' latent heat -334, below it.
            Vätskefas = (AbsFukt / 1000 - AbsFuktMax) * 4.19 * Temperatur
        ElseIf Temperatur < 0 And AbsFukt / 1000 > AbsFuktMax Then
            Vätskefas = (AbsFukt / 1000 - AbsFuktMax) * (-334 + 2.09 * Temperatur)
        Else
            'Om vatten inte föreligger i vätskefas
            Vätskefas = 0
            ' Unsaturated air, so all moisture counts as vapour.
            AbsFuktMax = AbsFukt / 1000
        End If
        'Entalpi beräknas
        Entalpi = 1.01 * Temperatur + AbsFuktMax * (1.86 * Temperatur + 2501) + Vätskefas
        ' Rounded to 0.1 kJ/kg. 20 °C with 10 g/kg gives 45.582, returned as 45.6.
        Entalpi = Math.Round(Entalpi, 1)
        Return Entalpi
    End Function

    ''' <summary>
    ''' Inverse of the enthalpy formula without liquid water. 45.6 kJ/kg with 10 g/kg gives about
    ''' 20.02 °C.
    ''' </summary>
    Public Function fTemperatur(ByVal Entalpi As Double, ByVal AbsFukt As Double) As Double
        'Returns the temperature given in Celsius
        'Entalpi is given in kJ/kg of dry air
        'AbsFukt is given in g/kg

        fTemperatur = (Entalpi - (AbsFukt / 1000 * 2501)) / (1.01 + (AbsFukt / 1000) * 1.86)
    End Function

    ''' <summary>
    ''' P must be positive, because Math.Log of zero or a negative value yields negative infinity or
    ''' NaN.
    ''' </summary>
    Public Function fMattTemperatur(ByVal P As Double) As Double
        'Returnerer mättningstemperaturen i grader C i förhållande till angivna mattningstryck(P)

        If P < 611 Then
            fMattTemperatur = -36.954 * Math.Log(P) + 12.3323 * Math.Log(P) ^ 2 - 1.44599 * Math.Log(P) ^ 3 + 0.065712 * Math.Log(P) ^ 4
        ElseIf P < 101320 Then
            fMattTemperatur = -24.576 * Math.Log(P) + 6.2152 * Math.Log(P) ^ 2 - 0.47549 * Math.Log(P) ^ 3 + 0.016186 * Math.Log(P) ^ 4 + 0.01
        ElseIf P < 1555100 Then
            fMattTemperatur = -28.841 * Math.Log(P) + 7.0525 * Math.Log(P) ^ 2 - 0.52218 * Math.Log(P) ^ 3 + 0.016732 * Math.Log(P) ^ 4 - 0.22
        Else
            fMattTemperatur = 6.92315986 * P ^ 0.23591451
        End If
    End Function

    ''' <summary>
    ''' Steps down in 1 °C steps from at most 100 °C until the enthalpy drops to the target, then up
    ''' in 0.01 °C steps until it reaches it. The result is set back half a fine step.
    ''' </summary>
    Public Function fTemperaturIterering(ByVal Lufttryck As Double, ByVal Entalpi As Double, ByVal RelFukt As Double) As Double
        'Returns the temperature given in Celsius
        'Lufttryck is given in Pa
        'Entalpi is given in kJ/kg
        'RelFukt is given in %
        Dim nuAbsFukt, nuRelFukt, Temperatur1, nuEntalpi As Double

        nuRelFukt = RelFukt / 100

        'Initialiserings anrop
        Temperatur1 = Entalpi + 1
        ' Starting above Entalpi forces at least one pass of the first loop.
        nuEntalpi = Entalpi + 2
        If Temperatur1 > 100 Then Temperatur1 = 100

        'Iterering
        Do While nuEntalpi > Entalpi
            Temperatur1 = Temperatur1 - 1
            nuAbsFukt = fAbsFukt(Lufttryck, Temperatur1, nuRelFukt * 100) / 1000
            nuEntalpi = 1.01 * Temperatur1 + nuAbsFukt * (1.86 * Temperatur1 + 2501)
        Loop
        While nuEntalpi < Entalpi
            Temperatur1 += 0.01
            'Absolutfuktighet
            nuAbsFukt = fAbsFukt(Lufttryck, Temperatur1, nuRelFukt * 100) / 1000
            'Entalpi vid aktuell Temperatur
            nuEntalpi = 1.01 * Temperatur1 + nuAbsFukt * (1.86 * Temperatur1 + 2501)
        End While
        fTemperaturIterering = Temperatur1 - 0.005
    End Function
End Module
