''' <summary>
''' Models a rotary heat-recovery wheel. One of the setRotorData variants stores the type, size,
''' well height, depth and leakage options, and setFlowData stores the outdoor and extract air;
''' whichever runs second triggers calculate, which fills the result fields behind the read-only
''' properties. calculate derives supply and waste air from a channel heat-transfer model and
''' applies type-, well- and velocity-dependent correction tables to pressure drop and efficiencies.
''' It then works out leakage, transfer ratio and an energy rating, the rating from a second Rotor
''' run at fixed conditions. SuggestRotor reruns this same object over many sizes, and pricing and
''' weight read the stored settings.
''' </summary>
Public Class Rotor

    ''' <summary>
    ''' Well-height bands chosen in setRotorDataLeakFull from the numeric well height: XL below
    ''' 1.65, SL below 1.7, L below 2, N at exactly 2 and H above 2. The band, not the number,
    ''' selects most correction tables in calculate and the letter in type strings.
    ''' </summary>
    Private Enum RotorWellHeight
        wXL
        wSL
        wL
        wN
        wH
    End Enum
    ''' <summary>
    ''' Read by calculate's pressure-drop correction tables; most other branches compare the raw
    ''' millimetre depth instead.
    ''' </summary>
    Enum RotorDepth
        d100
        d150
        d200
        d250
    End Enum
    ''' <summary>
    ''' f100 raises the mass-per-area figures in getWeight and getSectorWeight; GetRotorFoil returns
    ''' it only for type OK.
    ''' </summary>
    Enum RotorFoil
        f70
        f100
    End Enum
    ''' <summary>
    ''' Sectorized wheels get higher pressure-drop factors, larger hub deductions, frames and motor
    ''' wheels in the weight, a sector count, and higher pressure-drop warning limits in calculate's
    ''' return code.
    ''' </summary>
    Enum RotorStyle
        Winded
        Sectorized
    End Enum
    ''' <summary>
    ''' Assigned from the type code: OK, OT and OC are rkNonHygro, OE is rkHygro, OM and OH are
    ''' rkSorption. It sets the nominal speed (20 for sorption, 10 otherwise) and picks the RPM
    ''' polynomial for humidity efficiency.
    ''' </summary>
    Private Enum RotorKind
        rkNonHygro
        rkHygro
        rkSorption
    End Enum
    ''' <summary>
    ''' Trial well heights in SuggestRotor; the ordinal indexes Choose (1.7, 2.0, 2.7 and the
    ''' letters L, N, H) and the four-slot block of candidates. The search starts at std and can
    ''' only move down to Low, so Hig is not reached there.
    ''' </summary>
    Private Enum WellHeightPass
        Low
        std
        Hig
    End Enum
    ''' <summary>
    ''' One accepted SuggestRotor trial: its short type string, supply temperature efficiency
    ''' rounded to three decimals and supply pressure drop rounded to a whole number.
    ''' </summary>
    Private Structure RotorCandidate
        Dim typeString As String
        Dim Efficiency As Double
        Dim PressureDrop As Double
    End Structure
    ''' <summary>Different leakage flow options</summary>
    Enum eLeakageCalc
        ''' <summary>Calculation <b>without leakage</b></summary>
        lcNoLeak
        ''' <summary>Calculation with fixed <b>value of leakage</b></summary>
        lcFixed
        ''' <summary>Calculation with calculated leakage flow</summary>
        lcUserDef
    End Enum
    Friend Enum eFixedLeakage
        ''' <summary>Dont use fixed leakage</summary>
        flNone
        ''' <summary>Cassette casing with 3% leakage</summary>
        fl3
        ''' <summary>Rotor with 5% leakage</summary>
        fl5
    End Enum
    ''' <summary>
    ''' Purge sector size; calculate maps pa025, pa050 and pa100 to sector angles 2.5, 5 and 10 for
    ''' the purge-flow formula, lowers temperature and humidity efficiencies by it, and uses it to
    ''' pick the transfer-ratio table.
    ''' </summary>
    Enum ePurgeAngle
        paNone
        pa025
        pa050
        pa100
    End Enum
    ''' <summary>
    ''' bolSetRotor and bolSetFlode record which setter has run, and calculate refuses to run until
    ''' both are True. bolCalcEnergy is True only on the reference rotor that calculate builds, so
    ''' that rotor skips the energy rating instead of building another reference.
    ''' </summary>
    Private bolSetRotor As Boolean = False
    Private bolSetFlode As Boolean = False
    Private bolCalcEnergy As Boolean = False
    ''' <summary>
    ''' Depth in millimetres exactly as passed; pricing, weight, efficiency tables and the transfer
    ''' ratio compare it with 100, 150, 200 and 250.
    ''' </summary>
    Private dRotorDjup As Integer
    ''' <summary>
    ''' Well length is 3.1 for well heights under 1.7 and 4.43 otherwise; foil thickness comes from
    ''' the type table. Both feed the channel geometry in calculate.
    ''' </summary>
    Private dRotorWellängd, dRotorFolietjocklek As Double
    ''' <summary>
    ''' 0 for the non-absorbing types and 2 for OM, OH and OE; fVattenabsorbtion has curves only for
    ''' 1 and 2, and calculate skips the sorption model when this is 0.
    ''' </summary>
    Private dRotorAbsorbtionsmaterial As Short
    ''' <summary>
    ''' The type-table value is multiplied by 0.4 at the end of setup, giving 0.026 for OM and OH
    ''' and 0.00496 for OE; the 0.005 threshold in calculate therefore separates these two groups.
    ''' </summary>
    Private dRotorAbsorbtionskonstant As Double
    Private dRotorWellHöjd As Double
    Private dRotorVärmekap, dRotorDensitet, dRPMnom As Double
    ''' <summary>
    ''' Per-type factor multiplied into L201 in calculate, which drives the humidity effectiveness
    ''' term aU.
    ''' </summary>
    Private dRotorBetaKonstant As Double
    ''' <summary>
    ''' dRPM holds the speed after the 10-to-12 mapping; dDiameter is in millimetres.
    ''' </summary>
    Private dRPM, dDiameter As Double
    ''' <summary>
    ''' The ...In copies keep the relative humidities as given, for HumidityRelativeOutdoor and
    ''' HumidityRelativeExhaust; the plain fields are capped at 95 and used in the calculation.
    ''' </summary>
    Private sOArelfuktIn, sOAVolym, sOAtemperatur, sOArelfukt As Double
    Private sEArelfuktIn, sEAVolym, sEAtemperatur, sEArelfukt As Double
    ''' <summary>
    ''' Air pressure in pascals for the psychrometric calls; calculate replaces zero or less with
    ''' 101300 and writes that back here.
    ''' </summary>
    Private sLuftTryck As Double
    ''' <summary>
    ''' A positive value overrides every computed density (outdoor, extract, mixture, supply,
    ''' waste), so both mass flows become volume times this figure; zero or less lets calculate
    ''' compute each density.
    ''' </summary>
    Private sLuftDensitet As Double
    ''' <summary>
    ''' setRotorData always stores lcNoLeak and setRotorDataLeak always stores lcUserDef, so lcFixed
    ''' arrives only through setRotorDataLeakFull.
    ''' </summary>
    Private udtLeakageCalc As eLeakageCalc = Rotor.eLeakageCalc.lcNoLeak
    Private udtFixedLeakage As eFixedLeakage = Rotor.eFixedLeakage.flNone
    Private udtPurgeAngle As ePurgeAngle = Rotor.ePurgeAngle.paNone
    ''' <summary>
    ''' Supply-minus-extract pressure difference; setRotorDataLeakFull raises an error for negative
    ''' values. It enters the mean leakage pressure, the purge flow, the transfer-ratio band and the
    ''' outdoor air correction factor.
    ''' </summary>
    Private iDifferencePressure As Integer = 0
    Private sCasingType As String = ""
    ''' <summary>
    ''' Supply-side results from calculate: pressure drop, mass flow (volume times density), face
    ''' velocity, and humidity, temperature and enthalpy efficiencies as fractions.
    ''' </summary>
    Private sSupplyTryckfall, sSupplyLuftMassa, sSupplyFaceHastighet, sSupplyFuktEff, sSupplyTempEff, sSupplyEnthalpyEff As Double
    Private sOADensitet, sOAAbsFukt, sOAEntalpi, sSAAbsFukt, sSATemperatur, sSADensitet, sSARelFukt, sSAEntalpi As Double
    Private sExhaustTryckfall, sExhaustLuftMassa, sExhaustFaceHastighet, sExhaustFuktEff, sExhaustTempEff, sExhaustEnthalpyEff As Double
    Private sEADensitet, sEAAbsFukt, sEAEntalpi, sWAAbsFukt, sWATemperatur, sWADensitet, sWARelFukt, sWAEntalpi, sÅtervFukt As Double
    Private sÅtervTemperatur, sÅtervEntalpi, sÅtervLatent, sKondensvatten, sMinRPMTemp, sMinRPMFukt As Double
    ''' <summary>
    ''' Supply efficiencies scaled by supply mass over the smaller of the two mass flows, so they
    ''' are never below the plain efficiencies while supply mass is positive.
    ''' </summary>
    Private sTempEffe, sHumEffe, sEnthalpyEffe As Double
    ''' <summary>
    ''' Filled only when calculate runs without bolCalcEnergy, from the reference run;
    ''' sEnergyEffClass is the H1 to H5 band derived from sEnergyEff.
    ''' </summary>
    Private sEnergyEff, sErpEff As Double
    Private sEnergyEffClass As String

    'Verklig trycksänkning och density och hastighet
    Private sSupplyTryckfallVerklig, sOADensitetVerklig, sSupplyHastighetVerklig As Double
    ''' <summary>
    ''' Actual pressure drops: each drop rescaled to the velocity implied by the computed, not
    ''' overridden, density.
    ''' </summary>
    Private sExhaustTryckfallVerklig, sEADensitetVerklig, sExhaustHastighetVerklig As Double
    ''' <summary>
    ''' sLeakageValue is a percentage of outdoor volume; sLeakageFlow and sPurgeFlow are volume
    ''' flows in the unit of the inputs.
    ''' </summary>
    Private sLeakageValue, sLeakageFlow, sPurgeFlow As Double
    Private sMeanLeakagePressureDrop As Double
    ''' <summary>
    ''' sOACF is the outdoor air correction factor, where 1 means no extra outdoor air; sEATR is the
    ''' exhaust transfer ratio in percent; sNetSupply is the outdoor volume reduced by that
    ''' percentage.
    ''' </summary>
    Private sOACF, sEATR, sNetSupply As Double
    ''' <summary>
    ''' Flows and mass flows corrected with the correction factor before its later adjustments;
    ''' which side carries the extra air depends on the sign of the difference pressure.
    ''' </summary>
    Private sOAMassCorrOACF, sOAFlowCorrOACF, sWAFlowCorrOACF, sWAMassCorrOACF, sSAMassCorrOACF, sSAFlowCorrOACF, sEAFlowCorrOACF, sEAMassCorrOACF As Double
    Private udtStyle As RotorStyle
    Private udtFoil As RotorFoil
    Private udtDepth As RotorDepth
    Private udtWell As RotorWellHeight
    Private bHoriz As Boolean
    Private strType As String
    Private udtRotorKind As RotorKind

    ''' <summary>
    ''' Pressure-drop multipliers: 1.3 for the standard types, 1.45 for OM and OH, and a further
    ''' 1.05 for sectorized wheels; cRaisePDSect also serves as a velocity-band factor for OM.
    ''' cAddToPDSTD is added after scaling.
    ''' </summary>
    Private Const cRaisePDStd As Double = 1.3
    Private Const cRaisePDHS As Double = 1.45
    Private Const cRaisePDSect As Double = 1.05
    Private Const cAddToPDSTD As Short = 10
    ''' <summary>
    ''' Scale the balanced temperature effectiveness aZ: 0.96224 for the standard types, 0.960425
    ''' for OM and OH.
    ''' </summary>
    Private Const cFactTempEffSTD As Double = 96.224# / 100.0#
    Private Const cFactTempEffHS As Double = 96.0425# / 100.0#
    ''' <summary>
    ''' Fraction of the full face area taken as open area when computing the channel velocities FS
    ''' and FEA.
    ''' </summary>
    Private Const cFreeArea As Double = 0.4700636942675

    ''' <summary>
    ''' Set per type by setRotorDataLeakFull and read by calculate; AddToPD is 10, or 12 for OE at
    ''' depth 100.
    ''' </summary>
    Private FactorPDSupply, FactorPDExhaust, AddToPD, FactorTempEff As Double

    ''' <summary>
    ''' Clamped linear interpolation that returns the end value outside [lowend, highend].
    ''' Interpolate(2.5, 3.5, 1, 0.93, 3.0) gives 1 − 0.07 × 0.5 = 0.965, and any value above 3.5
    ''' gives 0.93.
    ''' </summary>
    Private Function Interpolate(ByVal lowend As Double, ByVal highend As Double, ByVal lowval As Double, ByVal highval As Double, ByVal currentval As Double) As Double
        If currentval < lowend Then
            Interpolate = lowval
        ElseIf currentval > highend Then
            Interpolate = highval
        Else
            Interpolate = lowval + (highval - lowval) * ((currentval - lowend) / (highend - lowend))
        End If
    End Function
    Private Function Extrapolate(ByVal lowend As Double, ByVal highend As Double, ByVal lowval As Double, ByVal highval As Double, ByVal currentval As Double) As Double
        Extrapolate = lowval + (highval - lowval) * ((currentval - lowend) / (highend - lowend))
    End Function
    ''' <summary>
    ''' Returns 0 instead of dividing by zero. Callers rely on this: a missing flow, a zero velocity
    ''' or a paNone purge sector then yields zero results, not infinities.
    ''' </summary>
    Private Function SafeDivide(ByVal divend As Double, ByVal divisor As Double) As Double
        If divisor = 0 Then
            SafeDivide = 0
        Else
            SafeDivide = divend / divisor
        End If
    End Function
    ''' <summary>
    ''' Resets every slot of the array, so points left by an earlier table in calculate do not carry
    ''' over. y is filled with 1, so an unset point means no correction.
    ''' </summary>
    Private Sub FillArray(ByRef arrtofill() As Double, ByVal fillvalue As Double)
        Dim i As Integer
        For i = 0 To UBound(arrtofill)
            arrtofill(i) = fillvalue
        Next
    End Sub
    ''' <summary>
    ''' Searches rotor sizes for this object's flow data. Returns True with a semicolon-separated
    ''' list in SuggestedRotors, or False with a message. It starts at the largest diameter the
    ''' casing allows with the N well height, steps the diameter down, and records sizes whose
    ''' rounded pressure drop stays within 115 % of MaxPressureDrop. After a second miss on
    ''' efficiency it restarts from the largest size with the L well height. Each trial recalculates
    ''' this object, so setFlowData must have run first, and earlier rotor settings are replaced.
    ''' </summary>
    Function SuggestRotor(ByVal RotorType As String, ByVal RotorRPM As Double, ByVal CasingType As String, ByVal MaxCasingSize As Integer, ByVal MinEfficiency As Double, ByVal MaxPressureDrop As Double, ByRef SuggestedRotors As String) As Boolean
        Dim Count As Integer
        Dim CasingOBJ As New Casing
        Dim rotorDiameter As Integer
        Dim intDia As Integer
        Dim stepSize As Integer
        Dim largestTried As String
        Dim i As Short
        Dim standardtempOnly As Boolean
        ' Two blocks of four slots: 4 to 7 for the std pass and 0 to 3 for the Low pass. The
        ' newest accepted trial sits at the lowest index of its block and older ones shift up, so
        ' at most the last four accepted sizes of each pass survive.
        Dim rUArr(2 * 4 - 1) As RotorCandidate
        Dim pass As WellHeightPass

        On Error GoTo Failure

        ' Rounding the target to three decimals matches the rounding applied to each trial's
        ' efficiency, so a trial exactly at the target compares equal.
        MinEfficiency = Math.Round(MinEfficiency, 3)
        ' Allows 15 % above the requested limit: with 150 requested, trials up to 172.5 are
        ' accepted.
        MaxPressureDrop = MaxPressureDrop * 1.15
        pass = WellHeightPass.std

        If bolSetFlode = False Then
            SuggestedRotors = "Flow data not set"
            SuggestRotor = False
            Exit Function
        End If

        ' largestPossibleRotor fills rotorDiameter through its ByRef argument; intDia keeps that
        ' start so a new pass can restart from it.
        If CasingOBJ.largestPossibleRotor(MaxCasingSize, CasingType, Rotor.RotorDepth.d200, rotorDiameter) = False Then
            SuggestedRotors = "Could not get largest possible rotor size"
            SuggestRotor = False
            Exit Function
        End If
        ' largestTried keeps only the first trial, the largest size at the std well height, and is
        ' returned alone when no trial is accepted.
        largestTried = ""
        intDia = rotorDiameter

        Do While rotorDiameter >= 400
            ' Each trial overwrites this object's rotor settings and results. After the call the
            ' object holds the last size tried, with no leakage, depth 200, f70, winded up to 2450
            ' and sectorized above, as the names say. Well height 1.7 falls in the wL band and 2.0
            ' in wN, which matches the "L"/"N" letters in the names.
            setRotorData(RotorType, RotorRPM, rotorDiameter, CDbl(Choose(pass + 1, 1.7, 2.0, 2.7)), 200, If(rotorDiameter <= 2450, Rotor.RotorStyle.Winded, Rotor.RotorStyle.Sectorized), Rotor.RotorFoil.f70, False)
            ' Count totals the trials in the current pass that miss the efficiency target; it is
            ' reset only when the pass changes.
            If Math.Round(Me.EfficiencyTemperatureSupply, 3) < MinEfficiency Then
                Count = Count + 1
            End If

            If largestTried = "" Then largestTried = RotorType & "-" & CStr(Choose(pass + 1, "L", "N", "H")) & If(rotorDiameter <= 2450, "-W-", "-S-") & rotorDiameter

            ' A trial is kept if it meets the efficiency target or is one of the first two misses
            ' of the pass, and its rounded pressure drop is within the widened limit. With target
            ' 0.750 and limit 172.5, a trial at 0.742 and 140 is kept as the first miss.
            If ((Math.Round(Me.EfficiencyTemperatureSupply, 3) >= MinEfficiency) Or (Count <= 2)) And (Math.Round(PressuredropSupply) <= MaxPressureDrop) Then
                ' Moves the block's entries up one slot, dropping the oldest, so slot pass*4 can
                ' take the new candidate.
                For i = 3 To 1 Step -1
                    rUArr(pass * 4 + i).typeString = rUArr(pass * 4 + i - 1).typeString
                    rUArr(pass * 4 + i).Efficiency = rUArr(pass * 4 + i - 1).Efficiency
                    rUArr(pass * 4 + i).PressureDrop = rUArr(pass * 4 + i - 1).PressureDrop
                Next i
                rUArr(pass * 4).typeString = RotorType & "-" & CStr(Choose(pass + 1, "L", "N", "H")) & If(rotorDiameter <= 2450, "-W-", "-S-") & rotorDiameter
                rUArr(pass * 4).Efficiency = Math.Round(Me.EfficiencyTemperatureSupply, 3)
                rUArr(pass * 4).PressureDrop = Math.Round(Me.PressuredropSupply)
            End If

            ' On the second miss the search either retries the whole size range with the next
            ' lower well height, when the pressure drop still fits and Low has not been tried, or
            ' it ends. Continue Do skips the diameter step, so the restart begins exactly at
            ' intDia.
            If (Math.Round(Me.EfficiencyTemperatureSupply, 3) < MinEfficiency) And Count >= 2 Then
                If Math.Round(Me.PressuredropSupply) <= MaxPressureDrop And pass <> WellHeightPass.Low Then
                    Count = 0
                    rotorDiameter = intDia
                    pass = CType(pass - 1, WellHeightPass)
                    Continue Do
                End If
                Exit Do
            End If

            ' The step is 50 up to 1500, 100 below 3000 and 200 from 3000. An off-grid diameter is
            ' first snapped down: 2475 becomes 2400, then 2300. 1520 uses step 100 and becomes
            ' 1500, and steps of 50 follow.
            stepSize = If(rotorDiameter <= 1500, 50, If(rotorDiameter < 3000, 100, 200))
            If Int(rotorDiameter / stepSize) * stepSize <> rotorDiameter Then
                rotorDiameter = CInt(Int(rotorDiameter / stepSize) * stepSize)
            Else
                rotorDiameter = rotorDiameter - stepSize
            End If
        Loop

        SuggestedRotors = ""

        ' Lists slots 7 down to 0: the std block and then the Low block, each from its oldest
        ' (largest) surviving size to its newest (smallest).
        For i = 7 To 0 Step -1
            If rUArr(i).typeString <> "" Then
                ' Marks at most one entry with a star: slot 6 when it meets the target, otherwise
                ' the first of slots 5, 4, 2, 1 or 0 that does. standardtempOnly then blocks
                ' further stars. Slots 7 and 3 are never starred.
                If ((i = 6) Or (i = 5 And Not standardtempOnly) Or (i = 4 And Not standardtempOnly) Or (i = 2 And Not standardtempOnly) _
                    Or (i = 1 And Not standardtempOnly) Or (i = 0 And Not standardtempOnly)) _
                    And rUArr(i).Efficiency >= MinEfficiency Then
                    SuggestedRotors = SuggestedRotors & "*"
                    standardtempOnly = True
                End If
                SuggestedRotors = SuggestedRotors & rUArr(i).typeString & ";"
            End If
        Next i

        ' With nothing accepted, the caller still receives the first and largest trial, with no
        ' trailing semicolon.
        If SuggestedRotors = "" Then SuggestedRotors = largestTried

        SuggestRotor = True
        On Error GoTo 0
        Exit Function
' Any runtime error ends here, including the error raised for an unknown rotor type inside
' setRotorData; SuggestedRotors then holds "number: description".
Failure:
        SuggestedRotors = CStr(Err.Number) & ": " & Err.Description
        SuggestRotor = False
    End Function
    ''' <summary>
    ''' Letter for the current well band; wN falls to Case Else and gives "N".
    ''' </summary>
    Private Function wellheightString() As String
        Dim strTemp As String

        Select Case udtWell
            Case RotorWellHeight.wXL
                strTemp = "XL"
            Case RotorWellHeight.wSL
                strTemp = "SL"
            Case RotorWellHeight.wL
                strTemp = "L"
            Case RotorWellHeight.wH
                strTemp = "H"
            Case Else
                strTemp = "N"
        End Select
        wellheightString = strTemp
    End Function
    ''' <summary>
    ''' Builds "&lt;Tradename&gt; &lt;type&gt; - &lt;well letter&gt; - &lt;S or W&gt; -
    ''' &lt;diameter&gt;" and adds " - &lt;depth&gt;" only when the depth is not 200. Type OE, band
    ''' N, winded, 1200 mm at depth 250 gives "&lt;Tradename&gt; OE - N - W - 1200 - 250".
    ''' </summary>
    Function typeString(Optional ByVal Tradename As String = "FENDALIN") As String
        Dim rotType As String
        rotType = Tradename & " " & strType & " - " & wellheightString()
        If udtStyle = Rotor.RotorStyle.Sectorized Then
            rotType = rotType & " - S"
        Else
            rotType = rotType & " - W"
        End If
        rotType = rotType & " - " & dDiameter
        If dRotorDjup <> 200 Then
            rotType = rotType & " - " & dRotorDjup
        End If

        typeString = rotType
    End Function

    ''' <summary>
    ''' Rotor settings with no leakage model: passes lcNoLeak, no fixed leakage, no purge, zero
    ''' difference pressure and no casing, and returns setRotorDataLeakFull's code.
    ''' </summary>
    Function setRotorData(ByVal Typ As String, ByVal RPM As Double, ByVal Diam As Integer, ByVal Wellh As Double, ByVal Depth As Integer, Optional ByVal rStyle As RotorStyle = RotorStyle.Winded, Optional ByVal rFoil As RotorFoil = RotorFoil.f70, Optional ByVal bHorizontal As Boolean = False) As Integer
        Return setRotorDataLeakFull(Typ, RPM, Diam, Wellh, Depth, rStyle, rFoil, bHorizontal, eLeakageCalc.lcNoLeak, Rotor.eFixedLeakage.flNone, Rotor.ePurgeAngle.paNone, 0, "")
    End Function
    ''' <summary>
    ''' Same as <b>setRotorData</b> only that it takes <b>purge</b>, <b>differencepressure </b>and <b>casing type</b>
    ''' as parameters and calculates the <b>leakage</b>.
    ''' </summary>
    ''' <param name="Typ">Rotor type, string, OM, OC, OK, OE, OH etc. <b>Same as setrotordata!</b></param>
    ''' <param name="RPM">Rotor speed <b>Same as setrotordata!</b></param>
    ''' <param name="Diam">Rotor diameter <b>Same as setrotordata!</b></param>
    ''' <param name="Wellh">Wellheight, N = 2 <b>Same as setrotordata!</b></param>
    ''' <param name="Depth">Depth of rotor in mm, <b>Same as setrotordata!</b></param>
    ''' <param name="rStyle">Rotor style, winded or sectorized. <b>Same as setrotordata!</b></param>
    ''' <param name="rFoil">Rotor foil, 70 or 100 mum <b>Same as setrotordata!</b></param>
    ''' <param name="bHorizontal">Set to true for a horizontal rotor <b>Same as setrotordata!</b></param>
    ''' <param name="PurgeSectorAngle">Purge sector angle for rotor</param>
    ''' <param name="DifferencePressure">Difference pressure around rotor, (pressure in supply side minus pressure in extract side.)</param>
    ''' <param name="CasingType">Casing type</param>
    Function setRotorDataLeak(ByVal Typ As String, ByVal RPM As Double, ByVal Diam As Integer, ByVal Wellh As Double, ByVal Depth As Integer, Optional ByVal rStyle As RotorStyle = RotorStyle.Winded, Optional ByVal rFoil As RotorFoil = RotorFoil.f70, Optional ByVal bHorizontal As Boolean = False, Optional ByVal PurgeSectorAngle As ePurgeAngle = Rotor.ePurgeAngle.paNone, Optional ByVal DifferencePressure As Integer = 0, Optional ByVal CasingType As String = "") As Integer
        ' Forces lcUserDef, so calculate computes purge and leakage flows from the purge angle and
        ' the difference pressure.
        Return setRotorDataLeakFull(Typ, RPM, Diam, Wellh, Depth, rStyle, rFoil, bHorizontal, eLeakageCalc.lcUserDef, Rotor.eFixedLeakage.flNone, PurgeSectorAngle, DifferencePressure, CasingType)
    End Function
    ''' <summary>
    ''' Stores all rotor settings and derives the material constants and pressure-drop factors for
    ''' the type. Returns calculate's status when setFlowData has already run, otherwise 0. An
    ''' unknown type or a negative difference pressure raises an error, and settings stored before
    ''' that check keep their new values.
    ''' </summary>
    Friend Function setRotorDataLeakFull(ByVal Typ As String, ByVal RPM As Double, ByVal Diam As Integer, ByVal Wellh As Double, ByVal Depth As Integer, Optional ByVal rStyle As RotorStyle = RotorStyle.Winded, Optional ByVal rFoil As RotorFoil = RotorFoil.f70, Optional ByVal bHorizontal As Boolean = False, Optional ByVal LeakageCalc As eLeakageCalc = Rotor.eLeakageCalc.lcNoLeak, Optional ByVal FixedLeakage As eFixedLeakage = Rotor.eFixedLeakage.flNone, Optional ByVal PurgeSectorAngle As ePurgeAngle = Rotor.ePurgeAngle.paNone, Optional ByVal DifferencePressure As Integer = 0, Optional ByVal CasingType As String = "") As Integer

        strType = Typ

        dRPM = RPM

        ' Speeds above 10 up to 12 are stored as 10. The nominal 12 from GetNominalRPM therefore
        ' equals dRPMnom for non-sorption types, and no RPM correction is applied.
        If RPM > 10 And RPM <= 12 Then
            dRPM = 10
        Else
            dRPM = RPM
        End If

        dDiameter = Diam

        ' A non-positive well height becomes 0.0001, so the geometry and the power law in
        ' getWeight see a positive value; it then falls in the XL band.
        If Wellh <= 0 Then
            dRotorWellHöjd = 0.0001
        Else
            dRotorWellHöjd = Wellh
        End If

        dRotorDjup = Depth
        ' An enum argument is never Nothing, so style and foil are always copied from the
        ' arguments.
        If Not IsNothing(rStyle) Then udtStyle = rStyle
        If Not IsNothing(rFoil) Then udtFoil = rFoil
        bHoriz = bHorizontal
        ' Any depth other than 100, 150 or 250 maps to d200.
        udtDepth = If(dRotorDjup = 100, RotorDepth.d100, If(dRotorDjup = 150, RotorDepth.d150, If(dRotorDjup = 250, RotorDepth.d250, RotorDepth.d200)))

        'Sätter upp wellheight
        If dRotorWellHöjd < 1.65 Then
            ' Only exactly 2 gives wN: 1.99 is wL and 2.01 is wH. The range 1.65 to just under 1.7
            ' is wSL.
            udtWell = Rotor.RotorWellHeight.wXL
        ElseIf dRotorWellHöjd < 1.7 Then
            udtWell = Rotor.RotorWellHeight.wSL
        ElseIf dRotorWellHöjd < 2 Then
            udtWell = Rotor.RotorWellHeight.wL
        ElseIf dRotorWellHöjd > 2 Then
            udtWell = Rotor.RotorWellHeight.wH
        Else
            udtWell = Rotor.RotorWellHeight.wN
        End If

        ' Compares the argument, not the stored height; the two differ only for non-positive
        ' input, which is below 1.7 either way.
        If (Wellh < 1.7) Then
            dRotorWellängd = 3.1
        Else
            dRotorWellängd = 4.43
        End If

        udtLeakageCalc = LeakageCalc
        udtFixedLeakage = FixedLeakage
        udtPurgeAngle = PurgeSectorAngle
        iDifferencePressure = DifferencePressure
        sCasingType = CasingType

        ' A casing name that Casing.GetCasingType reports as casingNone is cleared, so calculate's
        ' casing checks ("CS", "OCS", "D", "DS") see only recognised names.
        If sCasingType <> "" Then
            If Casing.GetCasingType(CasingType) = Casing.CasingTypes.casingNone Then sCasingType = ""
        End If

        ' Reset on each call because the OE branch below adds to it; otherwise repeated calls
        ' would accumulate.
        AddToPD = cAddToPDSTD


        ' Per-type material table: density, heat capacity, foil thickness, absorbent material and
        ' constant, beta constant, pressure-drop factors and temperature-effectiveness factor. Any
        ' other type code raises an error.
        Select Case strType
            Case "OK"
                udtRotorKind = Rotor.RotorKind.rkNonHygro
                dRotorDensitet = 2700
                dRotorVärmekap = 0.94
                dRotorFolietjocklek = 0.1
                dRotorAbsorbtionsmaterial = 0
                dRotorAbsorbtionskonstant = 0
                dRotorBetaKonstant = 0.12
                FactorPDSupply = cRaisePDStd
                FactorPDExhaust = cRaisePDStd
                FactorTempEff = cFactTempEffSTD
            ' OM and OH share all material data here; they differ later through separate
            ' pressure-drop and humidity corrections in calculate.
            Case "OM", "OH"
                udtRotorKind = Rotor.RotorKind.rkSorption
                dRotorDensitet = 2700
                dRotorVärmekap = 1.5
                dRotorFolietjocklek = 0.07
                dRotorAbsorbtionsmaterial = 2
                dRotorAbsorbtionskonstant = 0.065
                dRotorBetaKonstant = 1.5
                FactorPDSupply = cRaisePDHS
                FactorPDExhaust = cRaisePDHS
                FactorTempEff = cFactTempEffHS
            Case "OT"
                udtRotorKind = Rotor.RotorKind.rkNonHygro
                dRotorDensitet = 2700
                dRotorVärmekap = 0.96
                dRotorFolietjocklek = 0.07
                dRotorAbsorbtionsmaterial = 0
                dRotorAbsorbtionskonstant = 0
                dRotorBetaKonstant = 0.12
                FactorPDSupply = cRaisePDStd
                FactorPDExhaust = cRaisePDStd
                ' At depth 250 the OT and OE pressure-drop factors become 1.3 × 1.04 = 1.352.
                If dRotorDjup = 250 Then
                    FactorPDSupply = FactorPDSupply * 1.04
                    FactorPDExhaust = FactorPDExhaust * 1.04
                End If
                FactorTempEff = cFactTempEffSTD
            Case "OC"
                udtRotorKind = Rotor.RotorKind.rkNonHygro
                dRotorDensitet = 2700
                dRotorVärmekap = 0.9
                dRotorFolietjocklek = 0.07
                dRotorAbsorbtionsmaterial = 0
                dRotorAbsorbtionskonstant = 0
                dRotorBetaKonstant = 0.12
                FactorPDSupply = cRaisePDStd
                FactorPDExhaust = cRaisePDStd
                FactorTempEff = cFactTempEffSTD
            Case "OE"
                udtRotorKind = Rotor.RotorKind.rkHygro
                dRotorDensitet = 2700
                dRotorVärmekap = 0.96
                dRotorFolietjocklek = 0.072
                dRotorAbsorbtionsmaterial = 2
                dRotorAbsorbtionskonstant = 0.0124
                dRotorBetaKonstant = 0.088
                FactorPDSupply = cRaisePDStd
                FactorPDExhaust = cRaisePDStd
                ' OE at depth 100 adds 12 instead of 10 after scaling.
                If dRotorDjup = 100 Then
                    AddToPD = AddToPD + 2
                ElseIf dRotorDjup = 250 Then
                    FactorPDSupply = FactorPDSupply * 1.04
                    FactorPDExhaust = FactorPDExhaust * 1.04
                End If
                FactorTempEff = cFactTempEffSTD
            ' Err.Raise throws to the caller. SuggestRotor's handler turns the error into a
            ' message; other callers receive the exception.
            Case Else
                Err.Clear()
                Err.Raise(-2147221492, "Rotordata setup", "This rotortype is not defined. You must not use any other than OT, OC, OK, OE, OH, OM.")
                setRotorDataLeakFull = -2147221492
                Exit Function
        End Select

        ' Checked after the type table has already been written into the fields.
        If iDifferencePressure < 0 Then
            Err.Clear()
            Err.Raise(-2147221491, "Rotordata setup", "Difference pressure P2-3 < 0 not allowed.")
            setRotorDataLeakFull = -2147221491
            Exit Function
        End If

        ' Applied after the table on every call, so the stored constant is 0.4 times the table
        ' value, for example 0.065 → 0.026.
        dRotorAbsorbtionskonstant = dRotorAbsorbtionskonstant * 0.4
        ' Sectorized wheels get another 5 %: a standard type goes from 1.3 to 1.365, OM or OH from
        ' 1.45 to 1.5225.
        If rStyle = RotorStyle.Sectorized Then
            FactorPDSupply = FactorPDSupply * cRaisePDSect
            FactorPDExhaust = FactorPDExhaust * cRaisePDSect
        End If

        ' Nominal speed that calculate compares with dRPM; the RPM corrections apply only when the
        ' two differ.
        If udtRotorKind = RotorKind.rkSorption Then
            dRPMnom = 20
        Else
            dRPMnom = 10
        End If

        bolSetRotor = True

        ' Whichever setter runs second triggers the calculation, so callers may set rotor and flow
        ' in either order. Any later call to either setter recalculates with the data the other
        ' one stored.
        If bolSetFlode = True Then
            setRotorDataLeakFull = calculate()
        Else
            setRotorDataLeakFull = 0
            Exit Function
        End If
    End Function


    ''' <summary>
    ''' Stores outdoor ("in") and extract ("out") volume, temperature and relative humidity, plus
    ''' air pressure and density. Returns calculate's status when rotor data is already set,
    ''' otherwise 0.
    ''' </summary>
    Function setFlowData(ByVal inVolume As Double, ByVal inTemperature As Double, ByVal inRelativeHumidity As Double, ByVal outVolume As Double, ByVal outTemperature As Double, ByVal outRelativeHumidity As Double, ByVal AirPressure As Double, ByVal AirDensity As Double) As Integer
        sOAVolym = inVolume
        sOAtemperatur = inTemperature
        sOArelfuktIn = inRelativeHumidity
        sOArelfukt = inRelativeHumidity
        sEAVolym = outVolume
        sEAtemperatur = outTemperature
        sEArelfuktIn = outRelativeHumidity
        sEArelfukt = outRelativeHumidity
        sLuftTryck = AirPressure
        sLuftDensitet = AirDensity

        ' The cap applies only to the calculation; the uncapped values stay in the ...In fields.
        If sOArelfukt > 95 Then sOArelfukt = 95
        If sEArelfukt > 95 Then sEArelfukt = 95

        bolSetFlode = True

        If bolSetRotor = True Then
            setFlowData = calculate()
        Else
            setFlowData = 0
            Exit Function
        End If
    End Function


    ''' <summary>
    ''' Returns -1 when no rotor is set or the price list cannot be opened, otherwise whatever
    ''' pCurrentList.getRotorPrice returns for the type code and diameter.
    ''' </summary>
    Function getPrice(ByVal FileName As String) As Double
        Dim rotSize As String
        Dim rotCode As String

        If Not bolSetRotor Then
            Return -1
        Else


            ' Depth code digit: 100 → "1", 200 → "2", 150 → "3", 250 → "4", anything else "?".
            If dRotorDjup = 100 Then
                rotSize = "1"
            ElseIf dRotorDjup = 200 Then
                rotSize = "2"
            ElseIf dRotorDjup = 150 Then
                rotSize = "3"
            ElseIf dRotorDjup = 250 Then
                rotSize = "4"
            Else
                rotSize = "?"
            End If

            ' The code is type-well-style-depth-H, with the last part empty for vertical wheels.
            ' An OE rotor with band N, winded, depth 200 and vertical gives "OE-N-W-2-".
            rotCode = strType & "-" & wellheightString() & "-" & If(udtStyle = RotorStyle.Sectorized, "S", "W") & "-" & rotSize & "-" & If(bHoriz, "H", "")

            'Öppnar listan om den inte redan är öppen
            If pCurrentList.FileName <> FileName Then
                ' The list is reopened only when pCurrentList reports a different file name; a
                ' failed open returns -1.
                If Not pCurrentList.openFile(FileName, True) Then
                    getPrice = -1
                    Exit Function
                End If
            End If

            'Hämtar priset
            getPrice = pCurrentList.getRotorPrice(rotCode, CInt(dDiameter + 0.5))
        End If
    End Function

    ''' <summary>
    ''' Returns 0 before rotor data is set. The weight is face area times a mass per area that falls
    ''' with well height, plus axle terms; sectorized wheels add frames, motor wheels and a
    ''' size-based extra. The total is then scaled for depth and style.
    ''' </summary>
    Function getWeight() As Double
        Dim rotVolym, rotAxelVolym, rotTotalVikt, densitet As Double

        If Not bolSetRotor Then
            Return 0
        Else
            ' Power law in well height, nearly inverse: f70 at well height 2.0 gives 92.108 ×
            ' 2^−0.9716 ≈ 46.97.
            If udtFoil = RotorFoil.f100 Then
                densitet = 131.58259638862 * Math.Pow(dRotorWellHöjd, -0.971578700709043)
            Else
                densitet = 92.107817472053 * Math.Pow(dRotorWellHöjd, -0.97157870070936)
            End If
            ' Scales by material density relative to 2700; every type in the table uses 2700, so
            ' the factor is 1 for all listed types.
            densitet = densitet / 2700 * dRotorDensitet
            ' π·(D/2000)², the face area in square metres for a diameter in millimetres.
            rotVolym = 3.141592654 * ((dDiameter / 2000) ^ 2)
            ' π·D/1000, the circumference in metres; twice this value forms the axle term.
            rotAxelVolym = 3.141592654 * (dDiameter / 1000)
            Const RotorFrameWeightPerMeter As Double = 7.04

            Dim frame As Double
            Dim axle As Double
            Dim ExtraWeight As Double
            Dim motorwheels As Double

            'Beräkna vikten av axlar
            axle = rotAxelVolym * 2

            ' The frame count rises with diameter (2, 3, then 4 frames), and above 3500 mm the
            ' weight per metre is 10.56 instead of 7.04.
            If udtStyle = RotorStyle.Sectorized Then
                'Beräknar vikten av ramarna
                If dDiameter < 1700 Then
                    frame = (dDiameter / 1000) * RotorFrameWeightPerMeter * 2
                ElseIf dDiameter < 2800 Then
                    frame = (dDiameter / 1000) * RotorFrameWeightPerMeter * 3
                ElseIf dDiameter < 3500 Then
                    frame = (dDiameter / 1000) * RotorFrameWeightPerMeter * 4
                Else
                    frame = (dDiameter / 1000) * 10.56 * 4
                End If
                'Motorhjul
                motorwheels = rotAxelVolym * 0.22 * 0.003 * 8000

                ' Fixed extra weight by diameter band, from 8 below 1700 mm up to 35 at 3500 mm
                ' and above.
                If dDiameter < 1700 Then
                    ExtraWeight = 8
                ElseIf dDiameter < 2200 Then
                    ExtraWeight = 12
                ElseIf dDiameter < 2800 Then
                    ExtraWeight = 16
                ElseIf dDiameter < 3100 Then
                    ExtraWeight = 18
                ElseIf dDiameter < 3500 Then
                    ExtraWeight = 25
                Else
                    ExtraWeight = 35
                End If
            Else
                frame = 0
                motorwheels = 0
                ExtraWeight = 0
            End If

            ' Example for a winded f70 wheel, well 2.0, 1000 mm, depth 200: 0.7854 × 46.97 ≈ 36.9,
            ' plus the axle term 6.28, gives 43.2. The winded factor below makes this 38.9.
            rotTotalVikt = rotVolym * densitet + axle + frame + motorwheels + ExtraWeight

            ' Depth 100 halves the weight and depth 150 keeps three quarters; 200 and 250 are
            ' unchanged.
            If dRotorDjup = 100 Then
                rotTotalVikt = rotTotalVikt / 2
            ElseIf dRotorDjup = 150 Then
                rotTotalVikt = rotTotalVikt * 0.75
            End If

            ' Winded wheels under depth 250 lose 10 %.
            If udtStyle = RotorStyle.Winded Then
                If dRotorDjup < 250 Then rotTotalVikt = rotTotalVikt * 0.9
            End If

            getWeight = rotTotalVikt
        End If
    End Function

    ''' <summary>
    ''' Sectorized wheels get 4, 6, 8, 16 or 24 sectors by diameter band. Winded wheels, and
    ''' diameters below 400 or from 5031 up, give 0.
    ''' </summary>
    Friend Function getSectorCount() As Short
        Dim sectorCount As Short

        If udtStyle = RotorStyle.Sectorized Then
            If dDiameter < 400 Then
                sectorCount = 0
            ElseIf dDiameter < 1700 Then
                sectorCount = 4
            ElseIf dDiameter < 2700 Then
                sectorCount = 6
            ElseIf dDiameter < 3550 Then
                sectorCount = 8
            ElseIf dDiameter < 4600 Then
                sectorCount = 16
            ElseIf dDiameter < 5031 Then
                sectorCount = 24
            Else
                sectorCount = 0
            End If
        Else
            sectorCount = 0
        End If

        getSectorCount = sectorCount
    End Function
    ''' <summary>
    ''' Weight of one sector, rounded to an integer: mass per area from the well band and foil,
    ''' times the area term, divided by getSectorCount. Winded wheels and out-of-range diameters
    ''' have no sectors and return 0.
    ''' </summary>
    Friend Function getSectorWeight() As Integer
        Dim SectorWeight, oneSectorWeight As Double
        Dim WeightPerArea As Integer
        Dim counts As Integer

        If udtWell = Rotor.RotorWellHeight.wXL Then
            WeightPerArea = If(udtFoil = Rotor.RotorFoil.f100, 87, 52)
        ElseIf udtWell = Rotor.RotorWellHeight.wSL Then
            WeightPerArea = If(udtFoil = Rotor.RotorFoil.f100, 83, 49)
        ElseIf udtWell = Rotor.RotorWellHeight.wL Then
            WeightPerArea = If(udtFoil = Rotor.RotorFoil.f100, 78, 45)
        ElseIf udtWell = Rotor.RotorWellHeight.wN Then
            WeightPerArea = If(udtFoil = Rotor.RotorFoil.f100, 65, 38)
        ElseIf udtWell = Rotor.RotorWellHeight.wH Then
            WeightPerArea = If(udtFoil = Rotor.RotorFoil.f100, 50, 30)
        Else
            WeightPerArea = 0
        End If

        ' 0.25·(D/1000)²·Pi() times the mass per area; no hub is subtracted, unlike calculate's
        ' FaceArea.
        SectorWeight = 0.25 * ((dDiameter / 1000) ^ 2) * Pi() * WeightPerArea
        'get sector counts
        counts = getSectorCount()
        If counts > 0 Then
            oneSectorWeight = SectorWeight / counts
        Else
            oneSectorWeight = 0
        End If
        getSectorWeight = CInt(Math.Round(oneSectorWeight))
    End Function


    ''' <summary>
    ''' Set only on the reference rotor that calculate creates, to stop that rotor from building its
    ''' own reference.
    ''' </summary>
    Private WriteOnly Property CalcEnergy() As Boolean
        Set(ByVal Value As Boolean)
            bolCalcEnergy = Value
        End Set
    End Property

    Public ReadOnly Property Style() As RotorStyle
        Get
            Style = udtStyle
            Exit Property
        End Get
    End Property

    Public ReadOnly Property Depth() As RotorDepth
        Get
            Depth = udtDepth
            Exit Property
        End Get
    End Property
    Public ReadOnly Property Foil() As RotorFoil
        Get
            Foil = udtFoil
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Converts the stored millimetre diameter with CInt; calculate passes this value to the
    ''' reference rotor.
    ''' </summary>
    Public ReadOnly Property Diameter() As Integer
        Get
            Diameter = CInt(dDiameter)
            Exit Property
        End Get
    End Property
    Public ReadOnly Property HumidityAbsoluteOutdoor() As Double
        Get
            HumidityAbsoluteOutdoor = sOAAbsFukt
            Exit Property
        End Get
    End Property
    Public ReadOnly Property DensityOutdoor() As Double
        Get
            DensityOutdoor = sOADensitet
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EnthalpyOutdoor() As Double
        Get
            EnthalpyOutdoor = sOAEntalpi
            Exit Property
        End Get
    End Property
    Public ReadOnly Property HumidityAbsoluteSupply() As Double
        Get
            HumidityAbsoluteSupply = sSAAbsFukt
            Exit Property
        End Get
    End Property
    Public ReadOnly Property DensitySupply() As Double
        Get
            DensitySupply = sSADensitet
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EnthalpySupply() As Double
        Get
            EnthalpySupply = sSAEntalpi
            Exit Property
        End Get
    End Property

    Public ReadOnly Property AirmassSupply() As Double
        Get
            AirmassSupply = sSupplyLuftMassa
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Supply pressure drop after all type, well, velocity and leakage corrections; SuggestRotor
    ''' rounds it before comparing with its limit.
    ''' </summary>
    Public ReadOnly Property PressuredropSupply() As Double
        Get
            PressuredropSupply = sSupplyTryckfall
            Exit Property
        End Get
    End Property

    Public ReadOnly Property VelocitySupply() As Double
        Get
            VelocitySupply = sSupplyFaceHastighet
            Exit Property
        End Get
    End Property
    Public ReadOnly Property HumidityAbsoluteExhaust() As Double
        Get
            HumidityAbsoluteExhaust = sEAAbsFukt
            Exit Property
        End Get
    End Property
    Public ReadOnly Property DensityExhaust() As Double
        Get
            DensityExhaust = sEADensitet
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EnthalpyExhaust() As Double
        Get
            EnthalpyExhaust = sEAEntalpi
            Exit Property
        End Get
    End Property
    Public ReadOnly Property HumidityAbsoluteWaste() As Double
        Get
            HumidityAbsoluteWaste = sWAAbsFukt
            Exit Property
        End Get
    End Property
    Public ReadOnly Property DensityWaste() As Double
        Get
            DensityWaste = sWADensitet
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EnthalpyWaste() As Double
        Get
            EnthalpyWaste = sWAEntalpi
            Exit Property
        End Get
    End Property
    Public ReadOnly Property HumidityRelativeWaste() As Double
        Get
            HumidityRelativeWaste = sWARelFukt
            Exit Property
        End Get
    End Property
    Public ReadOnly Property AirMassExhaust() As Double
        Get
            AirMassExhaust = sExhaustLuftMassa
            Exit Property
        End Get
    End Property
    Public ReadOnly Property PressuredropExhaust() As Double
        Get
            PressuredropExhaust = sExhaustTryckfall
            Exit Property
        End Get
    End Property
    Public ReadOnly Property VelocityExhaust() As Double
        Get
            VelocityExhaust = sExhaustFaceHastighet
            Exit Property
        End Get
    End Property
    Public ReadOnly Property RecoveryEnthalpy() As Double
        Get
            RecoveryEnthalpy = sÅtervEntalpi
            Exit Property
        End Get
    End Property
    Public ReadOnly Property RecoveryTemperature() As Double
        Get
            RecoveryTemperature = sÅtervTemperatur
            Exit Property
        End Get
    End Property
    Public ReadOnly Property RecoveryLatent() As Double
        Get
            RecoveryLatent = sÅtervLatent
            Exit Property
        End Get
    End Property
    Public ReadOnly Property TemperatureOutdoor() As Double
        Get
            TemperatureOutdoor = sOAtemperatur
            Exit Property
        End Get
    End Property
    Public ReadOnly Property TemperatureExhaust() As Double
        Get
            TemperatureExhaust = sEAtemperatur
            Exit Property
        End Get
    End Property
    Public ReadOnly Property TemperatureSupply() As Double
        Get
            TemperatureSupply = sSATemperatur
            Exit Property
        End Get
    End Property
    Public ReadOnly Property TemperatureWaste() As Double
        Get
            TemperatureWaste = sWATemperatur
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' A fraction capped at 1.01 by calculate; SuggestRotor rounds it to three decimals before
    ''' comparing with its target.
    ''' </summary>
    Public ReadOnly Property EfficiencyTemperatureSupply() As Double
        Get
            EfficiencyTemperatureSupply = sSupplyTempEff
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EfficiencyHumiditySupply() As Double
        Get
            EfficiencyHumiditySupply = sSupplyFuktEff
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EfficiencyEnthalpySupply() As Double
        Get
            EfficiencyEnthalpySupply = sSupplyEnthalpyEff
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EfficiencyTemperatureExhaust() As Double
        Get
            EfficiencyTemperatureExhaust = sExhaustTempEff
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EfficiencyHumidityExhaust() As Double
        Get
            EfficiencyHumidityExhaust = sExhaustFuktEff
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EfficiencyEnthalpyExhaust() As Double
        Get
            EfficiencyEnthalpyExhaust = sExhaustEnthalpyEff
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Supply temperature efficiency scaled by supply mass over the smaller mass flow.
    ''' </summary>
    Public ReadOnly Property TemperatureEffectiveness() As Double
        Get
            TemperatureEffectiveness = sTempEffe
            Exit Property
        End Get
    End Property
    Public ReadOnly Property HumidityEffectiveness() As Double
        Get
            HumidityEffectiveness = sHumEffe
            Exit Property
        End Get
    End Property
    Public ReadOnly Property EnthalpyEffectiveness() As Double
        Get
            EnthalpyEffectiveness = sEnthalpyEffe
            Exit Property
        End Get
    End Property
    Public ReadOnly Property RecoveryHumidity() As Double
        Get
            RecoveryHumidity = sÅtervFukt
            Exit Property
        End Get
    End Property

    Public ReadOnly Property HumidityRelativeSupply() As Double
        Get
            HumidityRelativeSupply = sSARelFukt
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Returns the extract humidity as passed to setFlowData, without the 95 cap used in the
    ''' calculation.
    ''' </summary>
    Public ReadOnly Property HumidityRelativeExhaust() As Double
        Get
            HumidityRelativeExhaust = sEArelfuktIn
            Exit Property
        End Get
    End Property
    Public ReadOnly Property HumidityRelativeOutdoor() As Double
        Get
            HumidityRelativeOutdoor = sOArelfuktIn
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Condensed water per hour from calculate's saturation handling; 0 unless a saturation branch
    ''' had to re-solve a temperature from enthalpy.
    ''' </summary>
    Public ReadOnly Property FreeWater() As Double
        Get
            FreeWater = sKondensvatten
            Exit Property
        End Get
    End Property

    Public ReadOnly Property Horizontal() As Boolean
        Get
            Horizontal = bHoriz
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Equals PressuredropSupply when no density override is given, because the actual and working
    ''' densities then agree.
    ''' </summary>
    Public ReadOnly Property PressuredropSupplyActual() As Double
        Get
            PressuredropSupplyActual = sSupplyTryckfallVerklig
            Exit Property
        End Get
    End Property

    Public ReadOnly Property PressuredropExhaustActual() As Double
        Get
            PressuredropExhaustActual = sExhaustTryckfallVerklig
            Exit Property
        End Get
    End Property
    Friend ReadOnly Property DifferencePressure() As Integer
        Get
            DifferencePressure = iDifferencePressure
            Exit Property
        End Get
    End Property
    Friend ReadOnly Property PurgeFlow() As Double
        Get
            PurgeFlow = sPurgeFlow
            Exit Property
        End Get
    End Property
    Friend ReadOnly Property LeakageFlow() As Double
        Get
            LeakageFlow = sLeakageFlow
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Difference pressure plus the mean of the two absolute pressure drops, taken before the
    ''' leakage-related increase in pressure drop.
    ''' </summary>
    Public ReadOnly Property MeanLeakagePressureDrop() As Double
        Get
            MeanLeakagePressureDrop = sMeanLeakagePressureDrop
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Leakage plus purge as a percentage of outdoor volume; purge is left out when the difference
    ''' pressure is negative.
    ''' </summary>
    Public ReadOnly Property LeakageValue() As Double
        Get
            LeakageValue = sLeakageValue
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' With a non-negative difference pressure this is 1 plus twice the relative extra outdoor
    ''' flow, with additions at high difference pressure and for some casings, and a reduction for
    ''' casings OCS, D and DS.
    ''' </summary>
    Public ReadOnly Property OutdoorAirCorrectionFactor() As Double
        Get
            OutdoorAirCorrectionFactor = sOACF
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' A percentage picked by purge angle and difference-pressure band, then scaled for depth,
    ''' speed and face velocity; 0 when leakage is off.
    ''' </summary>
    Public ReadOnly Property ExhaustAirTransferRatio() As Double
        Get
            ExhaustAirTransferRatio = sEATR
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Updated only when a leakage mode is on; with lcNoLeak it keeps its previous value.
    ''' </summary>
    Friend ReadOnly Property NetSupplyAirflow() As Double
        Get
            NetSupplyAirflow = sNetSupply
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Outdoor flow including purge and leakage when the difference pressure is not negative;
    ''' otherwise it equals the outdoor volume.
    ''' </summary>
    Public ReadOnly Property AirFlowOutdoorAirCorrectedOACF() As Double
        Get
            AirFlowOutdoorAirCorrectedOACF = sOAFlowCorrOACF
            Exit Property
        End Get
    End Property

    Friend ReadOnly Property AirFlowSupplyAirCorrectedOACF() As Double
        Get
            AirFlowSupplyAirCorrectedOACF = sSAFlowCorrOACF
            Exit Property
        End Get
    End Property
    Friend ReadOnly Property AirFlowExhaustAirCorrectedOACF() As Double
        Get
            AirFlowExhaustAirCorrectedOACF = sEAFlowCorrOACF
            Exit Property
        End Get
    End Property
    Public ReadOnly Property AirFlowWasteAirCorrectedOACF() As Double
        Get
            AirFlowWasteAirCorrectedOACF = sWAFlowCorrOACF
            Exit Property
        End Get
    End Property
    Public ReadOnly Property MassFlowOutdoorAirCorrectedOACF() As Double
        Get
            MassFlowOutdoorAirCorrectedOACF = sOAMassCorrOACF
            Exit Property
        End Get
    End Property
    Friend ReadOnly Property MassFlowSupplyAirCorrectedOACF() As Double
        Get
            MassFlowSupplyAirCorrectedOACF = sSAMassCorrOACF
            Exit Property
        End Get
    End Property
    Friend ReadOnly Property MassFlowExhaustAirCorrectedOACF() As Double
        Get
            MassFlowExhaustAirCorrectedOACF = sEAMassCorrOACF
            Exit Property
        End Get
    End Property
    Public ReadOnly Property MassFlowWasteAirCorrectedOACF() As Double
        Get
            MassFlowWasteAirCorrectedOACF = sWAMassCorrOACF
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Reference efficiency in percent, less a pressure-drop penalty for OT, OK and OC or a flat 2
    ''' for other types, passed through modAP.Ceil. Not set on the reference rotor itself.
    ''' </summary>
    Public ReadOnly Property EnergyEfficiency() As Double
        Get
            EnergyEfficiency = sEnergyEff
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' H1 from 75 up, then 5-point bands down to H5 at 55, and "Below H5" under that.
    ''' </summary>
    Public ReadOnly Property EnergyEfficiencyClass() As String
        Get
            EnergyEfficiencyClass = sEnergyEffClass
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Reference supply temperature efficiency in percent passed through modAP.Ceil, with no
    ''' pressure-drop penalty.
    ''' </summary>
    Public ReadOnly Property ErpEfficiency() As Double
        Get
            ErpEfficiency = sErpEff
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Fills every result field from the stored rotor and flow data and returns a status. The codes
    ''' are 0 for normal, -1 when either face velocity is below 1.2, 2 or 3 when a pressure drop
    ''' exceeds the upper or lower limit, 10 for user-defined leakage with a negative difference
    ''' pressure, or an error number. Pressure drops are fully corrected before the leakage section
    ''' reads them. Supply and waste humidity states are rebuilt from the adjusted efficiencies near
    ''' the end.
    ''' </summary>
    Private Function calculate() As Integer
        Dim alfa As Double
        Dim PCorrT, PCorrH As Double
        Dim cSA, cWA, cEF As Double
        Dim rebuildSupply, rebuildExhaust As Boolean
        Dim wasteNearSaturation As Boolean
        Dim L201 As Double
        Dim Temperatur, RelFukt, AbsFukt, Densitet, Entalpi As Double
        Dim SuggestSize As Double
        Dim xADSA, Netbalance As Double
        Dim RotHeight, Sectorsizeatmeasure, ad, bc, BigD, aa, newaa, PurgeVolym, PurgeSA, xADWA As Double
        Dim b, h, BettaKonstant, ya, TotalAreaSA As Double
        Dim uOA, uEA, uMix, TempMid, RelFuktMid, uMid As Double
        Dim w, x, y, V_ud, V_ut, V_ms As Double
        Dim FreeArea, FS, Eud, FEA, ES As Double
        Dim HubDiameter, FaceArea As Double
        Dim ReFS, ReEA As Double
        Dim aZ, aU As Double
        Dim cSATemp, cSAHumi, cSATempLow, cSAHumiLow, cWATemp, cWAHumi As Double
        Dim SAAbsMax, WAAbsMax, dSAFukt, dWAFukt, SA_c, EA_c, TotalFukt, V_mt As Double
        Dim ZFactor As Double
        Dim AdjustedFuktEff As Double
        Dim SupplyDropPerVelocity, ExhaustDropPerVelocity As Double
        Dim LeakagePercent As Integer
        Dim Radius, u_0, h_ud, A_ud, P_ud, Y21 As Double
        Dim CorrOA, CorrES As Double
        Dim DiffPress As Integer
        Dim minoaea, T1Korr As Double
        Dim ReferenceEff, ReferencePressureDrop As Double
        Dim DPLimit1, DPLimit2 As Double
        Dim xArr() As Double
        Dim yArr() As Double
        ' One interpolant object is rebuilt for each correction table below.
        Dim SplineInterpolant As New Spline1DInterpolant

        ' Eleven slots; each table passes a point count of 4, 5, 6 or 10, so only the leading
        ' slots are used.
        ReDim xArr(10)
        ReDim yArr(10)


        ' Both setters must have run. Err.Raise throws to the caller before the error handler is
        ' installed.
        If Not (bolSetRotor And bolSetFlode) Then
            Err.Clear()
            Err.Raise(-2147221403, "Calculate", "You have not set the Rotor and Flow data")
            calculate = -2147221403
            Exit Function
        End If

        ' A diameter outside 100 to 6000 mm raises before any field is changed.
        If dDiameter < 100 Or dDiameter > 6000 Then
            Err.Clear()
            Err.Raise(-2147221493, "Calculate", "Rotor to small/big (100 < Diameter < 6000")
            calculate = -2147221493
            Exit Function
        End If

        On Error GoTo Failure

        ' Written back into the field, so later calls and the reference rotor also see 101300.
        If sLuftTryck <= 0 Then sLuftTryck = 101300

        'Utomhusluften
        sOAAbsFukt = fAbsFukt(sLuftTryck, sOAtemperatur, sOArelfukt)
        ' A supplied density replaces the computed one here and for every other stream.
        If sLuftDensitet > 0 Then
            sOADensitet = sLuftDensitet
        Else
            sOADensitet = fDensitet(sLuftTryck, sOAtemperatur, sOAAbsFukt)
        End If
        sOAEntalpi = fEntalpi(sLuftTryck, sOAtemperatur, sOAAbsFukt)
        ' Mass flows are volume times density; with a density override both sides share the same
        ' density.
        sSupplyLuftMassa = sOAVolym * sOADensitet

        'Frånluft
        sEAAbsFukt = fAbsFukt(sLuftTryck, sEAtemperatur, sEArelfukt)
        If sLuftDensitet > 0 Then
            sEADensitet = sLuftDensitet
        Else
            sEADensitet = fDensitet(sLuftTryck, sEAtemperatur, sEAAbsFukt)
        End If

        sEAEntalpi = fEntalpi(sLuftTryck, sEAtemperatur, sEAAbsFukt)
        sExhaustLuftMassa = sEAVolym * sEADensitet

        ' Equal temperatures or absolute humidities would make the efficiency denominators zero,
        ' and the 0.001 nudge keeps them finite. The nudged values stay in the fields, so
        ' TemperatureOutdoor and HumidityAbsoluteExhaust return them.
        If sOAtemperatur = sEAtemperatur Then sOAtemperatur = sOAtemperatur + 0.001
        If sEAAbsFukt = sOAAbsFukt Then sEAAbsFukt = sOAAbsFukt + 0.001

        'Temp i blandningen
        Temperatur = ((sSupplyLuftMassa * sOAtemperatur) + (sExhaustLuftMassa * sEAtemperatur)) / (sSupplyLuftMassa + sExhaustLuftMassa)

        'AbsFukt i blandningen
        AbsFukt = ((sSupplyLuftMassa * sOAAbsFukt) + (sExhaustLuftMassa * sEAAbsFukt)) / (sSupplyLuftMassa + sExhaustLuftMassa)

        'Relfukt i blandningen
        RelFukt = fRelFukt(sLuftTryck, Temperatur, AbsFukt)

        'Densitet i blandningen
        If sLuftDensitet > 0 Then
            ' The mixture temperature and humidity above are mass-weighted averages of outdoor and
            ' extract: 2 kg/s at −10 °C with 1.8 kg/s at 22 °C gives (−20 + 39.6) / 3.8 ≈ 5.16 °C.
            Densitet = sLuftDensitet
        Else
            Densitet = fDensitet(sLuftTryck, Temperatur, AbsFukt)
        End If

        'Entalpi i blandningen
        Entalpi = fEntalpi(sLuftTryck, Temperatur, AbsFukt)

        SuggestSize = (sOAVolym + sEAVolym) / 2

        'Massflödeskvoten
        xADSA = sOAVolym / sEAVolym
        ' Supply over exhaust mass flow. It acts as the capacity ratio in the effectiveness
        ' relations and scales the waste-side effectivenesses; above 1 the waste side can exceed
        ' 0.99 and is capped.
        Netbalance = sSupplyLuftMassa / sExhaustLuftMassa
        ' Channel height and base, each reduced by one foil thickness; the geometry below treats a
        ' channel as a triangle-like cell with this base and height.
        RotHeight = dRotorWellHöjd - dRotorFolietjocklek
        Sectorsizeatmeasure = dRotorWellängd - dRotorFolietjocklek

        'Kanalgeometri
        ad = Sectorsizeatmeasure * RotHeight / 2
        ' ad is half base times height, and bc is the base plus two sloping sides. With well
        ' height 2.0, length 4.43 and foil 0.07: ad ≈ 4.207 and bc ≈ 10.18.
        bc = Sectorsizeatmeasure + 2 * ((((Sectorsizeatmeasure / 2) ^ 2) + RotHeight ^ 2) ^ 0.5)
        BigD = (ad * 4 / 3.14) ^ 0.5
        aa = 4 * ad / bc
        ' newaa blends 80/20 the diameter of a circle of area ad (BigD) with 4·area/perimeter
        ' (aa). In the example this is 0.8 × 2.315 + 0.2 × 1.653 ≈ 2.183, the channel size used
        ' for pressure drop and heat transfer.
        newaa = 0.8 * BigD + 0.2 * aa
        PurgeVolym = newaa * 3.14
        ' PurgeSA is the foil cross-section (perimeter × thickness / 2) over the channel area, ≈
        ' 0.0847 in the example. xADWA ≈ 0.915 is the open share, and BettaKonstant ≈ 1.093 lifts
        ' face velocity to channel velocity.
        PurgeSA = bc * dRotorFolietjocklek / 2 / ad
        xADWA = 1 - PurgeSA
        ' b and h are derived from PurgeSA and the foil thickness; b feeds aZ and sMinRPMTemp, and
        ' h feeds aU.
        b = 2 * PurgeSA / dRotorFolietjocklek * 1000
        h = b * PurgeVolym / bc
        BettaKonstant = 1 / xADWA

        ' Product of depth, solid fraction, foil density and face area (using 3.14); sMinRPMFukt
        ' divides by it.
        ya = dRotorDjup / 1000 * PurgeSA * dRotorDensitet * ((dDiameter / 2000) ^ 2) * 3.14
        TotalAreaSA = ya * dRotorAbsorbtionskonstant

        ' Only material 2 (OM, OH, OE) runs the sorption balance. Other types leave uOA, uEA and
        ' uMix at 0 and V_ms at its default 0, which makes sMinRPMFukt 0.
        If dRotorAbsorbtionsmaterial > 0 Then
            uOA = dRotorAbsorbtionskonstant * fVattenabsorbtion(sOArelfukt, sOAtemperatur, dRotorAbsorbtionsmaterial)
            uEA = dRotorAbsorbtionskonstant * fVattenabsorbtion(sEArelfukt, sEAtemperatur, dRotorAbsorbtionsmaterial)
            uMix = dRotorAbsorbtionskonstant * fVattenabsorbtion(RelFukt, Temperatur, dRotorAbsorbtionsmaterial)
            TempMid = (Temperatur + sEAtemperatur) / 2
            RelFuktMid = fRelFukt(sLuftTryck, TempMid, sEAAbsFukt)
            uMid = dRotorAbsorbtionskonstant * fVattenabsorbtion(RelFuktMid, TempMid, dRotorAbsorbtionsmaterial)

            ' w is the outdoor humidity minus the mean of mixture and extract humidity; x and y
            ' are the matching differences in uptake, held away from zero so the ratios stay
            ' finite.
            w = sOAAbsFukt - (AbsFukt + sEAAbsFukt) / 2
            x = uOA - (uMix + uEA) / 2
            If x = 0 Then x = 0.0001
            y = uMid - (uMix + uEA) / 2
            If y = 0 Then y = 0.0001

            ' V_ms is the smaller of the two ratios, and sMinRPMFukt scales it.
            V_ud = Math.Abs(w / x)
            V_ut = Math.Abs(w / y)
            If V_ut < V_ud Then
                V_ms = V_ut
            Else
                V_ms = V_ud
            End If
        Else
            uOA = 0
            uEA = 0
            uMix = 0
        End If

        ' Open area is face area (using 3.14) times cFreeArea. At 1000 mm this is 0.785 × 0.470 ≈
        ' 0.369, so 1 m³/s gives FS ≈ 2.71; Eud and ES then multiply by BettaKonstant.
        FreeArea = ((dDiameter / 1000 / 2) ^ 2) * 3.14 * cFreeArea

        FS = sOAVolym / FreeArea
        Eud = FS * BettaKonstant
        FEA = sEAVolym / FreeArea
        ES = FEA * BettaKonstant

        ' The hub deduction grows with wheel size. Sectorized wheels above 5050 mm and winded
        ' wheels above 2850 mm get none.
        If udtStyle = RotorStyle.Sectorized Then
            'Navets storlek
            If dDiameter < 2150 Then
                HubDiameter = 320
            ElseIf dDiameter < 3000 Then
                HubDiameter = 420
            ElseIf dDiameter < 3500 Then
                HubDiameter = 520
            ElseIf dDiameter < 4250 Then
                HubDiameter = 580
            ElseIf dDiameter <= 5050 Then
                HubDiameter = 780
            Else
                HubDiameter = 0
            End If
        Else
            If dDiameter < 1000 Then
                HubDiameter = 100
            ElseIf dDiameter < 1500 Then
                HubDiameter = 160
            ElseIf dDiameter <= 2850 Then
                HubDiameter = 320
            Else
                HubDiameter = 0
            End If
        End If

        ' Face area is the annulus between wheel and hub, in square metres.
        FaceArea = 3.14 * ((dDiameter / 1000) ^ 2 - (HubDiameter / 1000) ^ 2) / 4

        ' Each airstream uses half the face. At 1000 mm with a 160 mm hub the area is 0.7649 and
        ' half is 0.3825, so 1 m³/s gives 2.61 m/s. These face velocities select nearly every
        ' correction below, and they set the return code.
        sSupplyFaceHastighet = sOAVolym / (FaceArea / 2)
        sExhaustFaceHastighet = sEAVolym / (FaceArea / 2)

        'Reynolds tal
        ReFS = newaa * 1000 * Eud / 15.7
        ReEA = newaa * 1000 * ES / 15.7

        ' Raw pressure drop: a term linear in channel velocity, times depth and divided by newaa²,
        ' plus (1 + 4·PurgeSA) times half the density times half the squared channel velocity. The
        ' density is the mean of mixture and inlet; the corrections below scale this value.
        sSupplyTryckfall = 32 * dRotorDjup / 1000 * (Densitet + sOADensitet) / 2 * 15.7 * Eud / newaa ^ 2 + (1 + 4 * PurgeSA) * (Densitet + sOADensitet) / 2 / 2 * Eud ^ 2

        sExhaustTryckfall = 32 * dRotorDjup / 1000 * (Densitet + sEADensitet) / 2 * 15.7 * ES / newaa ^ 2 + (1 + 4 * PurgeSA) * (Densitet + sEADensitet) / 2 / 2 * ES ^ 2

        'Värmeövergångstal
        alfa = 0.0159 * (FS ^ 0.085) * ((newaa / 1000) ^ -1.32) * ((dRotorDjup / 1000) ^ 0.11)

        ' Scales alfa by the type's beta constant; aU uses the result.
        L201 = dRotorBetaKonstant * alfa / 1010 * 3600

        'Rotor temperature effectivness
        aZ = 1 / (2 * Densitet * 1.01 * Eud / (dRotorDjup / 1000 * b * alfa / 1000) + 1)

        'Lowest speed in temperature
        sMinRPMTemp = 1 * b / 2 * alfa / 1000 / Densitet / 1.01 / PurgeSA / dRotorDensitet / dRotorVärmekap * 30
        ' aZ starts as N/(1+N), the balanced-flow effectiveness for transfer term N, and is
        ' trimmed here by FactorTempEff: 0.8 × 0.96224 ≈ 0.770.
        aZ = aZ * FactorTempEff
        ' aU has the same N/(1+N) form for humidity, using L201 and h.
        aU = 1 / (1 + FS * Densitet / (dRotorDjup / 1000 * L201 / 3600 * h / 2))
        ' Speed threshold for humidity; it is 0 for non-absorbing types, so their humidity
        ' effectiveness is never reduced for speed.
        sMinRPMFukt = 30 * sSupplyLuftMassa / ya * V_ms

        ' cSAHumi stays at its default 0 for OK, OT and OC, so those rotors transfer humidity only
        ' when the saturation handling below moves moisture.
        cSATemp = aZ
        If dRotorAbsorbtionskonstant > 0 Then
            cSAHumi = aU
        End If
        ' For unequal mass flows both effectivenesses go through the counterflow relation, with N
        ' = aZ/(1 − aZ) and ratio Netbalance. With aZ 0.8 and Netbalance 0.9, exp(−4 × 0.1) =
        ' 0.670, giving (1 − 0.670)/(1 − 0.9 × 0.670) ≈ 0.831. A Netbalance of exactly 1 keeps aZ
        ' and avoids 0/0.
        If Netbalance <> 1 Then
            cSATemp = (1 - Math.Exp(-aZ / (1 - aZ) * (1 - Netbalance))) / (1 - Netbalance * Math.Exp(-aZ / (1 - aZ) * (1 - Netbalance)))
            If dRotorAbsorbtionskonstant > 0 Then
                cSAHumi = (1 - Math.Exp(-aU / (1 - aU) * (1 - Netbalance))) / (1 - Netbalance * Math.Exp(-aU / (1 - aU) * (1 - Netbalance)))
            End If
        End If

        cSATempLow = cSATemp

        ' When the minimum speed exceeds the nominal speed, the effectiveness shrinks by 1 − ((min
        ' − nom)/(min + nom))²: a minimum of 30 with nominal 10 gives 0.75 × cSATemp.
        If sMinRPMTemp > dRPMnom Then
            cSATempLow = (1 - ((sMinRPMTemp - dRPMnom) ^ 2) / ((sMinRPMTemp + dRPMnom) ^ 2)) * cSATemp
        End If

        cSAHumiLow = cSAHumi
        If sMinRPMFukt > dRPMnom Then
            cSAHumiLow = (1 - ((sMinRPMFukt - dRPMnom) ^ 2) / ((sMinRPMFukt + dRPMnom) ^ 2)) * cSAHumi
        End If
        ' Only OM and OH (0.026) exceed 0.005; OE's 0.00496 does not. The blend weights humidity
        ' 2.5 to 1 against temperature: 0.6 and 0.8 give 2.3/3.5 ≈ 0.657.
        If dRotorAbsorbtionskonstant > 0.005 Then cSAHumiLow = (2.5 * cSAHumiLow + cSATempLow) / 3.5

        ' Both supply effectivenesses are held within 0 to 0.99 before the waste side is derived.
        If cSATempLow > 0.99 Then cSATempLow = 0.99
        If cSATempLow < 0 Then cSATempLow = 0

        If cSAHumiLow > 0.99 Then cSAHumiLow = 0.99
        If cSAHumiLow < 0 Then cSAHumiLow = 0


        ' Waste-side effectiveness is supply times Netbalance. If that exceeds 0.99 it is capped
        ' and the supply side lowered to match: 0.95 × 1.1 = 1.045 → 0.99, and supply becomes 0.9.
        cWATemp = cSATempLow * Netbalance
        cWAHumi = cSAHumiLow * Netbalance
        If cWATemp > 0.99 Then
            cWATemp = 0.99
            cSATempLow = 0.99 / Netbalance
        End If
        If (cWAHumi > 0.99) Then
            cWAHumi = 0.99
            cSAHumiLow = 0.99 / Netbalance
        End If

        'Tilluftens tillstånd
        sSATemperatur = cSATempLow * (sEAtemperatur - sOAtemperatur) + sOAtemperatur

        ' The supply humidity lies between outdoor and extract by effectiveness; a supply relative
        ' humidity above 100 is pulled back to 99 % at the same temperature.
        sSAAbsFukt = cSAHumiLow * (sEAAbsFukt - sOAAbsFukt) + sOAAbsFukt
        sSARelFukt = fRelFukt(sLuftTryck, sSATemperatur, sSAAbsFukt)
        If sSARelFukt > 100 Then
            sSARelFukt = 99
            sSAAbsFukt = fAbsFukt(sLuftTryck, sSATemperatur, sSARelFukt)
        End If

        'Avluftens tillstånd
        sWATemperatur = cWATemp * (sOAtemperatur - sEAtemperatur) + sEAtemperatur

        ' The waste state mirrors the supply, moving from extract toward outdoor.
        sWAAbsFukt = cWAHumi * (sOAAbsFukt - sEAAbsFukt) + sEAAbsFukt
        sWARelFukt = fRelFukt(sLuftTryck, sWATemperatur, sWAAbsFukt)

        ' Reset so the saturation maxima start from zero on each run.
        WAAbsMax = 0
        SAAbsMax = 0
        ' Waste air above 99 %: its humidity is limited to 99 %, and the excess divided by
        ' Netbalance moves to the supply side, which is also limited to 99 %; any remainder stays
        ' in dSAFukt. The waste enthalpy then follows from the supply enthalpy gain times
        ' Netbalance.
        If sWARelFukt > 99 Then
            WAAbsMax = fAbsFukt(sLuftTryck, sWATemperatur, 99)
            dWAFukt = sWAAbsFukt - WAAbsMax
            sWAAbsFukt = WAAbsMax
            dSAFukt = dWAFukt / Netbalance
            SAAbsMax = fAbsFukt(sLuftTryck, sSATemperatur, 99)
            sSAAbsFukt = sSAAbsFukt + dSAFukt
            If sSAAbsFukt > SAAbsMax Then
                dSAFukt = sSAAbsFukt - SAAbsMax
                sSAAbsFukt = SAAbsMax
            Else
                dSAFukt = 0
            End If

            sSAEntalpi = fEntalpi(sLuftTryck, sSATemperatur, sSAAbsFukt)
            SA_c = sSAEntalpi - sOAEntalpi
            EA_c = SA_c * Netbalance
            sWAEntalpi = sEAEntalpi - EA_c
            ' If the energy-balance enthalpy and the enthalpy of the 99 % state differ by more
            ' than 1, fTemperaturIterering re-solves the waste temperature at 99 %. The leftover
            ' moisture divided by Netbalance then becomes V_mt for FreeWater; otherwise V_mt stays
            ' 0.
            If Math.Abs(sWAEntalpi - fEntalpi(sLuftTryck, sWATemperatur, sWAAbsFukt)) > 1 Then
                TotalFukt = sWAAbsFukt + dSAFukt * Netbalance
                sWATemperatur = fTemperaturIterering(sLuftTryck, sWAEntalpi, 99)
                sWAAbsFukt = fAbsFukt(sLuftTryck, sWATemperatur, 99)
                dWAFukt = TotalFukt - sWAAbsFukt
                V_mt = dWAFukt / Netbalance
            End If
        ElseIf sSARelFukt > 99 Then
            ' Supply above 99 % while the waste is not: the mirror case, which moves the excess to
            ' the waste side scaled by Netbalance and derives the supply enthalpy from the waste
            ' enthalpy change.
            SAAbsMax = fAbsFukt(sLuftTryck, sSATemperatur, 99)
            dSAFukt = sSAAbsFukt - SAAbsMax
            sSAAbsFukt = SAAbsMax
            dWAFukt = dSAFukt * Netbalance
            WAAbsMax = fAbsFukt(sLuftTryck, sWATemperatur, 99)
            sWAAbsFukt = sWAAbsFukt + dWAFukt
            If sWAAbsFukt > WAAbsMax Then
                dWAFukt = sWAAbsFukt - WAAbsMax
                sWAAbsFukt = WAAbsMax
            Else
                dWAFukt = 0
            End If

            sWAEntalpi = fEntalpi(sLuftTryck, sWATemperatur, sWAAbsFukt)
            EA_c = sWAEntalpi - sEAEntalpi
            SA_c = EA_c / Netbalance
            sSAEntalpi = sOAEntalpi - SA_c
            If Math.Abs(sSAEntalpi - fEntalpi(sLuftTryck, sSATemperatur, sSAAbsFukt)) > 1 Then
                TotalFukt = sSAAbsFukt + dWAFukt / Netbalance
                sSATemperatur = fTemperaturIterering(sLuftTryck, sSAEntalpi, 99)
                sSAAbsFukt = fAbsFukt(sLuftTryck, sSATemperatur, 99)
                dSAFukt = TotalFukt - sSAAbsFukt
                V_mt = dSAFukt * Netbalance
            End If
            dWAFukt = -dWAFukt
            dSAFukt = -dSAFukt
        End If

        ' This reads the waste RH from before the saturation handling, not the value recomputed
        ' next. Further down it removes 0.1 from the humidity efficiency of every type except OM and
        ' OH.
        If sWARelFukt > 95 Then
            wasteNearSaturation = True
        Else
            wasteNearSaturation = False
        End If

        ' Final waste and supply states from their temperatures and humidities; the efficiencies
        ' below start from these.
        sWARelFukt = fRelFukt(sLuftTryck, sWATemperatur, sWAAbsFukt)

        If sLuftDensitet > 0 Then
            sWADensitet = sLuftDensitet
        Else
            sWADensitet = fDensitet(sLuftTryck, sWATemperatur, sWAAbsFukt)
        End If

        sWAEntalpi = fEntalpi(sLuftTryck, sWATemperatur, sWAAbsFukt)
        sSARelFukt = fRelFukt(sLuftTryck, sSATemperatur, sSAAbsFukt)

        If sLuftDensitet > 0 Then
            sSADensitet = sLuftDensitet
        Else
            sSADensitet = fDensitet(sLuftTryck, sSATemperatur, sSAAbsFukt)
        End If
        sSAEntalpi = fEntalpi(sLuftTryck, sSATemperatur, sSAAbsFukt)
        ' |V_mt| divided by 1000, times supply mass and 3600, gives an hourly amount; it is 0
        ' unless a saturation branch re-solved a temperature.
        sKondensvatten = Math.Abs(V_mt / 1000 * sSupplyLuftMassa * 3600)

        'pressure corrections
        PCorrT = 1
        PCorrH = 1
        cEF = 0
        ' OM and OH skip these band factors and take the 1.02-scaled table in the Else branch.
        If (strType <> "OM" And strType <> "OH") Then
            ' XL and SL wells scale both sides by 0.9. L and N wells use face-velocity bands from
            ' 0.9 at 2 m/s or less to 0.98 up to 4.5 m/s, and stay 1 above that. H wells stay 1.
            If (udtWell = Rotor.RotorWellHeight.wXL Or udtWell = Rotor.RotorWellHeight.wSL) Then
                PCorrT = 0.9
                PCorrH = 0.9
            ElseIf udtWell = Rotor.RotorWellHeight.wN Or udtWell = Rotor.RotorWellHeight.wL Then
                If sSupplyFaceHastighet <= 2 Then
                    PCorrT = 0.9
                ElseIf sSupplyFaceHastighet <= 2.5 Then
                    PCorrT = 0.915
                ElseIf sSupplyFaceHastighet <= 3 Then
                    PCorrT = 0.935
                ElseIf sSupplyFaceHastighet <= 3.5 Then
                    PCorrT = 0.95
                ElseIf sSupplyFaceHastighet <= 4 Then
                    PCorrT = 0.96
                ElseIf sSupplyFaceHastighet <= 4.5 Then
                    PCorrT = 0.98
                End If

                If sExhaustFaceHastighet <= 2 Then
                    PCorrH = 0.9
                ElseIf sExhaustFaceHastighet <= 2.5 Then
                    PCorrH = 0.915
                ElseIf sExhaustFaceHastighet <= 3 Then
                    PCorrH = 0.935
                ElseIf sExhaustFaceHastighet <= 3.5 Then
                    PCorrH = 0.95
                ElseIf sExhaustFaceHastighet <= 4 Then
                    PCorrH = 0.96
                ElseIf sExhaustFaceHastighet <= 4.5 Then
                    PCorrH = 0.98
                End If
            End If


            ' OT and OE multiply the band factor by a table at 1.5, 2, 3.5 and 5 m/s chosen by
            ' depth and well; depths other than 200 and 250 leave every point at 1.
            If strType = "OT" Then
                FillArray(xArr, 0)
                FillArray(yArr, 1)

                xArr(0) = 1.5
                xArr(1) = 2
                xArr(2) = 3.5
                xArr(3) = 5

                If udtDepth = Rotor.RotorDepth.d200 Then
                    yArr(0) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.982, 1)
                    yArr(1) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.98, 1)
                    yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.983, 1)
                    yArr(3) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.976, 1)
                ElseIf udtDepth = Rotor.RotorDepth.d250 Then
                    yArr(0) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.992, 1)
                    yArr(1) = If(udtWell = Rotor.RotorWellHeight.wN, 0.99, If(udtWell = Rotor.RotorWellHeight.wH, 0.976, 1))
                    yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.997, If(udtWell = Rotor.RotorWellHeight.wL, 0.995, If(udtWell = Rotor.RotorWellHeight.wH, 0.993, 1)))
                    yArr(3) = If(udtWell = Rotor.RotorWellHeight.wN, 1.0035, 1)
                End If
                ' Uses four points and evaluates supply and exhaust at their own face velocities.
                modSpline1D.Spline1DBuildLinear(xArr, yArr, 4, SplineInterpolant)
                PCorrT = PCorrT * modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
                PCorrH = PCorrH * modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
            ElseIf strType = "OE" Then
                FillArray(xArr, 0)
                FillArray(yArr, 1)

                xArr(0) = 1.5
                xArr(1) = 2
                xArr(2) = 3.5
                xArr(3) = 5

                If udtDepth = Rotor.RotorDepth.d200 Then
                    yArr(0) = If(udtWell = Rotor.RotorWellHeight.wL, 1.04, If(udtWell = Rotor.RotorWellHeight.wN, 1.046, If(udtWell = Rotor.RotorWellHeight.wH, 1.059, 1)))
                    yArr(1) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.987, If(udtWell = Rotor.RotorWellHeight.wL, 1.032, If(udtWell = Rotor.RotorWellHeight.wN, 1.069, If(udtWell = Rotor.RotorWellHeight.wH, 1.046, 1))))
                    yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.989, 1)
                    yArr(3) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.998, If(udtWell = Rotor.RotorWellHeight.wL, 0.985, If(udtWell = Rotor.RotorWellHeight.wN, 0.996, 1)))
                ElseIf udtDepth = Rotor.RotorDepth.d250 Then
                    yArr(0) = If(udtWell = Rotor.RotorWellHeight.wL, 1.0217, If(udtWell = Rotor.RotorWellHeight.wN, 1.0256, If(udtWell = Rotor.RotorWellHeight.wH, 1.0156, 1)))
                    yArr(1) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.0052, If(udtWell = Rotor.RotorWellHeight.wL, 1.008, If(udtWell = Rotor.RotorWellHeight.wN, 1.0095, 1)))
                    yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.997, If(udtWell = Rotor.RotorWellHeight.wL, 0.996, If(udtWell = Rotor.RotorWellHeight.wN, 1.0052, If(udtWell = Rotor.RotorWellHeight.wH, 1.0068, 1))))
                    yArr(3) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.996, If(udtWell = Rotor.RotorWellHeight.wL, 1.003, If(udtWell = Rotor.RotorWellHeight.wN, 1.0034, If(udtWell = Rotor.RotorWellHeight.wH, 1.0047, 1))))
                End If


                modSpline1D.Spline1DBuildLinear(xArr, yArr, 4, SplineInterpolant)
                PCorrT = PCorrT * modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
                PCorrH = PCorrH * modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
            End If
        Else
            FillArray(xArr, 0)
            FillArray(yArr, 1)


            xArr(0) = 1.5
            xArr(1) = 2
            xArr(2) = 3.5
            xArr(3) = 5

            ' OM and OH tables by depth; depth 150 leaves all four points at 1.
            If udtDepth = Rotor.RotorDepth.d100 Then
                yArr(0) = If(udtWell = Rotor.RotorWellHeight.wH, 0.98, 1)
                yArr(1) = 1
                yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.01, If(udtWell = Rotor.RotorWellHeight.wN, 1.0096, 1))
                yArr(3) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.0074, If(udtWell = Rotor.RotorWellHeight.wL, 1.0056, If(udtWell = Rotor.RotorWellHeight.wN, 1.0065, If(udtWell = Rotor.RotorWellHeight.wH, 1.0083, 1))))
            ElseIf udtDepth = Rotor.RotorDepth.d200 Then
                yArr(0) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.0072, 1)
                yArr(1) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.0053, 1)
                yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.003, If(udtWell = Rotor.RotorWellHeight.wL, 1.0094, If(udtWell = Rotor.RotorWellHeight.wN, 1.0056, If(udtWell = Rotor.RotorWellHeight.wH, 1.0075, 1))))
                yArr(3) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.0124, If(udtWell = Rotor.RotorWellHeight.wL, 1.0065, If(udtWell = Rotor.RotorWellHeight.wN, 1.0114, If(udtWell = Rotor.RotorWellHeight.wH, 1.0102, 1))))
            ElseIf udtDepth = Rotor.RotorDepth.d250 Then
                yArr(0) = If(udtWell = Rotor.RotorWellHeight.wH, 1.0147, 1)
                yArr(1) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.0043, If(udtWell = Rotor.RotorWellHeight.wL, 1.0068, 1))
                yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.0123, If(udtWell = Rotor.RotorWellHeight.wL, 1.01, If(udtWell = Rotor.RotorWellHeight.wN, 1.0093, If(udtWell = Rotor.RotorWellHeight.wH, 1.0125, 1))))
                yArr(3) = If(udtWell = Rotor.RotorWellHeight.wXL, 1.0085, If(udtWell = Rotor.RotorWellHeight.wL, 1.0106, If(udtWell = Rotor.RotorWellHeight.wN, 1.0126, If(udtWell = Rotor.RotorWellHeight.wH, 1.009, 1))))
            End If
            modSpline1D.Spline1DBuildLinear(xArr, yArr, 4, SplineInterpolant)
            ' The factor is replaced here, not multiplied: 1.02 times the table value.
            PCorrT = 1.02 * modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            PCorrH = 1.02 * modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
        End If

        ' Raw drop times FactorPD times the velocity factor, plus AddToPD, before the per-well
        ' factors below. For OC winded with raw 80, factor 1.3 and band 0.935: 80 × 1.2155 + 10 ≈
        ' 107.2.
        sSupplyTryckfall = (sSupplyTryckfall * (FactorPDSupply * PCorrT)) + AddToPD
        sExhaustTryckfall = (sExhaustTryckfall * (FactorPDExhaust * PCorrH)) + AddToPD
        ' OH takes 0.9 here and its well factor below, so OH with H wells ends at 0.9 × 0.7 = 0.63
        ' of the previous value.
        If strType = "OH" Then
            sSupplyTryckfall = sSupplyTryckfall * 0.9
            sExhaustTryckfall = sExhaustTryckfall * 0.9
        End If


        ' Well factors per type; H wells get the largest reduction, 0.66 to 0.71.
        Select Case strType
            Case "OM"
                Select Case udtWell
                    Case Rotor.RotorWellHeight.wXL
                        sSupplyTryckfall = sSupplyTryckfall * 0.89
                        sExhaustTryckfall = sExhaustTryckfall * 0.89
                    Case Rotor.RotorWellHeight.wSL
                        sSupplyTryckfall = sSupplyTryckfall * 0.89
                        sExhaustTryckfall = sExhaustTryckfall * 0.89
                    Case Rotor.RotorWellHeight.wL
                        sSupplyTryckfall = sSupplyTryckfall * 0.92
                        sExhaustTryckfall = sExhaustTryckfall * 0.92
                    Case Rotor.RotorWellHeight.wN
                        sSupplyTryckfall = sSupplyTryckfall * 0.86
                        sExhaustTryckfall = sExhaustTryckfall * 0.86
                    Case Rotor.RotorWellHeight.wH
                        sSupplyTryckfall = sSupplyTryckfall * 0.69
                        sExhaustTryckfall = sExhaustTryckfall * 0.69
                End Select
            Case "OK"
                Select Case udtWell
                    Case Rotor.RotorWellHeight.wXL
                        'nothing
                    Case Rotor.RotorWellHeight.wSL
                        sSupplyTryckfall = sSupplyTryckfall * 1
                        sExhaustTryckfall = sExhaustTryckfall * 1
                    Case Rotor.RotorWellHeight.wL
                        sSupplyTryckfall = sSupplyTryckfall * 0.99
                        sExhaustTryckfall = sExhaustTryckfall * 0.99
                    Case Rotor.RotorWellHeight.wN
                        sSupplyTryckfall = sSupplyTryckfall * 0.92
                        sExhaustTryckfall = sExhaustTryckfall * 0.92
                    Case Rotor.RotorWellHeight.wH
                        sSupplyTryckfall = sSupplyTryckfall * 0.71
                        sExhaustTryckfall = sExhaustTryckfall * 0.71
                End Select
            Case "OH"
                Select Case udtWell
                    Case Rotor.RotorWellHeight.wXL
                        sSupplyTryckfall = sSupplyTryckfall * 0.89
                        sExhaustTryckfall = sExhaustTryckfall * 0.89
                    Case Rotor.RotorWellHeight.wSL
                        sSupplyTryckfall = sSupplyTryckfall * 0.89
                        sExhaustTryckfall = sExhaustTryckfall * 0.89
                    Case Rotor.RotorWellHeight.wL
                        sSupplyTryckfall = sSupplyTryckfall * 0.95
                        sExhaustTryckfall = sExhaustTryckfall * 0.95
                    Case Rotor.RotorWellHeight.wN
                        sSupplyTryckfall = sSupplyTryckfall * 0.89
                        sExhaustTryckfall = sExhaustTryckfall * 0.89
                    Case Rotor.RotorWellHeight.wH
                        sSupplyTryckfall = sSupplyTryckfall * 0.7
                        sExhaustTryckfall = sExhaustTryckfall * 0.7
                End Select
            ' OT, OE and OC share one set of well factors.
            Case "OT", "OE", "OC"
                Select Case udtWell
                    Case Rotor.RotorWellHeight.wXL
                        sSupplyTryckfall = sSupplyTryckfall * 0.9
                        sExhaustTryckfall = sExhaustTryckfall * 0.9
                    Case Rotor.RotorWellHeight.wSL
                        sSupplyTryckfall = sSupplyTryckfall * 0.9
                        sExhaustTryckfall = sExhaustTryckfall * 0.9
                    Case Rotor.RotorWellHeight.wL
                        sSupplyTryckfall = sSupplyTryckfall * 0.89
                        sExhaustTryckfall = sExhaustTryckfall * 0.89
                    Case Rotor.RotorWellHeight.wN
                        sSupplyTryckfall = sSupplyTryckfall * 0.89
                        sExhaustTryckfall = sExhaustTryckfall * 0.89
                    Case Rotor.RotorWellHeight.wH
                        sSupplyTryckfall = sSupplyTryckfall * 0.66
                        sExhaustTryckfall = sExhaustTryckfall * 0.66
                End Select
        End Select

        'Face velocity corrections of the pressure drop
        If udtWell = Rotor.RotorWellHeight.wSL Then
            ' SL wells use a six-point table per type from 2.01 to 4.52 m/s, multiplied on top of
            ' the earlier factors.
            FillArray(xArr, 0)
            FillArray(yArr, 1)
            xArr(0) = 2.01
            xArr(1) = 2.51
            xArr(2) = 3.01
            xArr(3) = 3.51
            xArr(4) = 4.01
            xArr(5) = 4.52
            Select Case strType
                Case "OT"
                    yArr(0) = 0.906
                    yArr(1) = 0.911
                    yArr(2) = 0.918
                    yArr(3) = 0.923
                    yArr(4) = 0.929
                    yArr(5) = 0.935
                Case "OC"
                    yArr(0) = 0.914
                    yArr(1) = 0.921
                    yArr(2) = 0.926
                    yArr(3) = 0.932
                    yArr(4) = 0.939
                    yArr(5) = 0.948
                Case "OK"
                    yArr(0) = 0.912
                    yArr(1) = 0.922
                    yArr(2) = 0.928
                    yArr(3) = 0.935
                    yArr(4) = 0.94
                    yArr(5) = 0.947
                Case "OE"
                    yArr(0) = 0.919
                    yArr(1) = 0.922
                    yArr(2) = 0.926
                    yArr(3) = 0.923
                    yArr(4) = 0.935
                    yArr(5) = 0.941
                Case "OH"
                    yArr(0) = 0.941
                    yArr(1) = 0.935
                    yArr(2) = 0.941
                    yArr(3) = 0.939
                    yArr(4) = 0.945
                    yArr(5) = 0.944
                Case "OM"
                    yArr(0) = 0.927
                    yArr(1) = 0.928
                    yArr(2) = 0.931
                    yArr(3) = 0.93
                    yArr(4) = 0.929
                    yArr(5) = 0.933
            End Select
            modSpline1D.Spline1DBuildLinear(xArr, yArr, 6, SplineInterpolant)
            sSupplyTryckfall = sSupplyTryckfall * modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            sExhaustTryckfall = sExhaustTryckfall * modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
        End If

        ' OE with N wells raises both drops by 18 %.
        If strType = "OE" And udtWell = Rotor.RotorWellHeight.wN Then
            sSupplyTryckfall = sSupplyTryckfall * 1.18
            sExhaustTryckfall = sExhaustTryckfall * 1.18
        End If

        ' OM with wL stacks a velocity band here and 0.975 further down. At 3.5 m/s the result is 1.13
        ' × 0.975 = 1.101.
        If strType = "OM" Then
            If udtWell = Rotor.RotorWellHeight.wL Then
                If sSupplyFaceHastighet >= 3.5 Then
                    PCorrT = 1.13
                ElseIf sSupplyFaceHastighet >= 3.25 Then
                    PCorrT = 1.09
                ElseIf sSupplyFaceHastighet >= 3 Then
                    ' Between 3 and 3.25 m/s the band value reuses cRaisePDSect, 1.05.
                    PCorrT = cRaisePDSect
                Else
                    PCorrT = 1
                End If
                If sExhaustFaceHastighet >= 3.5 Then
                    PCorrH = 1.13
                ElseIf sExhaustFaceHastighet >= 3.25 Then
                    PCorrH = 1.09
                ElseIf sExhaustFaceHastighet >= 3 Then
                    PCorrH = cRaisePDSect
                Else
                    PCorrH = 1
                End If
                sSupplyTryckfall = sSupplyTryckfall * PCorrT
                sExhaustTryckfall = sExhaustTryckfall * PCorrH
            ElseIf udtWell = Rotor.RotorWellHeight.wSL Or udtWell = Rotor.RotorWellHeight.wXL Then
                ' OM with SL or XL wells adds 5 % on both sides.
                sSupplyTryckfall = sSupplyTryckfall * cRaisePDSect
                sExhaustTryckfall = sExhaustTryckfall * cRaisePDSect
            End If
        End If

        ' OT with SL wells adds 12 % on each side whose face velocity is at least 1.9 m/s.
        If strType = "OT" And udtWell = Rotor.RotorWellHeight.wSL Then
            If sSupplyFaceHastighet >= 1.9 Then
                PCorrT = 1.12
            Else
                PCorrT = 1
            End If
            If sExhaustFaceHastighet >= 1.9 Then
                PCorrH = 1.12
            Else
                PCorrH = 1
            End If
            sSupplyTryckfall = sSupplyTryckfall * PCorrT
            sExhaustTryckfall = sExhaustTryckfall * PCorrH
        End If

        ' OM with SL wells: 0.85 from 0.9 to 1.2 m/s, 0.94 up to 2.1, 0.95 above that, and 1 below
        ' 0.9.
        If strType = "OM" And udtWell = Rotor.RotorWellHeight.wSL Then
            If sSupplyFaceHastighet >= 0.9 And sSupplyFaceHastighet <= 1.2 Then
                PCorrT = 0.85
            ElseIf sSupplyFaceHastighet > 1.2 And sSupplyFaceHastighet <= 2.1 Then
                PCorrT = 0.94
            ElseIf sSupplyFaceHastighet > 2.1 Then
                PCorrT = 0.95
            Else
                PCorrT = 1
            End If

            If sExhaustFaceHastighet >= 0.9 And sExhaustFaceHastighet <= 1.2 Then
                PCorrH = 0.85
            ElseIf sExhaustFaceHastighet > 1.2 And sExhaustFaceHastighet <= 2.1 Then
                PCorrH = 0.94
            ElseIf sExhaustFaceHastighet > 2.1 Then
                PCorrH = 0.95
            Else
                PCorrH = 1
            End If

            sSupplyTryckfall = sSupplyTryckfall * PCorrT
            sExhaustTryckfall = sExhaustTryckfall * PCorrH
        End If


        If strType = "OM" And udtWell = Rotor.RotorWellHeight.wL Then
            sSupplyTryckfall = (sSupplyTryckfall * 0.75) * 1.15 * 1.13
            sExhaustTryckfall = (sExhaustTryckfall * 0.75) * 1.15 * 1.13
        End If

        ' With user-defined leakage but zero difference pressure, OM drops rise 10 % for L wells
        ' and 21 % (1.1 × 1.1) for N wells.
        If udtLeakageCalc = eLeakageCalc.lcUserDef Then
            If iDifferencePressure = 0 Then
                If strType = "OM" Then
                    If udtWell = Rotor.RotorWellHeight.wN Or udtWell = Rotor.RotorWellHeight.wL Then
                        sSupplyTryckfall = sSupplyTryckfall * 1.1
                        sExhaustTryckfall = sExhaustTryckfall * 1.1
                        If udtWell = Rotor.RotorWellHeight.wN Then
                            sSupplyTryckfall = sSupplyTryckfall * 1.1
                            sExhaustTryckfall = sExhaustTryckfall * 1.1
                        End If
                    End If
                End If
            End If
        End If


        ' OC with H wells adds 15 % only inside the narrow window from 1.9 to 2.1 m/s.
        If strType = "OC" And udtWell = Rotor.RotorWellHeight.wH Then
            If sSupplyFaceHastighet > 1.9 And sSupplyFaceHastighet < 2.1 Then sSupplyTryckfall = sSupplyTryckfall * 1.15
            If sExhaustFaceHastighet > 1.9 And sExhaustFaceHastighet < 2.1 Then sExhaustTryckfall = sExhaustTryckfall * 1.15
        End If


        'Temperaturverkningsgrad
        sSupplyTempEff = (sSATemperatur - sOAtemperatur) / (sEAtemperatur - sOAtemperatur)
        ' Both efficiencies start from the states set above; the nudge near the top keeps the
        ' denominators non-zero.
        sExhaustTempEff = (sWATemperatur - sEAtemperatur) / (sOAtemperatur - sEAtemperatur)
        cSA = 1
        cWA = 1
        ' cSA and cWA collect multiplicative factors and cEF collects additive offsets. Both are
        ' applied further down.
        If udtWell = Rotor.RotorWellHeight.wXL Then
            ' XL wells use a ten-point table from 1 to 6 m/s; depths 100 and 150 lower the points
            ' at 1.2 and 2 m/s.
            FillArray(xArr, 0)
            FillArray(yArr, 1)
            xArr(0) = 1
            xArr(1) = 1.2
            xArr(2) = 2
            xArr(3) = 2.5
            xArr(4) = 3
            xArr(5) = 3.5
            xArr(6) = 4
            xArr(7) = 4.5
            xArr(8) = 5
            xArr(9) = 6

            yArr(0) = 0.996
            yArr(1) = 0.996 * If(dRotorDjup = 100, 0.94, If(dRotorDjup = 150, 0.964, 1))
            yArr(2) = 0.996 * If(dRotorDjup = 100, 0.943, If(dRotorDjup = 150, 0.977, 1))
            yArr(3) = 0.995
            yArr(4) = 0.992
            yArr(5) = 0.989
            yArr(6) = 0.988
            yArr(7) = 0.987
            yArr(8) = 0.985
            yArr(9) = 0.984

            modSpline1D.Spline1DBuildLinear(xArr, yArr, 10, SplineInterpolant)
            cSA = cSA * modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            cWA = cWA * modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)

        End If

        ' For OT and OC at depth 100 with H wells, only the 2 m/s point is lowered. Depth 200 uses
        ' well-specific points, and depth 250 uses a flat 0.988 or an XL curve; other combinations
        ' keep 1.
        If strType = "OT" Or strType = "OC" Or strType = "OE" Then
            FillArray(xArr, 0)
            FillArray(yArr, 1)
            xArr(0) = 1.5
            xArr(1) = 2
            xArr(2) = 3.5
            xArr(3) = 5

            If (strType = "OT" Or strType = "OC") And dRotorDjup = 100 And udtWell = Rotor.RotorWellHeight.wH Then
                yArr(1) = 0.981
            ElseIf dRotorDjup = 200 Then
                yArr(0) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.983, 1)
                yArr(1) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.994, 1)
                yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.996, If(udtWell = Rotor.RotorWellHeight.wN, 1.013, 1))
                yArr(3) = If((udtWell = Rotor.RotorWellHeight.wN) And (strType = "OT" Or strType = "OC"), 1.014, 1)
            ElseIf dRotorDjup = 250 Then
                If udtWell = Rotor.RotorWellHeight.wXL Then
                    yArr(0) = 0.976
                    yArr(1) = 0.983
                    yArr(2) = 0.988
                    yArr(3) = 0.987
                Else
                    yArr(0) = 0.988
                    yArr(1) = 0.988
                    yArr(2) = 0.988
                    yArr(3) = 0.988
                End If
            End If

            modSpline1D.Spline1DBuildLinear(xArr, yArr, 4, SplineInterpolant)
            cSA = cSA * modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            cWA = cWA * modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
        End If

        If strType = "OM" Or strType = "OH" Then
            ' OM and OH lose 0.01 first, and the multipliers are applied later to the reduced
            ' value, so they also scale this offset.
            sSupplyTempEff = sSupplyTempEff - 0.01
            sExhaustTempEff = sExhaustTempEff - 0.01

            FillArray(xArr, 0)
            FillArray(yArr, 1)
            xArr(0) = 1.5
            xArr(1) = 2
            xArr(2) = 3.5
            xArr(3) = 5

            ' Depth-specific OM and OH points; other depths leave the table at 1.
            If dRotorDjup = 200 Then
                yArr(0) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.978, 1)
                yArr(1) = If(udtWell = Rotor.RotorWellHeight.wN, 1.013, 1)
                yArr(2) = If(udtWell = Rotor.RotorWellHeight.wN, 1.015, 1)
                yArr(3) = If(udtWell = Rotor.RotorWellHeight.wN, 1.038, 1)
            ElseIf dRotorDjup = 250 Then
                yArr(0) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.989, If(udtWell = Rotor.RotorWellHeight.wL, 0.988, If(udtWell = Rotor.RotorWellHeight.wN, 0.988, If(udtWell = Rotor.RotorWellHeight.wH, 1.013, 1))))
                yArr(1) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.988, If(udtWell = Rotor.RotorWellHeight.wL, 0.988, If(udtWell = Rotor.RotorWellHeight.wN, 0.987, If(udtWell = Rotor.RotorWellHeight.wH, 0.986, 1))))
                yArr(2) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.988, If(udtWell = Rotor.RotorWellHeight.wL, 1.013, If(udtWell = Rotor.RotorWellHeight.wN, 0.986, If(udtWell = Rotor.RotorWellHeight.wH, 0.989, 1))))
                yArr(3) = If(udtWell = Rotor.RotorWellHeight.wXL, 0.987, If(udtWell = Rotor.RotorWellHeight.wL, 0.986, If(udtWell = Rotor.RotorWellHeight.wH, 0.991, 1)))
            End If

            modSpline1D.Spline1DBuildLinear(xArr, yArr, 4, SplineInterpolant)
            cSA = cSA * modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            cWA = cWA * modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
        End If

        ' SL wells: a six-point table per type, falling from about 0.98 to about 0.965 between
        ' 2.01 and 4.52 m/s.
        If udtWell = Rotor.RotorWellHeight.wSL Then
            FillArray(xArr, 0)
            FillArray(yArr, 1)
            xArr(0) = 2.01
            xArr(1) = 2.51
            xArr(2) = 3.01
            xArr(3) = 3.51
            xArr(4) = 4.01
            xArr(5) = 4.52
            Select Case strType
                Case "OT", "OC"
                    yArr(0) = 0.979
                    yArr(1) = 0.976
                    yArr(2) = 0.973
                    yArr(3) = 0.968
                    yArr(4) = 0.966
                    yArr(5) = 0.964
                Case "OK"
                    yArr(0) = 0.982
                    yArr(1) = 0.979
                    yArr(2) = 0.974
                    yArr(3) = 0.97
                    yArr(4) = 0.967
                    yArr(5) = 0.965
                Case "OE"
                    yArr(0) = 0.979
                    yArr(1) = 0.976
                    yArr(2) = 0.973
                    yArr(3) = 0.969
                    yArr(4) = 0.966
                    yArr(5) = 0.965
                Case "OH"
                    yArr(0) = 0.982
                    yArr(1) = 0.979
                    yArr(2) = 0.974
                    yArr(3) = 0.97
                    yArr(4) = 0.968
                    yArr(5) = 0.965
                Case "OM"
                    yArr(0) = 0.982
                    yArr(1) = 0.979
                    yArr(2) = 0.974
                    yArr(3) = 0.97
                    yArr(4) = 0.968
                    yArr(5) = 0.965
            End Select
            modSpline1D.Spline1DBuildLinear(xArr, yArr, 6, SplineInterpolant)
            cSA = cSA * modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            cWA = cWA * modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
        End If

        ' Below 1.5 m/s every well except XL loses 2 %. OK loses another 2 % just below, so 0.98² =
        ' 0.9604.
        If udtWell = Rotor.RotorWellHeight.wSL Or udtWell = Rotor.RotorWellHeight.wL Or udtWell = Rotor.RotorWellHeight.wN Or udtWell = Rotor.RotorWellHeight.wH Then
            If sSupplyFaceHastighet < 1.5 Then
                cSA = cSA * 0.98
            End If
            If sExhaustFaceHastighet < 1.5 Then
                cWA = cWA * 0.98
            End If
        End If

        ' OK below 1.5 m/s takes a second factor of 0.98.
        If strType = "OK" Then
            If sSupplyFaceHastighet < 1.5 Then
                cSA = cSA * 0.98
            End If
            If sExhaustFaceHastighet < 1.5 Then
                cWA = cWA * 0.98
            End If
        End If


        ' OM at depth 100 with SL wells: 0.9604 on both sides.
        If dRotorDjup = 100 And udtWell = Rotor.RotorWellHeight.wSL And strType = "OM" Then
            ZFactor = 0.9603999999999999
            cSA = cSA * ZFactor
            cWA = cWA * ZFactor
        End If

        ' OK with H wells: 0.98.
        If strType = "OK" And udtWell = Rotor.RotorWellHeight.wH Then
            ZFactor = 0.98
            cSA = cSA * ZFactor
            cWA = cWA * ZFactor
        End If

        ' cEF collects offsets, not factors: −0.02 for OE.
        If strType = "OE" Then
            cEF = cEF - 0.02
        End If

        If (strType = "OT" Or strType = "OC") And udtWell = Rotor.RotorWellHeight.wSL Then
            cEF = cEF - 0.02
        End If

        'If not specified RPM is assumed nominal. So no changes.
        If dRPM <> dRPMnom Then
            ' Applies only to speeds from 0.5 to 12 that differ from nominal: (20·rpm)^−0.24 × (ln
            ' rpm + 1.2). At 5 rpm this is 100^−0.24 ≈ 0.331 times 2.809, about 0.930. Speeds
            ' above 12 get no correction.
            If dRPM >= 0.5 And dRPM <= 12 Then
                ZFactor = Math.Pow(20 * dRPM, -0.24) * (Math.Log(dRPM) + 1.2)
                cSA = cSA * ZFactor
                cWA = cWA * ZFactor
            End If
        End If


        'Angle of purge
        Select Case udtPurgeAngle
            ' Purge offsets scale with 1000/diameter: pa050 gives −0.01 at 1000 mm and −0.02 at
            ' 500 mm.
            Case Rotor.ePurgeAngle.pa025
                cEF = cEF - (0.005 * (1000 / dDiameter))
            Case Rotor.ePurgeAngle.pa050
                cEF = cEF - (0.01 * (1000 / dDiameter))
            Case Rotor.ePurgeAngle.pa100
                cEF = cEF - (0.012 * (1000 / dDiameter))
        End Select

        ' OM with SL wells collects −0.02 here and −0.01 just below, so between 0.9 and 1.01 m/s
        ' the total is −0.03.
        If (strType = "OM" And udtWell = Rotor.RotorWellHeight.wSL) Then
            If (sSupplyFaceHastighet <= 1.01) Then
                cEF = cEF - 0.02
            End If
        End If

        If (strType = "OM" And udtWell = Rotor.RotorWellHeight.wSL) Then
            If (sSupplyFaceHastighet >= 0.9 And sSupplyFaceHastighet <= 1.2) Then
                cEF = cEF - 0.01
            End If
        End If

        ' With outdoor air warmer than extract, OE and OH-with-H wells lose 0.02, and OM-with-H
        ' wells and a purge sector lose 0.025.
        If (strType = "OE" And sOAtemperatur > sEAtemperatur) Then
            cEF = cEF - 0.02
        End If


        If (strType = "OH" And udtWell = Rotor.RotorWellHeight.wH And sOAtemperatur > sEAtemperatur) Then
            cEF = cEF - 0.02
        End If
        If (strType = "OM" And udtWell = Rotor.RotorWellHeight.wH And sOAtemperatur > sEAtemperatur And Not udtPurgeAngle = Rotor.ePurgeAngle.paNone) Then
            cEF = cEF - 0.025
        End If

        ' H wells: −0.03 for OC and −0.01 for OT, OK and OE.
        If (strType = "OC" And udtWell = Rotor.RotorWellHeight.wH) Then
            cEF = cEF - 0.03
        ElseIf (strType = "OT" Or strType = "OK" Or strType = "OE") And udtWell = Rotor.RotorWellHeight.wH Then
            cEF = cEF - 0.01
        End If

        ' Large wheels gain +0.02 above 1400 mm and +0.01 above 1250 mm.
        If dDiameter > 1400 Then
            cEF = cEF + 0.02
        ElseIf dDiameter > 1250 Then
            cEF = cEF + 0.01
        End If

        ' +0.01 when outdoor air is more than 13 K warmer or more than 20 K colder than extract.
        If sOAtemperatur - sEAtemperatur > 13 Then
            cEF = cEF + 0.01
        ElseIf sEAtemperatur - sOAtemperatur > 20 Then
            cEF = cEF + 0.01
        End If

        ' OT and OK lose 0.02 when the supply face velocity is between 2.9 and 3.1 m/s.
        If (strType = "OT" Or strType = "OK") And sSupplyFaceHastighet > 2.9 And sSupplyFaceHastighet < 3.1 Then
            cEF = cEF - 0.02
        End If

        'Set Tempeffe if special rotor options are present.
        If cSA <> 1 Or cEF <> 0 Then
            ' The efficiency becomes eff·cSA + cEF and the supply temperature is recomputed from
            ' it: 0.80 with cSA 0.98 and cEF −0.02 gives 0.764. The waste side uses its own cWA
            ' but the same cEF.
            sSupplyTempEff = sSupplyTempEff * cSA + cEF
            sSATemperatur = sSupplyTempEff * (sEAtemperatur - sOAtemperatur) + sOAtemperatur
        End If


        If cWA <> 1 Or cEF <> 0 Then
            sExhaustTempEff = sExhaustTempEff * cWA + cEF
            sWATemperatur = sExhaustTempEff * (sOAtemperatur - sEAtemperatur) + sEAtemperatur
        End If


        'Fuktverkningsgrad
        sSupplyFuktEff = (sSAAbsFukt - sOAAbsFukt) / (sEAAbsFukt - sOAAbsFukt)

        ' Humidity efficiencies start from the states; for non-absorbing types they are 0 unless
        ' the saturation handling moved moisture.
        sExhaustFuktEff = (sWAAbsFukt - sEAAbsFukt) / (sOAAbsFukt - sEAAbsFukt)

        ' These flags record which side's humidity state must be rebuilt from its adjusted
        ' efficiency near the end.
        rebuildSupply = False
        rebuildExhaust = False
        ' The 0.1 reduction applies to the supply side only.
        If (wasteNearSaturation) And (strType <> "OM") And (strType <> "OH") Then
            sSupplyFuktEff = sSupplyFuktEff - 0.1
            rebuildSupply = True
        End If

        ' Each side's factor falls linearly from 1 at 2.5 m/s to 0.93 at 3.5 m/s of its own face
        ' velocity and is held outside that range.
        If (strType = "OM" Or strType = "OH") Then
            cSA = Interpolate(2.5, 3.5, 1, 0.93, sSupplyFaceHastighet)
            cWA = Interpolate(2.5, 3.5, 1, 0.93, sExhaustFaceHastighet)
            ' Very dry outdoor air (capped RH below 1) removes humidity transfer for OM and OH;
            ' below 5 and below 10 the factor keeps 80 % and 90 %.
            If sOArelfukt < 1 Then
                cSA = 0
                cWA = 0
            ElseIf sOArelfukt < 5 Then
                cSA = cSA * 0.8
                cWA = cWA * 0.8
            ElseIf sOArelfukt < 10 Then
                cSA = cSA * 0.9
                cWA = cWA * 0.9
            End If
            ' The supply side also loses 0.01, and OH keeps 62 % of each side's value.
            sSupplyFuktEff = sSupplyFuktEff * cSA
            sSupplyFuktEff = sSupplyFuktEff - 0.01
            If (strType = "OH") Then sSupplyFuktEff = sSupplyFuktEff * 0.62
            rebuildSupply = True

            sExhaustFuktEff = sExhaustFuktEff * cWA
            If strType = "OH" Then sExhaustFuktEff = sExhaustFuktEff * 0.62
            rebuildExhaust = True
        End If

        ' For SL wells, the table value replaces cSA and cWA and multiplies both humidity
        ' efficiencies.
        If udtWell = Rotor.RotorWellHeight.wSL Then
            FillArray(xArr, 0)
            FillArray(yArr, 1)
            xArr(0) = 2.01
            xArr(1) = 2.51
            xArr(2) = 3.01
            xArr(3) = 3.51
            xArr(4) = 4.01
            xArr(5) = 4.52
            Select Case strType
                Case "OT"
                    yArr(0) = 0.968
                    yArr(1) = 0.963
                    yArr(2) = 0.953
                    yArr(3) = 0.944
                    yArr(4) = 0.935
                    yArr(5) = 0.926
                Case "OC"
                    yArr(0) = 0.967
                    yArr(1) = 0.962
                    yArr(2) = 0.953
                    yArr(3) = 0.942
                    yArr(4) = 0.934
                    yArr(5) = 0.923
                Case "OK"
                    yArr(0) = 0.968
                    yArr(1) = 0.963
                    yArr(2) = 0.953
                    yArr(3) = 0.945
                    yArr(4) = 0.935
                    yArr(5) = 0.925
                Case "OE"
                    ' OE uses the milder curve only when the recomputed waste RH is above 99 and
                    ' outdoor air is below 0 °C; otherwise the factor is about 0.9.
                    If sWARelFukt > 99 And sOAtemperatur < 0 Then
                        yArr(0) = 0.972
                        yArr(1) = 0.964
                        yArr(2) = 0.955
                        yArr(3) = 0.947
                        yArr(4) = 0.937
                        yArr(5) = 0.928
                    Else
                        yArr(0) = 0.903
                        yArr(1) = 0.896
                        yArr(2) = 0.895
                        yArr(3) = 0.894
                        yArr(4) = 0.891
                        yArr(5) = 0.889
                    End If
                Case "OH"
                    yArr(0) = 0.98
                    yArr(1) = 0.976
                    yArr(2) = 0.973
                    yArr(3) = 0.969
                    yArr(4) = 0.966
                    yArr(5) = 0.963
                Case "OM"
                    yArr(0) = 0.98
                    yArr(1) = 0.975
                    yArr(2) = 0.972
                    yArr(3) = 0.969
                    yArr(4) = 0.966
                    yArr(5) = 0.963
            End Select
            modSpline1D.Spline1DBuildLinear(xArr, yArr, 6, SplineInterpolant)
            cSA = modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            cWA = modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
            sSupplyFuktEff = sSupplyFuktEff * cSA
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff * cWA
            rebuildExhaust = True
        End If

        ' Humidity RPM correction by rotor kind. ZFactor stays 1 outside each polynomial's speed
        ' range, and for sorption types also outside its outdoor temperature bands.
        If dRPM <> dRPMnom Then
            ZFactor = 1
            Select Case udtRotorKind
                Case RotorKind.rkNonHygro
                    ' Non-hygro at 5 rpm: −0.0625 + 0.5705 ≈ 0.508.
                    If dRPM >= 0.5 And dRPM <= 12 Then ZFactor = -0.0025 * (dRPM ^ 2) + 0.1141 * dRPM
                Case RotorKind.rkHygro
                    ' Hygro at 5 rpm: −0.1275 + 0.73 ≈ 0.603.
                    If dRPM >= 0.5 And dRPM <= 12 Then ZFactor = 0.0000001 * (dRPM ^ 3) - 0.0051 * (dRPM ^ 2) + 0.146 * dRPM
                Case RotorKind.rkSorption
                    ' Sorption uses one polynomial per outdoor temperature band; at 10 rpm between
                    ' 6 and 25 °C it gives 0.158 − 0.807 + 1.491 = 0.842.
                    If sOAtemperatur > -30 And sOAtemperatur < 6 And dRPM >= 0.5 And dRPM <= 12 Then
                        ZFactor = 0.000257 * (dRPM ^ 3) - 0.01228 * (dRPM ^ 2) + 0.1929 * dRPM
                    ElseIf sOAtemperatur >= 6 And sOAtemperatur <= 25 And dRPM >= 0.5 And dRPM <= 20 Then
                        ZFactor = 0.000158 * (dRPM ^ 3) - 0.00807 * (dRPM ^ 2) + 0.1491 * dRPM
                    ElseIf sOAtemperatur > 25 And sOAtemperatur < 45 And dRPM >= 0.5 And dRPM <= 20 Then
                        ZFactor = 0.0000473 * (dRPM ^ 3) - 0.00281 * (dRPM ^ 2) + 0.0877 * dRPM
                    End If
            End Select
            ' A polynomial that gives exactly 1 counts as no correction.
            If ZFactor <> 1 Then
                sSupplyFuktEff = sSupplyFuktEff * ZFactor
                rebuildSupply = True
                sExhaustFuktEff = sExhaustFuktEff * ZFactor
                rebuildExhaust = True
            End If
        End If

        'Angle of purge
        cEF = 0
        ' Purge offsets for humidity are larger on wheels up to 1200 mm. pa050 gives −0.015 ×
        ' 1000/D above 1200 mm and −0.03 × 1000/D otherwise, which is −0.03 at 1000 mm.
        If dDiameter > 1200 Then
            Select Case udtPurgeAngle
                Case Rotor.ePurgeAngle.pa025
                    cEF = -0.005 * (1000 / dDiameter)
                Case Rotor.ePurgeAngle.pa050
                    cEF = -0.015 * (1000 / dDiameter)
                Case Rotor.ePurgeAngle.pa100
                    cEF = -0.02 * (1000 / dDiameter)
            End Select
        Else
            Select Case udtPurgeAngle
                Case Rotor.ePurgeAngle.pa025
                    cEF = -0.015 * (1000 / dDiameter)
                Case Rotor.ePurgeAngle.pa050
                    cEF = -0.03 * (1000 / dDiameter)
                Case Rotor.ePurgeAngle.pa100
                    cEF = -0.035 * (1000 / dDiameter)
            End Select
        End If

        If cEF <> 0 Then
            sSupplyFuktEff = sSupplyFuktEff + cEF
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff + cEF

            rebuildExhaust = True
        End If

        ' OM with outdoor air warmer than extract: −0.02 on both sides.
        If strType = "OM" And sOAtemperatur > sEAtemperatur Then
            sSupplyFuktEff = sSupplyFuktEff - 0.02
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff - 0.02
            rebuildExhaust = True
        End If

        ' OC at depth 200: 0.93 on both sides.
        If dRotorDjup = 200 And strType = "OC" Then
            sSupplyFuktEff = sSupplyFuktEff * 0.93
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff * 0.93
            rebuildExhaust = True
        End If


        'Verkningsgrad ändrad enligt mätresultat.
        If dRotorDjup = 100 And udtWell = Rotor.RotorWellHeight.wSL And strType = "OM" Then

            ' OM at depth 100 with SL wells: a five-point table that stays at 1 up to 2.49 m/s and
            ' falls to 0.95 from 2.9, times 0.93. At 2.7 m/s the table gives 0.97, and 0.97 × 0.93
            ' ≈ 0.902.
            FillArray(xArr, 0)
            FillArray(yArr, 1)
            xArr(0) = 0.01
            xArr(1) = 2.49
            xArr(2) = 2.5
            xArr(3) = 2.9
            xArr(4) = 6

            yArr(0) = 1
            yArr(1) = 1
            yArr(2) = 0.99
            yArr(3) = 0.95
            yArr(4) = 0.95

            modSpline1D.Spline1DBuildLinear(xArr, yArr, 5, SplineInterpolant)
            cSA = modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            cWA = modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
            cSA = cSA * 0.93
            cWA = cWA * 0.93

            sSupplyFuktEff = sSupplyFuktEff * cSA
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff * cWA
            rebuildExhaust = True
        End If

        ' Same rotor: −0.03 with warm outdoor air in the 1.9 to 2.9 m/s window, and ×1.02 when
        ' outdoor air is not warmer than extract.
        If dRotorDjup = 100 And udtWell = Rotor.RotorWellHeight.wSL And strType = "OM" Then
            If sOAtemperatur > sEAtemperatur Then
                If (sSupplyFaceHastighet > 1.9 And sSupplyFaceHastighet < 2.9) Then
                    sSupplyFuktEff = sSupplyFuktEff - 0.03
                    rebuildSupply = True
                    sExhaustFuktEff = sExhaustFuktEff - 0.03
                    rebuildExhaust = True
                End If
            Else
                sSupplyFuktEff = sSupplyFuktEff * 1.02
                rebuildSupply = True
                sExhaustFuktEff = sExhaustFuktEff * 1.02
                rebuildExhaust = True
            End If
        End If

        ' Warm-outdoor additions: +0.08 for OE here and +0.21 for OH below; OT with SL wells loses
        ' 0.05.
        If strType = "OE" And sOAtemperatur > sEAtemperatur Then
            sSupplyFuktEff = sSupplyFuktEff + 0.08
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff + 0.08
            rebuildExhaust = True
        End If

        If strType = "OT" And udtWell = Rotor.RotorWellHeight.wSL Then
            sSupplyFuktEff = sSupplyFuktEff - 0.05
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff - 0.05
            rebuildExhaust = True
        End If

        If strType = "OH" And sOAtemperatur > sEAtemperatur Then
            sSupplyFuktEff = sSupplyFuktEff + 0.21
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff + 0.21
            rebuildExhaust = True
        End If

        'Correction depending on face velocity.
        If strType = "OH" And sOAtemperatur > sEAtemperatur Then
            ' OH with warm outdoor air: an additive table that rises to +0.03 from 1 to 1.49 m/s
            ' and falls to −0.1 from 2 m/s; at 1.7 m/s it adds −0.04.
            FillArray(xArr, 0)
            ' y is filled with 0 because this table is additive, not a factor.
            FillArray(yArr, 0)
            xArr(0) = 0.9
            xArr(1) = 1

            xArr(2) = 1.49
            xArr(3) = 1.5
            xArr(4) = 1.6
            xArr(5) = 1.7
            xArr(6) = 1.8
            xArr(7) = 1.9
            xArr(8) = 2
            xArr(9) = 10
            yArr(0) = 0
            yArr(1) = 0.03

            yArr(2) = 0.03
            yArr(3) = 0
            yArr(4) = -0.02
            yArr(5) = -0.04
            yArr(6) = -0.06
            yArr(7) = -0.08
            yArr(8) = -0.1
            yArr(9) = -0.1

            modSpline1D.Spline1DBuildLinear(xArr, yArr, 10, SplineInterpolant)
            cSA = modSpline1D.Spline1DCalc(SplineInterpolant, sSupplyFaceHastighet)
            cWA = modSpline1D.Spline1DCalc(SplineInterpolant, sExhaustFaceHastighet)
            sSupplyFuktEff = sSupplyFuktEff + cSA
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff + cWA
            rebuildExhaust = True

        End If

        ' OM with SL wells: supply-velocity bands above 1.99 m/s remove 0.005 to 0.02 from both
        ' sides; the exhaust velocity is not consulted.
        If strType = "OM" And udtWell = Rotor.RotorWellHeight.wSL Then
            If sSupplyFaceHastighet > 1.99 Then
                If sSupplyFaceHastighet < 2.33 Then
                    sSupplyFuktEff = sSupplyFuktEff - 0.005
                    sExhaustFuktEff = sExhaustFuktEff - 0.005
                ElseIf sSupplyFaceHastighet < 2.66 Then
                    sSupplyFuktEff = sSupplyFuktEff - 0.01
                    sExhaustFuktEff = sExhaustFuktEff - 0.01
                ElseIf sSupplyFaceHastighet < 3 Then
                    sSupplyFuktEff = sSupplyFuktEff - 0.015
                    sExhaustFuktEff = sExhaustFuktEff - 0.015
                Else
                    sSupplyFuktEff = sSupplyFuktEff - 0.02
                    sExhaustFuktEff = sExhaustFuktEff - 0.02
                End If
                rebuildSupply = True
                rebuildExhaust = True
            End If
        End If

        If strType = "OM" And udtWell = Rotor.RotorWellHeight.wSL Then
            ' +0.01 from 0.9 to 1.2 m/s, and with warm outdoor air −0.01 from 1.9 to 3.1 m/s.
            If sSupplyFaceHastighet >= 0.9 And sSupplyFaceHastighet <= 1.2 Then
                sSupplyFuktEff = sSupplyFuktEff + 0.01
                rebuildSupply = True
                sExhaustFuktEff = sExhaustFuktEff + 0.01
                rebuildExhaust = True
            End If
            If sOAtemperatur > sEAtemperatur Then
                If sSupplyFaceHastighet >= 1.9 And sSupplyFaceHastighet <= 3.1 Then
                    sSupplyFuktEff = sSupplyFuktEff - 0.01
                    rebuildSupply = True
                    sExhaustFuktEff = sExhaustFuktEff - 0.01
                    rebuildExhaust = True
                End If
            End If
        End If

        ' OH with H wells and outdoor air cooler than extract: each side adds 0.17 below 2 m/s,
        ' 0.1 below 3 m/s, and 0.06 otherwise.
        If strType = "OH" And udtWell = Rotor.RotorWellHeight.wH And sOAtemperatur < sEAtemperatur Then
            If sSupplyFaceHastighet < 2 Then
                cSA = 0.17
            ElseIf sSupplyFaceHastighet < 3 Then
                cSA = 0.1
            Else
                cSA = 0.06
            End If
            If sExhaustFaceHastighet < 2 Then
                cWA = 0.17
            ElseIf sExhaustFaceHastighet < 3 Then
                cWA = 0.1
            Else
                cWA = 0.06
            End If
            sSupplyFuktEff = sSupplyFuktEff + cSA
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff + cWA
            rebuildExhaust = True
        End If

        ' OM with H wells: −0.03, and another −0.03 with warm outdoor air.
        If strType = "OM" And udtWell = Rotor.RotorWellHeight.wH Then
            sSupplyFuktEff = sSupplyFuktEff - 0.03
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff - 0.03
            rebuildExhaust = True
        End If

        If strType = "OM" And udtWell = Rotor.RotorWellHeight.wH And sOAtemperatur > sEAtemperatur Then
            sSupplyFuktEff = sSupplyFuktEff - 0.03
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff - 0.03
            rebuildExhaust = True
        End If

        cEF = 0

        ' Final additive bonus: +0.035, +0.03 or +0.02 by diameter; +0.02 when outdoor air is much
        ' warmer or +0.03 when it is much colder; and +0.015 above 3.5 m/s.
        If dDiameter > 1800 Then
            cEF = cEF + 0.035
        ElseIf dDiameter > 1400 Then
            cEF = cEF + 0.03
        ElseIf dDiameter > 1250 Then
            cEF = cEF + 0.02
        End If

        If sOAtemperatur - sEAtemperatur > 13 Then
            cEF = cEF + 0.02
        ElseIf sEAtemperatur - sOAtemperatur > 20 Then
            cEF = cEF + 0.03
        End If
        If sSupplyFaceHastighet > 3.5 Then cEF = cEF + 0.015

        ' Skipped while the supply efficiency is 0 or below, so rotors with no humidity transfer
        ' stay at 0; the exhaust side follows the supply test.
        If cEF <> 0 And sSupplyFuktEff > 0 Then
            sSupplyFuktEff = sSupplyFuktEff + cEF
            rebuildSupply = True
            sExhaustFuktEff = sExhaustFuktEff + cEF
            rebuildExhaust = True
        End If


        ' OM, OH and OE are scaled through adjustDesiccantEfficiency on the percent value. At the
        ' default 101300 the factor is about 0.9998, so a non-zero efficiency nearly always
        ' changes and triggers the rebuild.
        If strType = "OM" Or strType = "OH" Or strType = "OE" Then
            AdjustedFuktEff = adjustDesiccantEfficiency(sSupplyFuktEff * 100, sLuftTryck) * 0.01
            If AdjustedFuktEff <> sSupplyFuktEff Then
                sSupplyFuktEff = AdjustedFuktEff
                rebuildSupply = True
            End If

            AdjustedFuktEff = adjustDesiccantEfficiency(sExhaustFuktEff * 100, sLuftTryck) * 0.01
            If AdjustedFuktEff <> sExhaustFuktEff Then
                sExhaustFuktEff = AdjustedFuktEff
                rebuildExhaust = True
            End If
        End If

        If rebuildSupply Then
            ' Negative efficiencies become 0 before the state is rebuilt.
            If sSupplyFuktEff < 0 Then sSupplyFuktEff = 0
            If sSupplyFuktEff > 99 Then sSupplyFuktEff = 99

            ' Supply humidity from the efficiency, limited to 99 % at the supply temperature;
            ' density and enthalpy follow from it.
            sSAAbsFukt = sSupplyFuktEff * (sEAAbsFukt - sOAAbsFukt) + sOAAbsFukt
            sSAAbsFukt = Math.Min(sSAAbsFukt, fAbsFukt(sLuftTryck, sSATemperatur, 99))

            sSARelFukt = fRelFukt(sLuftTryck, sSATemperatur, sSAAbsFukt)

            If sLuftDensitet > 0 Then
                sSADensitet = sLuftDensitet
            Else
                sSADensitet = fDensitet(sLuftTryck, sSATemperatur, sSAAbsFukt)
            End If

            sSAEntalpi = fEntalpi(sLuftTryck, sSATemperatur, sSAAbsFukt)
            ' Recomputed from the limited state, so a humidity held at 99 % shows up as a lower
            ' efficiency.
            sSupplyFuktEff = (sSAAbsFukt - sOAAbsFukt) / (sEAAbsFukt - sOAAbsFukt)

        End If
        'Exhaust Humidity effictiveness adjust
        If rebuildExhaust Then
            ' The exhaust side mirrors the supply rebuild, using the waste temperature.
            If sExhaustFuktEff < 0 Then sExhaustFuktEff = 0
            If sExhaustFuktEff > 99 Then sExhaustFuktEff = 99

            sWAAbsFukt = sExhaustFuktEff * (sOAAbsFukt - sEAAbsFukt) + sEAAbsFukt
            sWAAbsFukt = Math.Min(sWAAbsFukt, fAbsFukt(sLuftTryck, sWATemperatur, 99))
            sWARelFukt = fRelFukt(sLuftTryck, sWATemperatur, sWAAbsFukt)
            If sLuftDensitet > 0 Then
                sWADensitet = sLuftDensitet
            Else
                sWADensitet = fDensitet(sLuftTryck, sWATemperatur, sWAAbsFukt)
            End If

            sWAEntalpi = fEntalpi(sLuftTryck, sWATemperatur, sWAAbsFukt)
            sExhaustFuktEff = (sWAAbsFukt - sEAAbsFukt) / (sOAAbsFukt - sEAAbsFukt)
        End If

        ' Final caps of 1.01 on all four efficiencies.
        If sSupplyFuktEff > 1.01 Then sSupplyFuktEff = 1.01
        If sExhaustFuktEff > 1.01 Then sExhaustFuktEff = 1.01
        If sSupplyTempEff > 1.01 Then sSupplyTempEff = 1.01
        If sExhaustTempEff > 1.01 Then sExhaustTempEff = 1.01

        ' Enthalpy efficiencies from the final states; SafeDivide gives 0 for equal enthalpies,
        ' and the results are held between 0 and 0.999.
        sSupplyEnthalpyEff = SafeDivide(sSAEntalpi - sOAEntalpi, sEAEntalpi - sOAEntalpi)
        sExhaustEnthalpyEff = SafeDivide(sWAEntalpi - sEAEntalpi, sOAEntalpi - sEAEntalpi)
        If sSupplyEnthalpyEff < 0 Then sSupplyEnthalpyEff = 0
        If sExhaustEnthalpyEff < 0 Then sExhaustEnthalpyEff = 0
        If sSupplyEnthalpyEff >= 1 Then sSupplyEnthalpyEff = 0.999
        If sExhaustEnthalpyEff >= 1 Then sExhaustEnthalpyEff = 0.999

        ' Total recovery is the enthalpy rise times supply mass, and sensible recovery is the
        ' temperature rise times mass times 1.01. Latent is the difference. The humidity recovery
        ' per hour is the humidity rise over 1000, times mass and 3600.
        sÅtervEntalpi = (sSAEntalpi - sOAEntalpi) * sSupplyLuftMassa
        sÅtervTemperatur = (sSATemperatur - sOAtemperatur) * sSupplyLuftMassa * 1.01
        sÅtervLatent = sÅtervEntalpi - sÅtervTemperatur
        sÅtervFukt = ((sSAAbsFukt - sOAAbsFukt) / 1000) * sSupplyLuftMassa * 3600


        'Calculate amount of leakage air with rotor
        SupplyDropPerVelocity = SafeDivide(sSupplyTryckfall, FS)
        ' Pressure drop per unit channel velocity. It is recomputed further down after the
        ' pressure-drop corrections.
        ExhaustDropPerVelocity = SafeDivide(sExhaustTryckfall, FEA)
        ' Difference pressure 100 with drops of 120 and 140 gives 100 + 130 = 230.
        sMeanLeakagePressureDrop = (2 * iDifferencePressure + Math.Abs(sSupplyTryckfall) + Math.Abs(sExhaustTryckfall)) / 2

        'Fixed leakage flow
        If udtLeakageCalc = Rotor.eLeakageCalc.lcFixed Then
            ' Fixed leakage ignores purge and takes a flat percentage of outdoor volume: fl3 on 2
            ' m³/s gives 0.06.
            sPurgeFlow = 0

            Select Case udtFixedLeakage
                Case Rotor.eFixedLeakage.fl3
                    LeakagePercent = 3
                Case Rotor.eFixedLeakage.fl5
                    LeakagePercent = 5
                Case Else
                    LeakagePercent = 0
            End Select

            sLeakageFlow = (LeakagePercent / 100) * sOAVolym
        ElseIf udtLeakageCalc = Rotor.eLeakageCalc.lcUserDef Then
            If iDifferencePressure >= 0 Then
                'Purge flow
                Radius = dDiameter / 1000 / 2
                ' Maps the purge angle to the sector angle u_0 and a coefficient h_ud; paNone
                ' gives 0 for both.
                Select Case udtPurgeAngle
                    Case Rotor.ePurgeAngle.pa025
                        u_0 = 2.5
                        h_ud = 8
                    Case Rotor.ePurgeAngle.pa050
                        u_0 = 5
                        h_ud = 6
                    Case Rotor.ePurgeAngle.pa100
                        u_0 = 10
                        h_ud = 4
                    Case Else
                        u_0 = 0
                        h_ud = 0
                End Select
                ' A_ud is 0.015 times the radius squared.
                A_ud = Radius * 0.015 * Radius

                'Area of the purge sector
                P_ud = modAP.Square(Radius) * Pi() / 360 * u_0
                ' Y21 is the positive root of 0.6·h_ud·k²·y² + SupplyDropPerVelocity·y = DifferencePressure +
                ' 0.2·supply drop, where k = P_ud/A_ud. With paNone, P_ud is 0 and SafeDivide
                ' turns every term to 0, so Y21 and the purge flow are 0.
                Y21 = -SafeDivide(SupplyDropPerVelocity, 1.2 * h_ud * modAP.Square(SafeDivide(P_ud, A_ud))) + Math.Sqrt(modAP.Square(SafeDivide(SupplyDropPerVelocity, 1.2 * h_ud * modAP.Square(SafeDivide(P_ud, A_ud)))) + _
                    SafeDivide(iDifferencePressure + 0.2 * sSupplyTryckfall, 0.6 * h_ud * modAP.Square(SafeDivide(P_ud, A_ud))))

                ' Purge flow is Y21 times the purge sector area.
                sPurgeFlow = Y21 * P_ud
            Else
                sPurgeFlow = 0
            End If
            ' Leakage per unit length is a quadratic in the mean pressure: at 230 it is −0.1587 +
            ' 3.68 ≈ 3.52. It is then multiplied by 2·D + 2·Pi()·D with D in metres, and by 0.001.
            sLeakageFlow = -0.000003 * Math.Abs(modAP.Square(sMeanLeakagePressureDrop)) + 0.016 * Math.Abs(sMeanLeakagePressureDrop)
            sLeakageFlow = sLeakageFlow * (2 * (dDiameter / 1000) + 2 * Pi() * (dDiameter / 1000))
            sLeakageFlow = sLeakageFlow * 0.001
        Else
            'no leakage calculation at all
            sPurgeFlow = 0
            sLeakageFlow = 0
        End If

        If iDifferencePressure >= 0 Then
            ' The correction factor is total outdoor intake over outdoor volume. The extra air is
            ' added to the outdoor and waste flows, while supply and extract stay as given. 2 m³/s
            ' with 0.03 purge and 0.03 leakage gives 1.03.
            sOACF = SafeDivide(sOAVolym + sPurgeFlow + sLeakageFlow, sOAVolym)
            sOAFlowCorrOACF = sOAVolym * sOACF
            sWAFlowCorrOACF = sEAVolym + sOAVolym * (sOACF - 1)
            sOAMassCorrOACF = sSupplyLuftMassa * sOACF
            sWAMassCorrOACF = sExhaustLuftMassa + sSupplyLuftMassa * (sOACF - 1)
            sSAFlowCorrOACF = sOAVolym
            sEAFlowCorrOACF = sEAVolym
            sSAMassCorrOACF = sSupplyLuftMassa
            sEAMassCorrOACF = sExhaustLuftMassa
        Else
            ' With a negative difference pressure, leakage reduces the supply instead, and the
            ' extract side carries the loss.
            sOACF = SafeDivide(sOAVolym - sLeakageFlow, sOAVolym)
            sOAFlowCorrOACF = sOAVolym
            sWAFlowCorrOACF = sEAVolym
            sOAMassCorrOACF = sSupplyLuftMassa
            sWAMassCorrOACF = sExhaustLuftMassa
            sSAFlowCorrOACF = sOAVolym * sOACF
            sEAFlowCorrOACF = sEAVolym + sOAVolym * (sOACF - 1)
            sSAMassCorrOACF = sSupplyLuftMassa * sOACF
            sEAMassCorrOACF = sExhaustLuftMassa + sSupplyLuftMassa * (sOACF - 1)
        End If

        ' The excess is doubled, 1.03 → 1.06, and grows by 0.02 at a difference of 750 or more;
        ' the corrected flows above keep the undoubled factor.
        If sOACF > 1 Then
            sOACF = (sOACF - 1) * 2 + 1

            If iDifferencePressure >= 750 Then
                sOACF = sOACF + 0.02
            End If
        End If


        If sOACF > 1 Then
            CorrOA = (sOACF - 1) / 2 + 1
            ' Each drop rises by half the excess but is never pushed past 250 and never lowered: a
            ' factor of 1.06 gives ×1.03, so 200 becomes 206 and 300 stays 300.
            sSupplyTryckfall = System.Math.Max(sSupplyTryckfall, System.Math.Min(sSupplyTryckfall * CorrOA, 250))
            CorrES = (sOACF - 1) / 2 + 1
            sExhaustTryckfall = System.Math.Max(sExhaustTryckfall, System.Math.Min(sExhaustTryckfall * CorrES, 250))
        End If

        If sOACF > 1 Then
            ' Casings OCS, D and DS keep 65 % of the excess: 1.06 → 1.039.
            If sCasingType = "OCS" Or sCasingType = "D" Or sCasingType = "DS" Then
                sOACF = (sOACF - 1) * 0.65 + 1
            End If
        End If

        If sOACF > 1 Then
            ' Casing OCS with OM and SL wells adds 0.05, or 0.02 when the supply drop exceeds 250.
            If sCasingType = "OCS" And strType = "OM" And udtWell = Rotor.RotorWellHeight.wSL Then
                If sSupplyTryckfall <= 250 Then
                    sOACF = sOACF - 1 + 0.05 + 1
                Else
                    sOACF = sOACF - 1 + 0.02 + 1
                End If
            End If
        End If

        ' the real pressure drop
        sOADensitetVerklig = fDensitet(sLuftTryck, sOAtemperatur, sOAAbsFukt)
        ' Densities are computed even when an override is set. Without an override they equal the
        ' working densities, so each actual drop equals its corrected drop.
        sEADensitetVerklig = fDensitet(sLuftTryck, sEAtemperatur, sEAAbsFukt)

        SupplyDropPerVelocity = SafeDivide(sSupplyTryckfall, FS)
        ExhaustDropPerVelocity = SafeDivide(sExhaustTryckfall, FEA)

        ' The actual velocity rescales volume by working density over computed density: an
        ' override of 1.2 against a computed 1.1 raises it by about 1.091.
        sSupplyHastighetVerklig = SafeDivide(SafeDivide(sOAVolym * sOADensitet, sOADensitetVerklig), FreeArea)
        sExhaustHastighetVerklig = SafeDivide(SafeDivide(sEAVolym * sEADensitet, sEADensitetVerklig), FreeArea)
        sSupplyTryckfallVerklig = SupplyDropPerVelocity * sSupplyHastighetVerklig
        sExhaustTryckfallVerklig = ExhaustDropPerVelocity * sExhaustHastighetVerklig

        ' OM with L wells, warm outdoor air, user-defined leakage and zero difference pressure:
        ' the actual exhaust drop is multiplied by 1.3.
        If sOAtemperatur > sEAtemperatur And udtLeakageCalc = Rotor.eLeakageCalc.lcUserDef Then
            If iDifferencePressure = 0 Then
                If strType = "OM" Then
                    If udtWell = Rotor.RotorWellHeight.wL Then
                        sExhaustTryckfallVerklig = sExhaustTryckfallVerklig * cRaisePDStd
                    End If
                End If
            End If
        End If


        If (iDifferencePressure >= 0) Then
            sLeakageValue = SafeDivide(sLeakageFlow + sPurgeFlow, sOAVolym) * 100
        Else
            sLeakageValue = SafeDivide(sLeakageFlow, sOAVolym) * 100
        End If

        'Exhaust air transfer ratio
        sEATR = 0

        ' The transfer ratio is computed only for leakage modes; lcFixed assumes a difference of
        ' 200, which falls in the below-300 band.
        If udtLeakageCalc <> Rotor.eLeakageCalc.lcNoLeak Then
            If udtLeakageCalc = Rotor.eLeakageCalc.lcUserDef Then
                DiffPress = iDifferencePressure
            Else
                DiffPress = 200
            End If
            ' Larger purge angles and higher differences give smaller ratios; with no purge the
            ' ratio reaches 0 at a difference of 800 or more.
            Select Case udtPurgeAngle
                Case Rotor.ePurgeAngle.paNone
                    Select Case DiffPress
                        Case Is < 50
                            sEATR = 2.9
                        Case Is < 100
                            sEATR = 2.6
                        Case Is < 200
                            sEATR = 2.5
                        Case Is < 300
                            sEATR = 2.4
                        Case Is < 400
                            sEATR = 2
                        Case Is < 500
                            sEATR = 1.2
                        Case Is < 800
                            sEATR = 0.8
                        Case Else
                            sEATR = 0
                    End Select
                Case Rotor.ePurgeAngle.pa025
                    Select Case DiffPress
                        Case Is < 50
                            sEATR = 2.3
                        Case Is < 100
                            sEATR = 1.95
                        Case Is < 200
                            sEATR = 1.5
                        Case Is < 300
                            sEATR = 1.15
                        Case Is < 400
                            sEATR = 1
                        Case Is < 500
                            sEATR = 0.6
                        Case Is < 800
                            sEATR = 0.4
                        Case Else
                            sEATR = 0
                    End Select
                Case Rotor.ePurgeAngle.pa050
                    Select Case DiffPress
                        Case Is < 50
                            sEATR = 1.8
                        Case Is < 100
                            sEATR = 0.65
                        Case Is < 200
                            sEATR = 0.15
                        Case Is < 300
                            sEATR = 0.09
                        Case Is < 400
                            sEATR = 0.06
                        Case Else
                            sEATR = 0
                    End Select
                Case Rotor.ePurgeAngle.pa100
                    Select Case DiffPress
                        Case Is < 50
                            sEATR = 0.004
                        Case Is < 100
                            sEATR = 0.003
                        Case Else
                            sEATR = 0
                    End Select
                Case Else
                    sEATR = 0
            End Select


            'Depends on depth
            If dRotorDjup = 250 Then
                ' Depth 250 scales the ratio by 1.25 and depth 100 by 0.5.
                sEATR = sEATR * 1.25
            ElseIf dRotorDjup = 100 Then
                sEATR = sEATR * 0.5
            End If

            ' Example: paNone with a difference of 150 gives 2.5; depth 200 leaves it; 10 rpm
            ' gives 1.5; at 2.5 m/s it becomes 1.5 × 3/2.5 = 1.8.
            If (dRPM < 20) Then
                sEATR = sEATR * 0.6
            End If
            sEATR = sEATR * SafeDivide(3, sSupplyFaceHastighet)
            If (strType = "OM" And udtWell = Rotor.RotorWellHeight.wH) Then
                sEATR = sEATR * 1.1
            End If

            ' OM with N wells, casing CS and no purge gets a ratio of at least 2.
            If strType = "OM" And udtWell = Rotor.RotorWellHeight.wN And sCasingType = "CS" And udtPurgeAngle = Rotor.ePurgeAngle.paNone And sEATR < 2 Then
                sEATR = 2
            End If

            ' 2 m³/s with ratio 1.8 gives 2 × (1 − 0.018) = 1.964.
            sNetSupply = sOAVolym - (sOAVolym * (sEATR * 0.01))
        End If

        ' effectiviness temperature enthalpy humidity over minimum balance
        minoaea = Math.Min(sSupplyLuftMassa, sExhaustLuftMassa)
        ' Supply 2.0 and exhaust 1.8 kg/s give 1.111, so efficiency 0.75 becomes 0.833; when
        ' supply is the smaller flow T1Korr is 1.
        T1Korr = SafeDivide(sSupplyLuftMassa, minoaea)
        sTempEffe = T1Korr * sSupplyTempEff
        sHumEffe = T1Korr * sSupplyFuktEff
        sEnthalpyEffe = T1Korr * sSupplyEnthalpyEff

        If bolCalcEnergy = False Then
            ' The reference keeps the same rotor, speed and leakage options but uses balanced
            ' flows at the outdoor volume, 5 °C outdoor and 25 °C extract at 0 % RH, so the rating
            ' does not depend on the user's climate data.
            Dim ReferenceRotor As New Rotor
            'Default calculation
            ReferenceRotor.CalcEnergy = True 'Make sure that we are not trying to calculate forever
            ReferenceRotor.setRotorDataLeakFull(strType, dRPM, Me.Diameter, dRotorWellHöjd, dRotorDjup, udtStyle, udtFoil, bHoriz, udtLeakageCalc, udtFixedLeakage, udtPurgeAngle, iDifferencePressure, sCasingType)
            ReferenceRotor.setFlowData(sOAVolym, 5, 0, sOAVolym, 25, 0, sLuftTryck, sLuftDensitet)
            ReferenceEff = ReferenceRotor.EfficiencyTemperatureSupply * 100
            ReferencePressureDrop = ReferenceRotor.PressuredropSupply
            sErpEff = modAP.Ceil(ReferenceEff)
            ' OT, OK and OC lose 0.01626 per unit of reference pressure drop: 78.3 with a drop of
            ' 120 gives 76.35 before modAP.Ceil. The other types lose a flat 2.
            If strType = "OT" Or strType = "OK" Or strType = "OC" Then
                sEnergyEff = modAP.Ceil(ReferenceEff - 0.01626 * ReferencePressureDrop)
            Else
                sEnergyEff = modAP.Ceil(ReferenceEff - 2)
            End If
            If sEnergyEff >= 75 Then
                sEnergyEffClass = "H1"
            ElseIf sEnergyEff >= 70 Then
                sEnergyEffClass = "H2"
            ElseIf sEnergyEff >= 65 Then
                sEnergyEffClass = "H3"
            ElseIf sEnergyEff >= 60 Then
                sEnergyEffClass = "H4"
            ElseIf sEnergyEff >= 55 Then
                sEnergyEffClass = "H5"
            Else
                sEnergyEffClass = "Below H5"
            End If
        End If

        ' Warning limits: 250 and 300 for winded wheels, 350 and 400 for sectorized.
        If udtStyle = RotorStyle.Winded Then
            DPLimit1 = 250
            DPLimit2 = 300
        Else
            DPLimit1 = 350
            DPLimit2 = 400
        End If

        ' Checked in order, so a low face velocity reports -1 even when a drop is also too high;
        ' the pressure tests read the fully corrected drops through the properties.
        If sSupplyFaceHastighet < 1.2 Or sExhaustFaceHastighet < 1.2 Then
            calculate = -1
        ElseIf (PressuredropSupply > DPLimit2 Or PressuredropExhaust > DPLimit2) Then
            calculate = 2
        ElseIf (PressuredropSupply > DPLimit1 Or PressuredropExhaust > DPLimit1) Then
            calculate = 3

        ElseIf udtLeakageCalc = Rotor.eLeakageCalc.lcUserDef And iDifferencePressure < 0 Then
            calculate = 10
        Else
            calculate = 0
        End If
        On Error GoTo 0
        Exit Function
' A runtime error after the handler is installed returns its error number, and fields written so
' far keep their new values.
Failure:
        calculate = Err.Number
        Exit Function

    End Function
    ''' <summary>
    ''' Scales a percent efficiency by (pressure/101325)^0.9: at 90000 Pa the factor is about 0.899,
    ''' so 70 becomes about 62.9.
    ''' </summary>
    Private Function adjustDesiccantEfficiency(ByVal baseHumidityEff As Double, ByVal currentPressure As Double) As Double
        Dim currentPressureRatio As Double
        currentPressureRatio = currentPressure / 101325
        adjustDesiccantEfficiency = baseHumidityEff * currentPressureRatio ^ 0.9
    End Function
    'Beräknar hur mycket vatten/m³ rotor som absorberas
    Private Function fVattenabsorbtion(ByVal RelFukt As Double, ByVal Temperatur As Double, ByVal Material As Short) As Double
        Dim vattenAbs As Double

        ' Uptake polynomial in relative humidity per material, then a temperature factor (100 +
        ' (25 − T) × 0.75)/100, which is 1 at 25 °C and 1.15 at 5 °C. Material 2 at 50 % RH gives
        ' about 107.2 before that factor; unknown materials give 0.
        Select Case Material
            Case 1 'Silikat-lattice
                vattenAbs = 5.18231092 * RelFukt - 0.18623799 * RelFukt ^ 2 + 0.00594526 * RelFukt ^ 3 - 0.00010458 * RelFukt ^ 4 + 0.00000071 * RelFukt ^ 5
            Case 2 'Silikat Aluminium
                vattenAbs = 5.20682233 * RelFukt - 0.14066231 * RelFukt ^ 2 + 0.00209337 * RelFukt ^ 3 - 0.0000101 * RelFukt ^ 4
            Case Else
                vattenAbs = 0
        End Select

        'temperaturkorrektion
        fVattenabsorbtion = vattenAbs * (100 + (25 - Temperatur) * 0.75) / 100

    End Function


    'Beräknar vatteninnehåll xf hos ett mättat tillstånd med känd torrtemp Tf och
    'lufttryck pL
    Private Function Fxf(ByVal Lufttryck As Double, ByVal Temperatur As Double, ByVal X As Double) As Double

        Dim Ftf_temp, fmt2 As Double
        Ftf_temp = Ftf(Lufttryck, Temperatur, X)
        fmt2 = fMattningstryck(Ftf_temp)

        'Här funkar ju inte fAbsFukt
        Fxf = 0.6222 * fmt2 / (Lufttryck - fmt2) * 1000

    End Function

    'Beräknar torrtemp Tf vid känd temp Tv, vatteninnehåll xL och lufttryck pL
    Private Function Ftf(ByVal Lufttryck As Double, ByVal Temperatur As Double, ByVal AbsFukt As Double) As Double
        Dim fmt2, re, b, hv, mt, e, m1, xcd, ff As Double
        Dim Rxcd, TcD, RCp, ft, Rft, p As Double

        mt = AbsFukt / 1000

        p = fMattningstryck(Temperatur)


        re = (mt * (Lufttryck * 100)) / (0.6222 + mt)

        ' pv/pr
        hv = ((Temperatur + 273.15) / (Lufttryck * 100))

        If p - re >= -0.00001 Then
            'Torrtermometertemperatur = våttemperatur
            Rxcd = mt
            fmt2 = re / p
        Else
            Rxcd = 0.6222 * p / (Lufttryck * 100 - p)
        End If
        ff = (Lufttryck * 100) - re
        RCp = 1.01 * Temperatur + Rxcd * (1.86 * Temperatur + 2501)
        Rft = 0

        If re < 100 Then
            ft = -22
            TcD = -99
        Else
            'Beräkna mättnadstemperatur vid känt ångtryck
            TcD = fMattTemperatur(re)
            ft = Int((TcD - 2))
        End If

ft1000:

        ft = ft + 1
        fmt2 = fMattningstryck(ft)

        m1 = 0.6222 * fmt2 / ((Lufttryck * 100) - fmt2)

        Rft = 1.01 * ft + m1 * (1.86 * ft + 2501)

        b = RCp + (m1 - mt) * 4.19 * ft

        If Not (Rft < b) Then GoTo LÅG_EN_GRAD
        e = b
        xcd = Rft

        GoTo ft1000


LÅG_EN_GRAD:
        hv = (e - xcd) / (Rft - b)
        Ftf = (ft * (hv + 1) - 1) / (hv + 1)
    End Function
    'Beräknar temp vid mättat tillstånd med känd relativ fuktighet, vattenhalt xL och lufttryck pL
    Private Function Ftr(ByVal Lufttryck As Double, ByVal RelFukt As Double, ByVal AbsFukt As Double) As Double
        Dim re As Double
        Dim MT, pf1 As Double

        MT = AbsFukt / 1000
        pf1 = (RelFukt / 100)

        re = (MT / (0.6222 + MT)) * (Lufttryck * 100) / pf1
        Ftr = fMattTemperatur(re)
    End Function
    Private Function Fth(ByVal pL As Double, ByVal hv As Double, ByVal xL As Double) As Double
        Dim Tf2 As Double
        Dim Tf1, Rxcd, xcd, Rft, ft As Double
        Dim RCp As Double
        'Nedan gäller x i kg (inte som ovan x i gram)
        Tf2 = (xL / 1000)

        Tf1 = (hv - 2501 * Tf2) / (fVärmekapacitetLuft(hv - 2501 * Tf2) + 1.86 * Tf2)
        Rxcd = Tf2 * pL * 100 / (0.6222 + Tf2)
        xcd = Ftc(pL, Tf1, Tf2)
        RCp = 1.01 * Tf1 + Tf2 * (1.86 * Tf1 + 2501)

        If hv < RCp Then
            Tf1 = Int((xcd + 1))

T1000:
            ft = Rft
            Rft = fEntalpi(pL, Tf1, Tf2)

            If Rft > hv Then
                Tf1 = Tf1 - 1
                GoTo T1000
            End If

            Tf1 = Tf1 + ((hv - Rft) / (ft - Rft))
        End If
        Fth = Tf1
    End Function
    Private Function Ftc(ByVal pL As Double, ByVal T As Double, ByVal xL As Double) As Double
        Dim Tf2 As Double
        Dim re As Double
        Tf2 = (xL / 1000)
        re = (Tf2 / (0.6222 + Tf2)) * (pL * 100)
        If re < 100 Then
            Ftc = -99
        Else
            Ftc = fMattTemperatur(re)
        End If
    End Function

    ''' <summary>
    ''' Nominal speed per type: OM gives 18 and OH gives 12 when the well height is exactly 2.7,
    ''' otherwise 20 for both; every other type gives 12, which setRotorDataLeakFull stores as 10.
    ''' </summary>
    Shared Function GetNominalRPM(ByVal RotorType As String, ByVal Wellh As Double) As Integer
        If (RotorType = "OM") Then
            If (Wellh = 2.7) Then
                Return 18
            Else
                Return 20
            End If
        ElseIf RotorType = "OH" Then
            If (Wellh = 2.7) Then
                Return 12
            Else
                Return 20
            End If
        Else
            Return 12
        End If
    End Function
    ''' <summary>
    ''' Only OK uses the 100 foil; every other type uses f70.
    ''' </summary>
    Shared Function GetRotorFoil(ByVal RotorType As String) As RotorFoil
        If RotorType = "OK" Then
            Return Rotor.RotorFoil.f100
        Else
            Return Rotor.RotorFoil.f70
        End If
    End Function
End Class
