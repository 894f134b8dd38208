''' <summary>
''' Holds the record types of a price list: a header plus plate, motor, rotor, casing and BNP
''' entries. Each type exposes public fields for the reading code to fill. Each one also pairs those
''' fields with a private constant record length, exposed through a read-only property, so callers
''' can step through fixed-size records without being able to change the size. The header's paired
''' Start and Length integers give the start and length of each section: rotors, motors, BNP,
''' casings, accessories, plates and signatures.
''' </summary>
Friend Class PricePlate
    Private Const pint_PlateLength As Short = 32

    Public pstr_Type As String
    ''' <summary>
    ''' The As Double applies to all three names, so a, b and Bypass are all Double.
    ''' </summary>
    Public pdbl_a, pdbl_b, pdbl_Bypass As Double

    ReadOnly Property PlateLength() As Short
        Get
            Return pint_PlateLength
        End Get
    End Property

End Class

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

''' <summary>
''' The price list header as openFile reads it. Its last field, the default remarks, ends at
''' position 2090.
''' </summary>
Friend Class PriceHeader
    ''' <summary>
    ''' HeaderLength returns this value, and the summary above ties it to where the default remarks
    ''' field ends, so the two must change together.
    ''' </summary>
    Private Const pint_HeaderLength As Short = 2090

    Public pstr_Magic, pstr_DateTime, pstr_Creator, pstr_Currenci, pstr_CurrencySign As String
    Public pstr_ClientNumber, pstr_ClientName, pstr_ClientAtt, pstr_ClientFax As String
    Public pstr_Trademark, pstr_TrademarkInfo As String
    Public pstr_WinAddr, pstr_WinEmail, pstr_WinPhone, pstr_WinFax As String
    Public pstr_QuoteCompany, pstr_QuoteAddr1, pstr_QuoteAddr2, pstr_QuotePhone, pstr_QuoteFax, pstr_QuoteVAT As String
    Public pstr_QuoteDeliveryTerms, pstr_QuoteDeliveryTime, pstr_QuotePaymentConditions As String
    Public pstr_QuoteWarrantyTime, pstr_QuoteValidityTime, pstr_QuoteOtherTerms As String
    Public pstr_QuoteDefaultRemarks, pstr_QuoteNames As String
    Public pint_PricelistID As Integer
    ''' <summary>
    ''' Each section gets a Start and a Length pair, and the pairs on this line and the next three
    ''' cover seven sections.
    ''' </summary>
    Public pint_StartRotors, pint_LengthRotors, pint_StartMotors, pint_LengthMotors As Integer
    Public pint_StartBNP, pint_LengthBNP, pint_StartCasings, pint_LengthCasings As Integer
    Public pint_StartAccessories, pint_LengthAccessories, pint_StartPlates, pint_LengthPlates As Integer
    Public pint_StartSignatures, pint_LengthSignatures As Integer
    ''' <summary>
    ''' These six values are Short, unlike the Integer section pairs above.
    ''' </summary>
    Public pint_CurrencySignPos, pint_QuoteLogo, pint_QuoteUsage, pint_Variant, pint_ActivatedModules, pint_XL As Short

    ReadOnly Property HeaderLength() As Short
        Get
            Return pint_HeaderLength
        End Get
    End Property
End Class

''' <summary>
''' Type 4 characters, side 6 and price 6.
''' </summary>
Friend Class PriceCasing
    ''' <summary>
    ''' This matches the summary's layout, since 4 type characters plus 6 side plus 6 price gives 4
    ''' + 6 + 6 = 16.
    ''' </summary>
    Private Const pint_CasingLength As Short = 16

    Public pstr_Type As String
    Public pint_Side As Integer
    Public pdbl_Price As Double

    ReadOnly Property CasingLength() As Short
        Get
            Return pint_CasingLength
        End Get
    End Property
End Class

''' <summary>
''' Minimum diameter 6 characters and price 6.
''' </summary>
Friend Class PriceBNP
    ''' <summary>
    ''' 6 diameter characters plus 6 price characters gives 12.
    ''' </summary>
    Private Const pint_BNPLength As Short = 12

    Public pint_MinDiameter As Integer
    Public pdbl_Price As Double

    ReadOnly Property BNPLength() As Short
        Get
            Return pint_BNPLength
        End Get
    End Property
End Class
