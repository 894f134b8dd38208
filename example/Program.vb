Imports Fendalin.Blackbox

' Selects one rotor with its casing and drive unit. Given a price list as the first argument,
' it prices them from that list too.
Module Program
    Sub Main(args As String())
        Dim rotor As New Rotor
        ' The arguments are rotor type, 12, diameter 1400 mm, 2.0 and depth 200. Per the tests,
        ' 2.0 names well N and 1.7 names well L. A type that is not defined, or a diameter outside
        ' 100 to 6000 mm, raises an exception.
        rotor.setRotorData("OT", 12, 1400, 2.0, 200)
        ' This calculates with the rotor data above; calling setFlowData first gives the same
        ' results. The return code is 0 when normal, -1 below the usable face velocity, and 3 or 2
        ' above 250 or 300 Pa for winded rotors. Here the supply temperature is -10 + 0.748 x (21
        ' - (-10)) = 13.2 °C.
        Dim code As Integer = rotor.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0)
        Console.WriteLine("{0} (return code {1})", rotor.typeString(), code)
        Console.WriteLine("Supply air: {0:F1} °C, {1:F1} % RH", rotor.TemperatureSupply, rotor.HumidityRelativeSupply)
        Console.WriteLine("Efficiency: temperature {0:P1}, humidity {1:P1}", rotor.EfficiencyTemperatureSupply, rotor.EfficiencyHumiditySupply)
        Console.WriteLine("Supply pressure drop: {0:F0} Pa, energy class {1}", rotor.PressuredropSupply, rotor.EnergyEfficiencyClass)
        Console.WriteLine("Rotor weight: {0:F1} kg", rotor.getWeight())

        Dim suggested As String = ""
        Dim suggester As New Rotor
        suggester.setFlowData(1.5, -10, 80, 1.5, 21, 30, 101325, 0)
        ' SuggestRotor needs only flow data and writes semicolon-separated names, the first kept
        ' well N size meeting 0.75 starred. This call gives "OT-N-W-1500;*OT-N-W-1450;...".
        suggester.SuggestRotor("OT", 12, "CS", 1700, 0.75, 150, suggested)
        Console.WriteLine("Suggested for a CS casing up to 1700 mm: {0}", suggested)

        Dim casing As New Casing With {.CasingType = Casing.CasingTypes.casingCS, .Diameter = 1400}
        Dim h, w, l As Integer
        ' If no casing fits, all three outputs come back 0, for example a 3000 mm rotor in OCS.
        casing.smallestPossibleCasing(1400, "CS", Rotor.RotorDepth.d200, h, w, l)
        casing.Height = h
        casing.Length = w
        casing.Depth = l
        Console.WriteLine("Smallest casing{0}: {1} x {2} x {3} mm, {4:F1} kg", casing.typeString(), h, w, l, casing.getWeight())

        Dim drive As New Driveunit With {.Drivetype = Driveunit.Drives.driveConst, .Diameter = 1400}
        Console.WriteLine("Drive unit: {0}, {1:F1} kg", drive.Description, drive.getWeight())

        ' Each getPrice returns -1 for a missing, unreadable or too old list, or a size or key not
        ' in it.
        If args.Length > 0 Then
            Dim accessory As New Accessory With {.RotorDiameter = 1400, .CoverPlates = True}
            Console.WriteLine("Prices from {0}: rotor {1}, casing {2}, drive unit {3}, accessories {4}", args(0),
                              rotor.getPrice(args(0)), casing.getPrice(args(0)), drive.getPrice(args(0)), accessory.getPrice(args(0)))
        End If
    End Sub
End Module
