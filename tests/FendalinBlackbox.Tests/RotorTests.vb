Imports Fendalin.Blackbox
Imports Xunit

' Price lookups share pCurrentList, file number 1 and Rnd, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class RotorTests
    Private Shared Function WinterRotor() As Rotor
        Dim r As New Rotor
        Assert.Equal(0, r.setRotorData("OT", 12, 1400, 2.0, 200))
        Assert.Equal(0, r.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0))
        Return r
    End Function

    <Fact>
    Public Sub Performance_OfAWinterCase()
        Dim r = WinterRotor()
        Assert.Equal(13.2, r.TemperatureSupply, 1)
        Assert.Equal(0.748, r.EfficiencyTemperatureSupply, 3)
        Assert.Equal(78, r.PressuredropSupply, 0)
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
End Class
