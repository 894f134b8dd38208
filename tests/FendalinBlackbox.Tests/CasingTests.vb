Imports Fendalin.Blackbox
Imports Xunit

Public Class CasingTests
    <Fact>
    Public Sub Weight_OfItselfOrAnother_WithPlates()
        ' Length and Height are 1000 mm, which gives 9.78 + 40.03 = 49.81 kg.
        Dim ocs As New Casing With {.CasingType = Casing.CasingTypes.casingOCS, .Length = 1000, .Height = 1000}
        ' 0.0000097836 x 1000^2 + 0.0400265961 x 1000.
        Assert.Equal(49.81, ocs.getWeight(), 2)
        ' Two plates of 0.85 x 0.85 m at 18 kg/m2.
        ocs.ConnectionPlates = Casing.eDuctconnections.dc50
        ' 2 x 0.7225 m2 x 18 = 26.01 kg.
        Assert.Equal(49.81 + 26.01, ocs.getWeight(), 2)
        Dim none As New Casing
        ' A casing with nothing set weighs 0; passing another casing weighs that one instead.
        Assert.Equal(0, none.getWeight())
        Assert.Equal(49.81 + 26.01, none.getWeight(ocs), 2)
    End Sub

    <Fact>
    Public Sub SmallestCasing_AndNaming()
        Dim c As New Casing
        Dim h, w, l As Integer
        ' The type is matched regardless of case.
        c.smallestPossibleCasing(450, "cs", Rotor.RotorDepth.d200, h, w, l)
        Assert.Equal((600, 600, 290), (h, w, l))
        c.smallestPossibleCasing(200, "CS", Rotor.RotorDepth.d200, h, w, l)
        ' A 200 mm rotor gets a 370 mm CS casing with depth 0.
        Assert.Equal((370, 370, 0), (h, w, l))
        c.smallestPossibleCasing(1200, "OCS", Rotor.RotorDepth.d100, h, w, l)
        Assert.Equal((1330, 1330, 240), (h, w, l))
        c.smallestPossibleCasing(3000, "OCS", Rotor.RotorDepth.d200, h, w, l)
        Assert.Equal((0, 0, 0), (h, w, l))
        ' An untyped casing names itself ""; a given casing is named with a " - " prefix.
        Assert.Equal("", c.typeString())
        Assert.Equal(" - CSD", c.typeString(New Casing With {.CasingType = Casing.CasingTypes.casingCSD}))
    End Sub
End Class
