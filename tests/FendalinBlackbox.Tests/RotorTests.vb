Imports Fendalin.Blackbox
Imports Xunit

' Price lookups share pCurrentList, file number 1 and Rnd, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class RotorTests
    Private Shared Function NewRotor(ByVal type As String, ByVal diameter As Integer, ByVal flow As Double, Optional ByVal outdoor As Double = -10, Optional ByVal outdoorRH As Double = 80, Optional ByVal exhaust As Double = 21, Optional ByVal exhaustRH As Double = 30) As Rotor
        Dim r As New Rotor
        Assert.Equal(0, r.setRotorData(type, 12, diameter, 2.0, 200))
        r.setFlowData(flow, outdoor, outdoorRH, flow, exhaust, exhaustRH, 101325, 0)
        Return r
    End Function

    <Fact>
    Public Sub Performance_OfAWinterCase()
        Dim r As New Rotor
        Assert.Equal(0, r.setRotorData("OT", 12, 1400, 2.0, 200))
        Assert.Equal(0, r.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0))
        ' Supply temperature = outdoor + efficiency x (exhaust - outdoor) = -10 + 0.748 x 31.
        Assert.Equal(0.748, r.EfficiencyTemperatureSupply, 3)
        Assert.Equal(13.2, r.TemperatureSupply, 1)
        Assert.Equal(78.5, r.PressuredropSupply, 1)
        Assert.Equal(1.98, r.VelocitySupply, 2)
    End Sub

    <Fact>
    Public Sub FlowDataFirst_GivesTheSameResults()
        Dim rotorFirst = NewRotor("OE", 1400, 1.5)
        Dim flowFirst As New Rotor
        Assert.Equal(0, flowFirst.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0))
        Assert.Equal(0, flowFirst.setRotorData("OE", 12, 1400, 2.0, 200))
        Assert.Equal(rotorFirst.TemperatureSupply, flowFirst.TemperatureSupply)
        Assert.Equal(rotorFirst.HumidityAbsoluteSupply, flowFirst.HumidityAbsoluteSupply)
        Assert.Equal(rotorFirst.PressuredropExhaust, flowFirst.PressuredropExhaust)
        Assert.Equal(rotorFirst.EnergyEfficiencyClass, flowFirst.EnergyEfficiencyClass)
    End Sub

    ' In summer nothing condenses, so only the hygroscopic and sorption types move moisture.
    <Theory>
    <InlineData("OT", False)>
    <InlineData("OC", False)>
    <InlineData("OK", False)>
    <InlineData("OE", True)>
    <InlineData("OH", True)>
    <InlineData("OM", True)>
    Public Sub EachType_Calculates(ByVal type As String, ByVal movesMoisture As Boolean)
        Dim r As New Rotor
        r.setRotorData(type, 12, 1400, 2.0, 200)
        Assert.Equal(0, r.setFlowData(1.5, 30, 50, 1.5, 22, 50, 101325, 0))
        Assert.InRange(r.EfficiencyTemperatureSupply, 0.7, 0.85)
        Assert.Equal(30 + r.EfficiencyTemperatureSupply * (22 - 30), r.TemperatureSupply, 6)
        Assert.Equal(movesMoisture, r.EfficiencyHumiditySupply > 0.1)
        Assert.Equal(0, r.FreeWater)
    End Sub

    <Fact>
    Public Sub OM_HumidityFactors_FollowEachSidesVelocity()
        ' Supply 2.16 m/s keeps factor 1; exhaust 3.60 m/s takes 0.93. Without them the exhaust
        ' efficiency is the supply one (before its -0.01) times the mass ratio.
        Dim r As New Rotor
        r.setRotorData("OM", 20, 1200, 2.0, 200)
        Assert.Equal(0, r.setFlowData(1.2, 2, 80, 2.0, 20, 40, 101325, 0))
        Assert.Equal(0.93 * (r.EfficiencyHumiditySupply + 0.01) * r.AirmassSupply / r.AirMassExhaust, r.EfficiencyHumidityExhaust, 6)
    End Sub

    <Fact>
    Public Sub HardWinter_Condenses()
        Assert.Equal(0, NewRotor("OT", 1400, 1.5).FreeWater)
        Assert.True(NewRotor("OT", 1400, 1.5, -30, 90, 22, 50).FreeWater > 0)
    End Sub

    <Fact>
    Public Sub EnergyClass_FollowsEnergyEfficiency()
        For Each c In {(1400, 1.5, "H1"), (1000, 1.0, "H2"), (1000, 1.1, "H3"), (1000, 1.5, "H4"), (1000, 2.0, "H5"), (1000, 2.2, "Below H5")}
            Dim r = NewRotor("OT", c.Item1, c.Item2)
            Dim ee = r.EnergyEfficiency
            Dim band = If(ee >= 75, "H1", If(ee >= 70, "H2", If(ee >= 65, "H3", If(ee >= 60, "H4", If(ee >= 55, "H5", "Below H5")))))
            Assert.Equal(c.Item3, r.EnergyEfficiencyClass)
            Assert.Equal(band, r.EnergyEfficiencyClass)
        Next
    End Sub

    <Fact>
    Public Sub ReturnCodes_AbovePressureDropLimits()
        ' Winded: 3 above 250 Pa, 2 above 300 Pa.
        Dim r As New Rotor
        r.setRotorData("OT", 12, 1000, 2.0, 200)
        Assert.Equal(3, r.setFlowData(2.5, -10, 80, 2.5, 21, 30, 101325, 0))
        Assert.InRange(r.PressuredropSupply, 250, 300)
        Assert.Equal(2, r.setFlowData(2.8, -10, 80, 2.8, 21, 30, 101325, 0))
        Assert.True(r.PressuredropSupply > 300)
    End Sub

    <Fact>
    Public Sub UnknownTypeAndDiameterOutOfRange_Raise()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New Rotor().setRotorData("XX", 12, 1400, 2.0, 200))
        Assert.Contains("rotortype is not defined", ex.Message)
        For Each diameter In {99, 6001}
            Dim r As New Rotor
            r.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0)
            ex = Assert.ThrowsAny(Of Exception)(Sub() r.setRotorData("OT", 12, diameter, 2.0, 200))
            Assert.Contains("Rotor to small/big", ex.Message)
        Next
    End Sub

    <Fact>
    Public Sub PressureDrop_BelowTheTablesFirstVelocity_IsExtrapolated()
        Dim r As New Rotor
        r.setRotorData("OE", 10, 1200, 2.0, 200)
        ' Face velocity 0.81 m/s: -1 for too slow, and the drop extrapolated below 1.5 m/s (44.30 if clamped).
        Assert.Equal(-1, r.setFlowData(0.45, -10, 80, 0.45, 22, 50, 101325, 0))
        Assert.Equal(0.81, r.VelocitySupply, 2)
        Assert.Equal(43.27, r.PressuredropSupply, 2)
    End Sub

    <Fact>
    Public Sub Leakage_WithPurgeAndDifferencePressure()
        Dim plain = NewRotor("OT", 1400, 1.5)
        Dim r As New Rotor
        r.setRotorDataLeak("OT", 12, 1400, 2.0, 200, Rotor.RotorStyle.Winded, Rotor.RotorFoil.f70, False, Rotor.ePurgeAngle.pa050, 200, "CS")
        Assert.Equal(0, r.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0))
        ' The mean drop is the difference pressure plus the mean of both drops without leakage.
        Assert.Equal(200 + (plain.PressuredropSupply + plain.PressuredropExhaust) / 2, r.MeanLeakagePressureDrop, 6)
        Dim excess = r.LeakageValue / 100
        Assert.Equal(0.0625, excess, 4)
        Assert.Equal(1 + 2 * excess, r.OutdoorAirCorrectionFactor, 6)
        Assert.Equal(1.5 * (1 + excess), r.AirFlowOutdoorAirCorrectedOACF, 6)
        Assert.Equal(1.5 + 1.5 * excess, r.AirFlowWasteAirCorrectedOACF, 6)
        Assert.Equal(r.AirmassSupply * (1 + excess), r.MassFlowOutdoorAirCorrectedOACF, 6)
        ' EATR: 0.09 for a 5 % purge below 300 Pa, x 0.6 below 20 rpm, scaled to 3 m/s.
        Assert.Equal(0.09 * 0.6 * 3 / r.VelocitySupply, r.ExhaustAirTransferRatio, 6)
        ' The drops rise by half the OACF excess.
        Assert.Equal(plain.PressuredropSupply * (1 + excess), r.PressuredropSupply, 6)
        Assert.Equal(r.PressuredropSupply, r.PressuredropSupplyActual, 6)
    End Sub

    <Fact>
    Public Sub Leakage_OACF_KeepsTwoThirdsInOpenCasings_AndAddsAt750Pa()
        For Each c In {("CS", 800, 2.0), ("OCS", 200, 1.3), ("D", 800, 1.3), ("DS", 200, 1.3)}
            Dim r As New Rotor
            r.setRotorDataLeak("OT", 12, 1400, 2.0, 200, Rotor.RotorStyle.Winded, Rotor.RotorFoil.f70, False, Rotor.ePurgeAngle.pa050, c.Item2, c.Item1)
            r.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0)
            ' Doubled excess, +0.02 from 750 Pa, of which OCS, D and DS keep 65 %.
            Dim doubled = 2 * r.LeakageValue / 100 + If(c.Item2 >= 750, 0.02, 0)
            Assert.Equal(1 + doubled * c.Item3 / 2, r.OutdoorAirCorrectionFactor, 6)
        Next
    End Sub

    <Fact>
    Public Sub NegativeDifferencePressure_Raises()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New Rotor().setRotorDataLeak("OT", 12, 1400, 2.0, 200, Rotor.RotorStyle.Winded, Rotor.RotorFoil.f70, False, Rotor.ePurgeAngle.pa050, -1, "CS"))
        Assert.Contains("Difference pressure", ex.Message)
    End Sub

    <Fact>
    Public Sub SuggestRotor_ListsSizesForTheCasing()
        Dim r As New Rotor
        Dim answer As String = ""
        Assert.False(r.SuggestRotor("OT", 12, "CS", 1700, 0.75, 150, answer))
        Assert.Equal("Flow data not set", answer)
        r.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0)
        ' A CS casing of 1700 holds 1600 mm. Well N from 1600 down until two sizes fall below 75 %
        ' (1400, 1350), keeping the last four; then well L from 1600, keeping the last four. The
        ' first kept N size that meets 75 % is starred.
        Assert.True(r.SuggestRotor("OT", 12, "CS", 1700, 0.75, 150, answer))
        Assert.Equal("OT-N-W-1500;*OT-N-W-1450;OT-N-W-1400;OT-N-W-1350;OT-L-W-1350;OT-L-W-1300;OT-L-W-1250;OT-L-W-1200;", answer)
        Assert.False(r.SuggestRotor("XX", 12, "CS", 1700, 0.75, 150, answer))
        Assert.StartsWith("-2147221492: This rotortype is not defined", answer)
        ' No CSD casing holds more than 2400 mm. With no size within 1 Pa the largest tried is named.
        Assert.True(r.SuggestRotor("OT", 12, "CSD", 3000, 0.75, 1, answer))
        Assert.Equal("OT-N-W-2400", answer)
        Assert.False(r.SuggestRotor("OT", 12, "XYZ", 1700, 0.75, 150, answer))
        Assert.Equal("Could not get largest possible rotor size", answer)
    End Sub

    <Fact>
    Public Sub Naming_AndDefaults()
        Dim r As New Rotor
        r.setRotorData("OE", 10, 2500, 2.0, 250, Rotor.RotorStyle.Sectorized)
        Assert.Equal("FENDALIN OE - N - S - 2500 - 250", r.typeString())
        r.setRotorData("OT", 12, 1400, 1.7, 200)
        Assert.Equal("ACME OT - L - W - 1400", r.typeString("ACME"))
        Assert.Equal(18, Rotor.GetNominalRPM("OM", 2.7))
        Assert.Equal(20, Rotor.GetNominalRPM("OM", 2.0))
        Assert.Equal(12, Rotor.GetNominalRPM("OH", 2.7))
        Assert.Equal(20, Rotor.GetNominalRPM("OH", 2.0))
        Assert.Equal(12, Rotor.GetNominalRPM("OT", 2.0))
        Assert.Equal(Rotor.RotorFoil.f100, Rotor.GetRotorFoil("OK"))
        Assert.Equal(Rotor.RotorFoil.f70, Rotor.GetRotorFoil("OT"))
    End Sub

    <Fact>
    Public Sub Weight_WindedAndSectorized()
        Dim r As New Rotor
        Assert.Equal(0, r.getWeight())
        ' Matrix 92.108 x 2^-0.9716 kg/m3 x 1.539 m2 = 72.30, axle 2 x pi x 1.4 = 8.80; winded x 0.9.
        r.setRotorData("OT", 12, 1400, 2.0, 200)
        Assert.Equal(73.0, r.getWeight(), 1)
        ' Sectorized adds frames 19.71, motor wheels 23.22 and 8 kg, without the 0.9.
        r.setRotorData("OT", 12, 1400, 2.0, 200, Rotor.RotorStyle.Sectorized)
        Assert.Equal(132.0, r.getWeight(), 1)
    End Sub
End Class
