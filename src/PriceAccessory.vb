''' <summary>
''' Holds an accessory's name, minimum diameter and price as public fields, and exposes a fixed
''' length of 20 through a read-only property.
''' </summary>
Class PriceAccessory
    Const pint_AccessoryLength As Short = 20

    Public pstr_Name As String
    Public pint_MinDiameter As Integer
    Public pdbl_Price As Double

    ReadOnly Property AccessoryLength() As Short
        Get
            AccessoryLength = pint_AccessoryLength
        End Get
    End Property
End Class
