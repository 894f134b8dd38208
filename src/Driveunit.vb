''' <summary>
''' Describes one drive unit by three inputs, drive type, diameter and motor voltage, and derives
''' from them a specification record with name, control unit, price name, weight and electrical
''' ratings. Every read-only property and getWeight calls getDriveunit, which rebuilds the record
''' from the current inputs on each call. So set Drivetype, Diameter and the voltage first, and read
''' the results afterwards. getPrice and getBNPPrice pass the record's price name, or the diameter,
''' to the shared pCurrentList, and reopen its file only when a different file name is given.
''' typeString maps a drive type to a short suffix for display text.
''' </summary>
Public Class Driveunit

    ''' <summary>
    ''' Motor supply options; only the constant drive tables in getDriveunit read this value, while
    ''' the other drive types always report fixed 3x230 V ratings.
    ''' </summary>
    Public Enum eVoltage
        v1x230 = 1
        v3x230 = 2
        v3x400 = 3
    End Enum

    ''' <summary>
    ''' Drive families; each value has its own size table in getDriveunit, and driveNone yields an
    ''' empty record and zero prices.
    ''' </summary>
    Public Enum Drives
        driveNone = 0
        driveConst = 1
        driveMicroMax = 2
        driveMicroMaxMotor = 3
        driveVariMax = 4
    End Enum

    ''' <summary>
    ''' One specification row: Namn is returned by Description, Vikt by getWeight, and PriceName is
    ''' the key that getPrice passes to the price list.
    ''' </summary>
    Private Structure DU
        Public CU As String
        Public Namn As String
        Public PriceName As String
        Public Vikt As Double
        Public ConnVoltContr As String
        Public MotorVolt As String
        Public MotorCurrent As String
    End Structure

    ''' <summary>
    ''' With these defaults a new unit has no drive, so every text property is empty and getWeight
    ''' returns 0 until Drivetype is set.
    ''' </summary>
    Private udtDrivetype As Drives = Drives.driveNone
    Private udtMotorVoltage As eVoltage = eVoltage.v3x400
    ''' <summary>
    ''' Diameter is never validated; zero or negative values land in the smallest band of whichever
    ''' table applies.
    ''' </summary>
    Private iDiameter As Integer = 0

    Public ReadOnly Property ControlUnit() As String
        Get
            ' ControlUnit is empty for every constant drive size; only the MicroMax, MicroMaxMotor
            ' and VariMax rows name a controller.
            ControlUnit = Me.getDriveunit.CU
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Me.getDriveunit.Namn
        End Get
    End Property

    Public Property Diameter() As Integer
        Get
            Return Me.iDiameter
        End Get
        Set(ByVal Value As Integer)
            Me.iDiameter = Value
        End Set
    End Property

    Public Property Drivetype() As Drives
        Get
            Return Me.udtDrivetype
        End Get
        Set(ByVal Value As Drives)
            Me.udtDrivetype = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 for driveNone and for VariMax diameters above 3900, where the table has no row.
    ''' </summary>
    Public Function getWeight() As Double
        Return Me.getDriveunit.Vikt
    End Function

    Public ReadOnly Property ConnVoltageController() As String
        Get
            Return Me.getDriveunit.ConnVoltContr
        End Get
    End Property

    Public ReadOnly Property MotorVoltage() As String
        Get
            Return Me.getDriveunit.MotorVolt
        End Get
    End Property

    Public ReadOnly Property MotorCurrent() As String
        Get
            Return Me.getDriveunit.MotorCurrent
        End Get
    End Property

    ''' <summary>
    ''' Changing the voltage alters results only when Drivetype is driveConst.
    ''' </summary>
    Public Sub SetMotorVoltage(ByVal MotorVoltage As eVoltage)
        Me.udtMotorVoltage = MotorVoltage
    End Sub

    Friend Function GetMotorVoltage() As eVoltage
        Return Me.udtMotorVoltage
    End Function

    ''' <summary>
    ''' Builds the record fresh on every call with a nested Select Case. It branches first on drive
    ''' type, then on diameter bands tested in order so that the first matching Case wins, and for
    ''' constant drives also on motor voltage.
    ''' </summary>
    Private Function getDriveunit() As DU
        Dim udtDu As New DU

        With udtDU
            ' Starting from empty strings and zero means any branch that leaves a field
            ' unassigned, such as the 1x230 case of the AP71 constant drive, still returns empty
            ' text rather than Nothing.
            .Namn = ""
            .CU = ""
            .PriceName = ""
            .Vikt = 0
            .ConnVoltContr = ""
            .MotorVolt = ""
            .MotorCurrent = ""

            Select Case Me.udtDrivetype
                Case Drives.driveConst
                    Select Case Me.iDiameter
                        ' Bands are up to 1000, 1001-1199, 1200-1699, 1700-2649 and above 2649,
                        ' because each Case Is is reached only when the earlier ones failed.
                        Case Is <= 1000
                            .Namn = "SPG40, 0.04 kW"
                            .CU = ""
                            .PriceName = "SPG40"
                            .Vikt = 3.3
                            .ConnVoltContr = ""
                            ' Only the single-phase choice changes the price name, appending -1,
                            ' so getPrice looks up a different entry for that variant.
                            Select Case udtMotorVoltage
                                Case eVoltage.v1x230
                                    .MotorVolt = "1 x 220-240V / 50-60 Hz"
                                    .MotorCurrent = "0.36A"
                                    .PriceName = "SPG40-1"
                                Case eVoltage.v3x230
                                    .MotorVolt = "3 x 220-240V / 50-60 Hz"
                                    .MotorCurrent = "0.39A"
                                ' Case Else covers v3x400 and any undefined voltage value.
                                Case Else
                                    .MotorVolt = "3 x 380-420V / 50-60 Hz"
                                    .MotorCurrent = "0.21A"
                            End Select
                            ' For single-phase supply, smaller diameters override the SPG40 values
                            ' set above. Diameter 600 gives SPG25 with weight 1.8 and 0.26A,
                            ' diameter 400 gives SPG6, and diameter 900 keeps SPG40-1; MotorVolt
                            ' keeps the 1 x 220-240V text from the previous Select.
                            If Me.udtMotorVoltage = Driveunit.eVoltage.v1x230 Then
                                Select Case Me.iDiameter
                                    Case Is <= 499
                                        .Namn = "SPG6, 0.006 kW"
                                        .PriceName = "SPG6"
                                        .Vikt = 1.0
                                        .MotorCurrent = "0.07A"
                                    Case Is <= 799
                                        .Namn = "SPG25, 0.025 kW"
                                        .PriceName = "SPG25"
                                        .Vikt = 1.8
                                        .MotorCurrent = "0.26A"
                                End Select
                            End If

                        Case Is <= 1199
                            .Namn = "AP56t, 0.09 kW"
                            .CU = ""
                            .PriceName = "AP56"
                            .Vikt = 4.3
                            .ConnVoltContr = ""
                            Select Case udtMotorVoltage
                                Case eVoltage.v1x230
                                    ' The single-phase AP56 variant overrides the base weight, so
                                    ' 4.3 becomes 4.7.
                                    .Vikt = 4.7
                                    .MotorVolt = "1 x 220-240V / 50-60 Hz"
                                    .MotorCurrent = "0.9A"
                                    .PriceName = "AP56-1"
                                Case eVoltage.v3x230
                                    .MotorVolt = "3 x 220-240V / 50-60 Hz"
                                    .MotorCurrent = "0.74A"
                                Case Else
                                    .MotorVolt = "3 x 380-420V / 50-60 Hz"
                                    .MotorCurrent = "0.43A"
                            End Select
                        Case Is <= 1699
                            .Namn = "AP63t, 0.18 kW"
                            .CU = ""
                            .PriceName = "AP63"
                            .Vikt = 5.9
                            .ConnVoltContr = ""
                            Select Case udtMotorVoltage
                                Case eVoltage.v1x230
                                    .Vikt = 6.2
                                    .MotorVolt = "1 x 220-240V / 50-60 Hz"
                                    .MotorCurrent = "1.6A"
                                    .PriceName = "AP63-1"
                                Case eVoltage.v3x230
                                    .MotorVolt = "3 x 220-240V / 50-60 Hz"
                                    .MotorCurrent = "1.17A"
                                Case Else
                                    .MotorVolt = "3 x 380-420V / 50-60 Hz"
                                    .MotorCurrent = "0.68A"
                            End Select

                        Case Is <= 2649
                            .Namn = "AP71t, 0.37 kW"
                            .CU = ""
                            .PriceName = "AP71"
                            .Vikt = 7.9
                            ' This is the only constant-drive band that fills ConnVoltContr.
                            .ConnVoltContr = "1x230 V / 50/60 Hz"
                            Select Case udtMotorVoltage
                                ' Name, price name AP71 and weight stay set, while MotorVolt and
                                ' MotorCurrent keep the empty reset values.
                                Case eVoltage.v1x230
                                    '! Can not manage this xoltage
                                Case eVoltage.v3x230
                                    .MotorVolt = "3 x 220-240V/ 50-60 Hz"
                                    .MotorCurrent = "1.92A"
                                Case Else
                                    .MotorVolt = "3 x 380-420V / 50-60 Hz"
                                    .MotorCurrent = "1.11A"
                            End Select
                        Case Else
                            .Namn = "AP80t, 0.75 kW"
                            .CU = ""
                            .PriceName = "AP80"
                            .Vikt = 12.1
                            .ConnVoltContr = ""
                            ' This combined text survives only for v1x230, whose Case is empty;
                            ' MotorCurrent then stays empty.
                            .MotorVolt = "3x230V/3x400V / 50-60 Hz"
                            Select Case udtMotorVoltage
                                Case eVoltage.v1x230
                                Case eVoltage.v3x230
                                    .MotorVolt = "3 x 220-240V / 50-60 Hz"
                                    .MotorCurrent = "3.34A"
                                Case Else
                                    .MotorVolt = "3 x 380-420V / 50-60 Hz"
                                    .MotorCurrent = "1.93A"
                            End Select
                    End Select
                ' MicroMax ignores the motor voltage. Its bands are up to 1000, up to 1499, up to
                ' 2399, below 3550, and 3550 upward, so diameter 3549 gives AP71t with MicroMax
                ' 370 and 3550 gives AP80t with MicroMax 750.
                Case Drives.driveMicroMax
                    Select Case Me.iDiameter
                        Case Is <= 1000
                            .Namn = "SPG40t (3x230V), 0.04 kW"
                            .CU = "MicroMax 180"
                            .PriceName = "SPG40tMM"
                            .Vikt = 4.7
                            .ConnVoltContr = "1 x 220-240V / 50/60 Hz"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "0.39A"
                        Case Is <= 1499
                            .Namn = "AP56t, 0.09 kW"
                            .CU = "MicroMax 180"
                            .PriceName = "AP56tMM"
                            .Vikt = 5.7
                            .ConnVoltContr = "1 x 220-240V / 50/60 Hz"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "0.74A"
                        Case Is <= 2399
                            .Namn = "AP63t, 0.18 kW"
                            .CU = "MicroMax 180"
                            .PriceName = "AP63tMM"
                            .Vikt = 7.3
                            .ConnVoltContr = "1 x 220-240V / 50/60 Hz"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "1.17A"
                        Case Is < 3550
                            .Namn = "AP71t, 0.37 kW"
                            .CU = "MicroMax 370"
                            .PriceName = "AP71tMM"
                            .Vikt = 9.3
                            .ConnVoltContr = "1x230 V / 50/60 Hz"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "1.92A"
                        Case Else
                            .Namn = "AP80t, 0.75 kW"
                            .CU = "MicroMax 750"
                            .PriceName = "AP80tMM"
                            .Vikt = 14.0
                            .ConnVoltContr = "1x230 V / 50/60 Hz"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "3.34A"
                    End Select
                ' Uses the same bands and motors as driveMicroMax, but the price names drop the MM
                ' suffix and ConnVoltContr is a dash. Weights are lower for every size except
                ' AP80t, which stays at 14.0.
                Case Drives.driveMicroMaxMotor
                    Select Case Me.iDiameter
                        Case Is <= 1000
                            .Namn = "SPG40t (3x230V), 0.04 kW"
                            .CU = "MicroMax 180/MiniMax"
                            .PriceName = "SPG40t"
                            .Vikt = 3.3
                            .ConnVoltContr = "-"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "0.39A"
                        Case Is <= 1499
                            .Namn = "AP56t, 0.09 kW"
                            .CU = "MicroMax 180/MiniMax"
                            .PriceName = "AP56t"
                            .Vikt = 4.3
                            .ConnVoltContr = "-"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "0.74A"
                        Case Is <= 2399
                            .Namn = "AP63t, 0.18 kW"
                            .CU = "MicroMax 180/MiniMax"
                            .PriceName = "AP63t"
                            .Vikt = 5.9
                            .ConnVoltContr = "-"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "1.17A"
                        Case Is < 3550
                            .Namn = "AP71t, 0.37 kW"
                            .CU = "MicroMax 370/MiniMax"
                            .PriceName = "AP71t"
                            .Vikt = 7.9
                            .ConnVoltContr = "-"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "1.92A"
                        Case Else
                            .Namn = "AP80t, 0.75 kW"
                            .CU = "MicroMax 750"
                            .PriceName = "AP80t"
                            .Vikt = 14.0
                            .ConnVoltContr = "-"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "3.34A"
                    End Select

                ' VariMax bands are up to 1500, up to 2500 and up to 3900; for example, diameter
                ' 2000 gives Varimax50 with weight 5.2.
                Case Drives.driveVariMax
                    Select Case Me.iDiameter
                        Case Is <= 1500
                            .Namn = "Varimax25, 0.11 kw"
                            .CU = "VariMax25"
                            .PriceName = "Max25"
                            .Vikt = 3.7
                            .ConnVoltContr = "1x230V / 50/60 Hz"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "0.9A"
                        Case Is <= 2500
                            .Namn = "Varimax50, 0.24 kw"
                            .CU = "VariMax50"
                            .PriceName = "Max50"
                            .Vikt = 5.2
                            .ConnVoltContr = "1x230V / 50/60 Hz"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "1.9A"
                        Case Is <= 3900
                            .Namn = "Varimax100, 0.50 kw"
                            .CU = "VariMax100"
                            .PriceName = "Max100"
                            .Vikt = 11
                            .ConnVoltContr = "1x230V / 50/60 Hz"
                            .MotorVolt = "3x230 V"
                            .MotorCurrent = "2.2A"
                        ' Above 3900 the error text appears in both Description and ControlUnit,
                        ' while PriceName stays empty and the weight is 0.
                        Case Else
                            .Namn = "[ERROR N/A!]"
                            .CU = "[ERROR N/A!]"
                            .PriceName = ""
                            .Vikt = 0
                            .ConnVoltContr = ""
                            .MotorVolt = ""
                            .MotorCurrent = ""
                    End Select
                ' Repeats the reset values; an undefined Drivetype value matches no Case and keeps
                ' them as well.
                Case Drives.driveNone
                    .Namn = ""
                    .CU = ""
                    .PriceName = ""
                    .Vikt = 0
                    .ConnVoltContr = ""
                    .MotorVolt = ""
                    .MotorCurrent = ""
            End Select
        End With

        getDriveunit = udtDu
    End Function

    ''' <summary>
    ''' Returns 0 for driveNone without touching the price list, -1 when the requested file cannot
    ''' be opened, and otherwise the price found under the current record's PriceName.
    ''' </summary>
    Public Function getPrice(ByVal FileName As String) As Double
        If Me.udtDrivetype = Drives.driveNone Then
            Return 0
        Else
            ' pCurrentList is shared, so openFile runs only when a different name is passed;
            ' repeated calls with the same name skip it.
            If pCurrentList.FileName <> FileName Then
                ' open new file if not the same as before!
                If Not pCurrentList.openFile(FileName, True) Then
                    Return -1
                End If
            End If
            Return pCurrentList.getMotorPrice(Me.getDriveunit.PriceName)
        End If
    End Function

    ''' <summary>
    ''' Follows the same 0 and -1 rules as getPrice but looks up by diameter alone, so voltage and
    ''' drive family do not change the result once a drive is chosen.
    ''' </summary>
    Public Function getBNPPrice(ByVal FileName As String) As Double
        If Me.udtDrivetype = Drives.driveNone Then
            Return 0
        Else
            If pCurrentList.FileName <> FileName Then
                ' open new file if not the same as before!
                If Not pCurrentList.openFile(FileName, True) Then
                    Return -1
                End If
            End If
            Return pCurrentList.getBNPPrice(Me.iDiameter)
        End If
    End Function

    ''' <summary>
    ''' Maps constant and MicroMaxMotor drives to " - K", MicroMax and VariMax to " - V", and
    ''' driveNone to an empty string.
    ''' </summary>
    Friend Overloads Function typeString(Optional ByVal D As Driveunit = Nothing) As String
        ' Omitting D classifies this instance, so the same method also serves for other units
        ' passed in.
        If D Is Nothing Then D = Me

        Select Case D.Drivetype
            Case Drives.driveConst, Drives.driveMicroMaxMotor
                typeString = " - K"
            Case Drives.driveMicroMax, Drives.driveVariMax
                typeString = " - V"
            Case Else
                typeString = ""
        End Select
    End Function
End Class
