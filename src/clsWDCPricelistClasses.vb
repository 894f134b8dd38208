''' <summary>
''' The length is a fixed constant, identical for every instance. Nothing here checks field contents
''' against it.
''' </summary>
Friend Class PricePlate
    Private Const pint_PlateLength As Short = 32

    Public pstr_Type As String
    Public pdbl_a, pdbl_b, pdbl_Bypass As Double

    ReadOnly Property PlateLength() As Short
        Get
            Return pint_PlateLength
        End Get
    End Property

End Class

''' <summary>
''' Same pattern as PricePlate, with a shorter fixed length.
''' </summary>
Friend Class PriceMotor
    Private Const pint_MotorLength As Short = 16

    Public pstr_Name As String
    Public pdbl_Price As Double

    ReadOnly Property MotorLength() As Short
        Get
            Return pint_MotorLength
        End Get
    End Property
End Class

Friend Class PriceRotor
    Private Const pint_RotorLength As Short = 32

    Public pstr_Material As String
    Public pint_MinDiameter As Integer
    Public pdbl_Price As Double

    ReadOnly Property RotorLength() As Short
        Get
            Return pint_RotorLength
        End Get
    End Property
End Class
