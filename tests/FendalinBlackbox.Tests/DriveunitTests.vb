Imports Fendalin.Blackbox
Imports Xunit

Public Class DriveunitTests
    <Fact>
    Public Sub ConstantDrive_ByDiameterAndVoltage()
        ' A constant drive for 1100 mm takes the AP56t motor and no control unit, wired
        ' three-phase by default.
        Dim d As New Driveunit With {.Drivetype = Driveunit.Drives.driveConst, .Diameter = 1100}
        Assert.Equal("AP56t, 0.09 kW", d.Description)
        Assert.Equal("", d.ControlUnit)
        Assert.Equal("3 x 380-420V / 50-60 Hz", d.MotorVoltage)
        Assert.Equal("0.43A", d.MotorCurrent)
        Assert.Equal(4.3, d.getWeight())
        ' Single-phase 230 V raises the motor current to 0.9 A and the weight from 4.3 to 4.7 kg.
        d.SetMotorVoltage(Driveunit.eVoltage.v1x230)
        Assert.Equal("1 x 220-240V / 50-60 Hz", d.MotorVoltage)
        Assert.Equal("0.9A", d.MotorCurrent)
        Assert.Equal(4.7, d.getWeight())
        ' The motor follows Diameter at once; 450 mm takes the SPG6.
        d.Diameter = 450
        Assert.Equal("SPG6, 0.006 kW", d.Description)
    End Sub

    <Fact>
    Public Sub ControlledDrives_AndNone()
        ' At 3000 mm the MicroMax 370 controller is fed single-phase while its motor runs on
        ' three-phase 230 V.
        Dim d As New Driveunit With {.Drivetype = Driveunit.Drives.driveMicroMax, .Diameter = 3000}
        Assert.Equal("MicroMax 370", d.ControlUnit)
        Assert.Equal("1x230 V / 50/60 Hz", d.ConnVoltageController)
        Assert.Equal("3x230 V", d.MotorVoltage)
        d.Drivetype = Driveunit.Drives.driveVariMax
        Assert.Equal("VariMax100", d.ControlUnit)
        Assert.Equal("1x230V / 50/60 Hz", d.ConnVoltageController)
        Assert.Equal(11, d.getWeight())
        ' 4000 mm is beyond every listed size, so the texts show the error marker and the weight
        ' is 0.
        d.Diameter = 4000
        Assert.Equal("[ERROR N/A!]", d.Description)
        Assert.Equal("[ERROR N/A!]", d.ControlUnit)
        Assert.Equal(0, d.getWeight())
        ' With no drive, every text is empty and the weight is 0.
        d.Drivetype = Driveunit.Drives.driveNone
        Assert.Equal("", d.Description)
        Assert.Equal("", d.MotorCurrent)
        Assert.Equal(0, d.getWeight())
    End Sub
End Class
