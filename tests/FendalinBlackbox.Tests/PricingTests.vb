Imports System.IO
Imports Fendalin.Blackbox
Imports Xunit

Public Class PricingTests
    ''' <summary>
    ''' Builds a list dated on the given day. The WH-L records hold factors (1.2, 1.4) rather than
    ''' prices, and only CovPla, Drainage, DuctC50, Horis-Ca, Horis-W and Insul50 accessories are
    ''' present.
    ''' </summary>
    Private Shared Function WriteList(ByVal dated As Date) As String
        Return PriceListFile.Write(dated,
            {RotorRecord("OE-W-2", 500, 4000), RotorRecord("OE-W-2", 1000, 5000), RotorRecord("OE-W-2", 2000, 7000), RotorRecord("WH-L", 1000, 1.2), RotorRecord("WH-L", 2000, 1.4)},
            {MotorRecord("AP56", 1500), MotorRecord("AP63", 1800)},
            {BNPRecord(1000, 400), BNPRecord(2000, 600)},
            {CasingRecord("CS", 1000, 2000), CasingRecord("CS", 1500, 3000), CasingRecord("CS-4", 1000, 2500)},
            {AccessoryRecord("CovPla", 1000, 100), AccessoryRecord("CovPla", 2000, 200),
             AccessoryRecord("Drainage", 1000, 50), AccessoryRecord("Drainage", 2000, 80),
             AccessoryRecord("DuctC50", 1000, 300), AccessoryRecord("DuctC50", 2000, 500),
             AccessoryRecord("Horis-Ca", 1000, 150), AccessoryRecord("Horis-W", 1000, 300),
             AccessoryRecord("Insul50", 1000, 600), AccessoryRecord("Insul50", 2000, 1000)})
    End Function

    Private Shared ReadOnly Good As String = WriteList(Date.Today.AddMonths(-1))

    <Fact>
    Public Sub Rotor_IsInterpolated_WithWellFactorAndHorizontalExtra()
        Dim r As New Rotor
        r.setRotorData("OE", 10, 1500, 2.0, 200)
        ' 1500 mm lies midway between OE-W-2 at 1000 (5000) and 2000 (7000), giving 6000.
        Assert.Equal(6000, r.getPrice(Good), 6)
        ' OE-L-W-2-H: factor WH-L 1.3 times 6000, plus Horis-W 300.
        r.setRotorData("OE", 10, 1500, 1.7, 200, Rotor.RotorStyle.Winded, Rotor.RotorFoil.f70, True)
        ' WH-L at 1500 interpolates to 1.3; 1.3 x 6000 = 7800 plus 300.
        Assert.Equal(8100, r.getPrice(Good), 6)
        ' The list has no Horis-W below 1000 mm, so there is no price.
        r.setRotorData("OE", 10, 800, 2.0, 200, Rotor.RotorStyle.Winded, Rotor.RotorFoil.f70, True)
        Assert.Equal(-1, r.getPrice(Good))
    End Sub

    <Fact>
    Public Sub Casing_IsInterpolatedBySide_WithHorizontalExtraAndDepthProduct()
        ' 2400 is the CS line (2000 at 1000, 3000 at 1500) at side 1200, midway between length
        ' 1100 and height 1300.
        Dim c As New Casing With {.CasingType = Casing.CasingTypes.casingCS, .Length = 1100, .Height = 1300, .Diameter = 1000}
        Assert.Equal(2400, c.getPrice(Good), 6)
        c.HorizontalInstallation = True
        ' Horis-Ca adds 150 at diameter 1000.
        Assert.Equal(2550, c.getPrice(Good), 6)
        ' No Horis-Ca below 1000 mm: no price.
        c.Diameter = 500
        Assert.Equal(-1, c.getPrice(Good))
        c.HorizontalInstallation = False
        c.Depth = 340
        c.Length = 1000
        c.Height = 1000
        ' With depth 340 the price is CS-4's 2500 at side 1000, not CS's 2000.
        Assert.Equal(2500, c.getPrice(Good), 6)
    End Sub

    <Fact>
    Public Sub Accessory_SumsTheSelectedOptions()
        ' Drainage takes the 1000 mm record's 50. CovPla, Insul50 and DuctC50 interpolate at 1500
        ' to 150, 800 and 400.
        Dim a As New Accessory With {.RotorDiameter = 1500, .CoverPlates = True, .Drainage = True,
            .Insulation = Casing.Insulation.i50, .Ductconnections = Casing.eDuctconnections.dc50}
        ' Linear 150 + step 50 + linear 800 + linear 400.
        Assert.Equal(1400, a.getPrice(Good), 6)
    End Sub

    <Fact>
    Public Sub Driveunit_MotorAndBNPPrices()
        Dim d As New Driveunit With {.Drivetype = Driveunit.Drives.driveConst, .Diameter = 1100}
        ' The constant drive at 1100 mm prices as AP56 (1500). Its BNP interpolates to 400 + 0.1 x
        ' 200 = 420.
        Assert.Equal(1500, d.getPrice(Good), 6)
        Assert.Equal(420, d.getBNPPrice(Good), 6)
    End Sub

    <Fact>
    Public Sub StepPricing_TakesTheLastRecordAtOrBelow_LinearInterpolates()
        ' 1999 still steps down to the 1000 mm Drainage record.
        Assert.Equal(50, New Accessory With {.RotorDiameter = 1999, .Drainage = True}.getPrice(Good), 6)
        ' 100 + (999 / 1000) x 100 = 199.9.
        Assert.Equal(199.9, New Accessory With {.RotorDiameter = 1999, .CoverPlates = True}.getPrice(Good), 6)
    End Sub

    <Fact>
    Public Sub MissingKeyOrSize_PricesMinusOne()
        Dim r As New Rotor
        ' The list has no sectorized rotor record, no OCL casing, no VariMax motor, and no BNP
        ' below 1000 mm.
        r.setRotorData("OE", 10, 1500, 2.0, 200, Rotor.RotorStyle.Sectorized)
        Assert.Equal(-1, r.getPrice(Good))
        Assert.Equal(-1, New Casing With {.CasingType = Casing.CasingTypes.casingOCL, .Length = 1200, .Height = 1200}.getPrice(Good))
        Assert.Equal(-1, New Driveunit With {.Drivetype = Driveunit.Drives.driveVariMax, .Diameter = 1000}.getPrice(Good))
        Assert.Equal(-1, New Driveunit With {.Drivetype = Driveunit.Drives.driveConst, .Diameter = 500}.getBNPPrice(Good))
        ' One option missing from the list spoils the whole sum.
        Assert.Equal(-1, New Accessory With {.RotorDiameter = 1500, .CoverPlates = True, .EClean16 = True}.getPrice(Good))
    End Sub

    <Fact>
    Public Sub NothingSelected_PricesZero_AndAnUnsetRotorMinusOne()
        ' Unselected parts cost 0, but a rotor without data is -1.
        Assert.Equal(0, New Casing().getPrice(Good))
        Assert.Equal(0, New Driveunit().getPrice(Good))
        Assert.Equal(0, New Driveunit().getBNPPrice(Good))
        Assert.Equal(0, New Accessory With {.RotorDiameter = 1500}.getPrice(Good))
        Assert.Equal(-1, New Rotor().getPrice(Good))
    End Sub

    <Fact>
    Public Sub UnusableList_PricesMinusOne_ThenAGoodListPricesAgain()
        Dim notAList As String = Path.GetTempFileName()
        File.WriteAllText(notAList, "This is not a price list.")
        Dim r As New Rotor
        r.setRotorData("OE", 10, 1500, 2.0, 200)
        Dim c As New Casing With {.CasingType = Casing.CasingTypes.casingCS, .Length = 1100, .Height = 1300}
        Dim d As New Driveunit With {.Drivetype = Driveunit.Drives.driveConst, .Diameter = 1100}
        Dim a As New Accessory With {.RotorDiameter = 1500, .Drainage = True}

        ' After each bad list, the good one still prices at 6000, so a failed read does not spoil
        ' later lookups.
        Assert.Equal(6000, r.getPrice(Good), 6)
        For Each bad In {WriteList(Date.Today.AddMonths(-13)), notAList, Path.Combine(Path.GetTempPath(), "no-such-price-list")}
            Assert.Equal(-1, r.getPrice(bad))
            Assert.Equal(-1, c.getPrice(bad))
            Assert.Equal(-1, d.getPrice(bad))
            Assert.Equal(-1, d.getBNPPrice(bad))
            Assert.Equal(-1, a.getPrice(bad))
            Assert.Equal(6000, r.getPrice(Good), 6)
        Next
    End Sub
End Class
