Option Strict On
Option Explicit On

Imports VB = Microsoft.VisualBasic

''' <summary>
''' Holds one decoded price list and reads fixed-width records straight from its text by position.
''' An empty pstr_Filename means nothing is loaded, and every getter checks it first. The sections
''' lie in this order: rotors, motors, BNP, casings, accessories, plates, signatures. Each section
''' ends where the next one starts.
''' </summary>
Friend Class PriceList

    'Constants #############################################
    Const MAGIC As String = "A5B3"
    Const Validity As Short = 12
    Const vbChecked As Integer = 1
    Const vbUnchecked As Integer = 0

    'Variables #############################################
    Private pstr_Filename As String
    Private ptyp_Header As New PriceHeader
    Private pint_Filelength As Integer
    Private pstr_Contents As String
    ''' <summary>
    ''' In this class these instances are used only to read record lengths in openFile.
    ''' </summary>
    Private sPriceAccessory As New PriceAccessory
    Private sPriceCasing As New PriceCasing
    Private sPriceMotor As New PriceMotor
    Private sPricePlate As New PricePlate
    Private sPriceRotor As New PriceRotor
    Private sPriceBNP As New PriceBNP

#Region "Get price list Validity Date"
    Function getValidDate() As String

        On Error GoTo Whoops
        Dim strTmpRet As String
        Dim intTemp As Integer


        ' If the ID and every section length are zero and the client name ends in "Null
        ' pricelist", the valid date is today. The check in openFile therefore never rejects such
        ' a list.
        If ptyp_Header.pint_PricelistID = 0 And ptyp_Header.pint_LengthRotors = 0 And
            ptyp_Header.pint_LengthMotors = 0 And ptyp_Header.pint_LengthBNP = 0 And
            ptyp_Header.pint_LengthCasings = 0 And ptyp_Header.pint_LengthAccessories = 0 And
            ptyp_Header.pint_LengthPlates = 0 And VB.Right(ptyp_Header.pstr_ClientName, 14) = "Null pricelist" Then

            strTmpRet = Now().ToString("yyyy-MM-dd")

        Else

            strTmpRet = VB.Left(ptyp_Header.pstr_DateTime, 10)

            ' Mid assignment overwrites text in place, so the date must begin in yyyy-MM-dd form
            ' and the month must stay two characters. Adding Validity can push the month past 12,
            ' for example 05 becomes 17.
            Mid(strTmpRet, 6, 2) = exLen(CStr(Val(Mid(strTmpRet, 6, 2)) + Validity), 2, Sida.Vanster, "0"c)

            ' Each pass adds one to the year and takes 12 off the month, so 17 becomes 05 of the
            ' next year. A month of exactly 12 is not above Validity and stays, so any month from
            ' 01 to 12 needs at most one pass.
            Do While CDbl(Mid(strTmpRet, 6, 2)) > Validity
                Mid(strTmpRet, 1, 4) = CStr(Val(Mid(strTmpRet, 1, 4)) + 1)
                intTemp = CInt(Mid(strTmpRet, 6, 2)) - Validity
                Mid(strTmpRet, 6, 2) = If(intTemp < 10, "0", "") & intTemp
            Loop '##EndOfsIntLoop

        End If '##EndOfsSecIf


        getValidDate = strTmpRet
        On Error GoTo 0
        Exit Function

Whoops:

        ' This error ends the call silently and returns Nothing.
        If Err.Number = ErrorFileNotOpened Then
            Exit Function
        End If '##EndOfsSecIf

        traceErr("get pricelist Valid Date", VB.Err)

    End Function
#End Region


    ReadOnly Property FileName() As String
        Get
            'Get the name of the current datafile

            FileName = pstr_Filename

        End Get
    End Property


    Function getAccessory(ByVal PostNo As Integer) As PriceAccessory
        'Returns one subrecord with price data for accessories.
        'Returns an empty record if no datafile is loaded

        Dim intIndex As Integer
        Dim objPriceAccessory As New PriceAccessory

        If pstr_Filename = "" Then
            getAccessory = objPriceAccessory
            Exit Function
        End If '##EndOfsSecIf

        ' PostNo counts from 0. The area is bounded by the start of the plates section, not by
        ' pint_LengthAccessories.
        intIndex = ptyp_Header.pint_StartAccessories + (PostNo * objPriceAccessory.AccessoryLength)

        '# Check that the output position is inside the Accessories area
        If (intIndex >= ptyp_Header.pint_StartPlates) Or (intIndex < ptyp_Header.pint_StartAccessories) Then
            ' ErrorInvalidIndex marks the end of the section. Every price search catches it and
            ' jumps to its fallback label, so a scan needs no record count.
            ThrowError(ErrorInvalidIndex)
        End If '##EndOfsSecIf

        objPriceAccessory.pstr_Name = Trim(Mid(pstr_Contents, intIndex + 0, 8))
        objPriceAccessory.pint_MinDiameter = ReadInteger(Mid(pstr_Contents, intIndex + 8, 6))
        objPriceAccessory.pdbl_Price = ReadFloat(Mid(pstr_Contents, intIndex + 14, 6))

        getAccessory = objPriceAccessory

    End Function


    ''' <summary>
    ''' Records must be sorted by name and then by ascending minimum diameter. The result is the
    ''' price of the last record for Name whose minimum diameter is not above RotorDiameter, a step
    ''' price. It is -1 if there is none.
    ''' </summary>
    Private Function getAccessoryPriceNonLinear(ByVal Name As String, ByVal RotorDiameter As Integer) As Double
        'Find the accessory with the name in the parameter Name for the specified Diameter.
        'Outdiameters smaller that the diameter given return the last price found.


        Dim intCounter As Integer
        Dim objAccessory As New PriceAccessory
        Dim objLastAccessory As New PriceAccessory


        If pstr_Filename = "" Then
            getAccessoryPriceNonLinear = -1
            Exit Function
        End If '##EndOfsSecIf

        objLastAccessory.pdbl_Price = -1

        Name = UCase(Name)

        Do While True

            On Error GoTo Whoops
            objAccessory = Me.getAccessory(intCounter)
            On Error GoTo 0

            ' Sorted order lets the scan stop at the first name past the one wanted.
            If UCase(objAccessory.pstr_Name) > Name Then Exit Do

            If UCase(objAccessory.pstr_Name) = Name Then

                If objAccessory.pint_MinDiameter > RotorDiameter Then Exit Do
                objLastAccessory = objAccessory

            End If '##EndOfsSecIf

            intCounter = intCounter + 1

        Loop '##EndOfsIntLoop

StopLooking:
        getAccessoryPriceNonLinear = objLastAccessory.pdbl_Price

        Exit Function

Whoops:

        If Err.Number = ErrorInvalidIndex Then
            Resume StopLooking
        End If '##EndOfsSecIf

        traceErr("calculate price", VB.Err)

    End Function


    ''' <summary>
    ''' An exact diameter returns its price. Between two records the price is interpolated, for
    ''' example 1000 at 200 and 1200 at 260 give 1100 at 230. Above the last record the last price
    ''' is used. Below the first record -1 is returned.
    ''' </summary>
    Private Function getAccessoryPriceLinear(ByVal Name As String, ByVal RotorDiameter As Integer) As Double
        'Find the accessory with the specified Name, the next bigger diameter and calculate the
        'actual price from that data. Will fail if only one price is known for the given Name,
        'specifying that the price different Outdiameters follows a differential curve or if  RotorDiameter
        'is smaller than the Outdiameter of all prices for that Name stored. A Outdiameter of 0 and a price
        '<> -1 indicates that the rotorDiameter specified is acceptable. -1 indicates that the Outdiameter
        'requested isn't available or found.

        Dim intCounter As Integer
        Dim objAccessory As New PriceAccessory
        Dim objLastAccessory As New PriceAccessory

        If pstr_Filename = "" Then
            getAccessoryPriceLinear = -1
            Exit Function
        End If '##EndOfsSecIf

        objLastAccessory.pdbl_Price = -1

        Name = UCase(Name)

        Do While True

            On Error GoTo Whoops
            objAccessory = Me.getAccessory(intCounter)
            On Error GoTo 0

            If UCase(objAccessory.pstr_Name) > Name Then Exit Do

            If UCase(objAccessory.pstr_Name) = Name Then

                If objAccessory.pint_MinDiameter = RotorDiameter Then Return objAccessory.pdbl_Price
                If objAccessory.pint_MinDiameter > RotorDiameter Then Exit Do
                objLastAccessory = objAccessory

            End If '##EndOfsSecIf

            intCounter = intCounter + 1

        Loop '##EndOfsIntLoop

StopLooking:

        On Error GoTo NoObject
        ' If the scan stopped on another name or at the end of the section, this test fails and
        ' the fallback below applies.
        If UCase(objAccessory.pstr_Name) = Name And UCase(objLastAccessory.pstr_Name) = Name And objAccessory.pint_MinDiameter <> objLastAccessory.pint_MinDiameter Then

            getAccessoryPriceLinear = objLastAccessory.pdbl_Price + ((objAccessory.pdbl_Price - objLastAccessory.pdbl_Price) / (objAccessory.pint_MinDiameter - objLastAccessory.pint_MinDiameter) * (RotorDiameter - objLastAccessory.pint_MinDiameter))

        Else

            If UCase(objLastAccessory.pstr_Name) = Name Then

                ' A minimum diameter of 0 gives -1 rather than the stored price.
                If objLastAccessory.pint_MinDiameter > 0 Then

                    getAccessoryPriceLinear = objLastAccessory.pdbl_Price

                Else

                    getAccessoryPriceLinear = -1

                End If '##EndOfsSecIf

            Else

                getAccessoryPriceLinear = -1

            End If '##EndOfsSecIf

        End If '##EndOfsSecIf

        On Error GoTo 0
        Exit Function

Whoops:

        If Err.Number = ErrorInvalidIndex Then
            Resume StopLooking
        End If '##EndOfsSecIf

        traceErr("calculate price", VB.Err)

NoObject:

        ' Error 91 from the comparisons above also ends in -1.
        If Err.Number = 91 Then

            getAccessoryPriceLinear = -1
            Exit Function

        End If '##EndOfsSecIf

    End Function


    Function getAccessoryPrice(ByVal Name As String, ByVal RotorDiameter As Integer, Optional ByVal LinearPricing As Boolean = False) As Double
        'Locate the Price for the Accessory given in Name

        If LinearPricing Then

            getAccessoryPrice = getAccessoryPriceLinear(Name, RotorDiameter)

        Else

            getAccessoryPrice = getAccessoryPriceNonLinear(Name, RotorDiameter)

        End If '##EndOfsSecIf

    End Function


    Function getCasing(ByVal PostNo As Integer) As PriceCasing
        'Returns one subrecord with price data for Casings.
        'Returns an empty record if no datafile is loaded

        Dim intIndex As Integer
        Dim objCasing As New PriceCasing

        If pstr_Filename = "" Then
            getCasing = objCasing
            Exit Function
        End If '##EndOfsSecIf

        intIndex = ptyp_Header.pint_StartCasings + (PostNo * objCasing.CasingLength)

        '# Check that the output position is inside the Casings area
        If intIndex >= ptyp_Header.pint_StartAccessories Or intIndex < ptyp_Header.pint_StartCasings Then
            ThrowError(ErrorInvalidIndex)
        End If '##EndOfsSecIf


        objCasing.pstr_Type = Trim(Mid(pstr_Contents, intIndex + 0, 4))
        objCasing.pint_Side = ReadInteger(Mid(pstr_Contents, intIndex + 4, 6))
        objCasing.pdbl_Price = ReadFloat(Mid(pstr_Contents, intIndex + 10, 6))

        getCasing = objCasing

    End Function


    ''' <summary>
    ''' TypeCode is split on "-". Token 0 is the type, and with at least four tokens, token 1 is
    ''' added to the type, token 2 sets the style and token 3 gives the orientation. With fewer
    ''' tokens only token 0 is used.
    ''' </summary>
    Function getCasingPrice(ByVal TypeCode As String, ByVal Width As Integer, ByVal Height As Integer, Optional ByVal Diameter As Integer = 0) As Double
        'Find the Rotor Casing with the size given and return the price found
        'If the size given does not exist in the price list, attempt to interpolate a price from the two nearest fit

        Dim blnIsHorisontal As Boolean
        Dim curHorisExtra As Double
        Dim intCounter As Integer
        Dim intSide As Integer
        Dim objCasing As New PriceCasing
        Dim objLastCasing As New PriceCasing


        If pstr_Filename = "" Or TypeCode = "" Then
            getCasingPrice = -1
            Exit Function
        End If '##EndOfsSecIf

        Dim arrTmpTokens() As String = Split(TypeCode, "-")
        Dim strTypeCode As String = UCase(arrTmpTokens(0))
        Dim enuRotorStyle As Rotor.RotorStyle
        Dim strMaterial As String

        ' Do some magic to find the correct casing
        curHorisExtra = 0
        If UBound(arrTmpTokens) >= 3 Then

            ' Split the materialcode to find the basematerial and parts in the casing code
            strMaterial = arrTmpTokens(1)
            If strMaterial <> "" Then
                strTypeCode = strTypeCode & "-" & strMaterial
            End If '##EndOfsSecIf

            ' "S" maps to Sectorized, and any other text maps to Winded.
            enuRotorStyle = If(UCase(arrTmpTokens(2)) = "S", Rotor.RotorStyle.Sectorized, Rotor.RotorStyle.Winded)
            blnIsHorisontal = (UCase(arrTmpTokens(3)) = "H")

            If enuRotorStyle = Rotor.RotorStyle.Winded And blnIsHorisontal Then

                ' This price is added to whatever casing price is found. Without it there is no
                ' price.
                curHorisExtra = getAccessoryPrice("Horis-Ca", Diameter)
                If curHorisExtra = -1 Then Return -1

            End If '##EndOfsSecIf

        End If '##EndOfsSecIf

        ' Integer division, so width 600 and height 801 give side 700.
        intSide = (Width + Height) \ 2

        Do While True

            On Error GoTo Whoops
            objCasing = Me.getCasing(intCounter)
            On Error GoTo 0

            If UCase(objCasing.pstr_Type) > strTypeCode Then Exit Do

            If UCase(objCasing.pstr_Type) = strTypeCode Then

                If objCasing.pint_Side = intSide Then

                    On Error GoTo 0
                    Return objCasing.pdbl_Price + curHorisExtra

                End If '##EndOfsSecIf

                If objCasing.pint_Side > intSide Then Exit Do
                objLastCasing = objCasing

            Else

                ' Keeps the fallback at -1 while records of earlier types are skipped.
                objLastCasing.pdbl_Price = -1

            End If '##EndOfsSecIf

            intCounter = intCounter + 1

        Loop '##EndOfsIntLoop

StopLooking:

        On Error GoTo Whoops
        If UCase(objCasing.pstr_Type) = strTypeCode And UCase(objLastCasing.pstr_Type) = strTypeCode Then
            ' When the section ends on the largest size of this type, both records are the same
            ' and the price is -1. This also avoids dividing by zero.
            If objCasing.pint_Side = objLastCasing.pint_Side Then

                getCasingPrice = -1

            Else

                getCasingPrice = objLastCasing.pdbl_Price + (((objCasing.pdbl_Price - objLastCasing.pdbl_Price) / (objCasing.pint_Side - objLastCasing.pint_Side)) * (intSide - objLastCasing.pint_Side)) + curHorisExtra

            End If '##EndOfsSecIf

        Else

            getCasingPrice = -1

        End If '##EndOfsSecIf

        On Error GoTo 0
        Exit Function

Whoops:

        If Err.Number = ErrorInvalidIndex Then
            Resume StopLooking
        End If '##EndOfsSecIf

        traceErr("calculate price", VB.Err)

    End Function


    Function getHeader() As PriceHeader
        'Returns the price header data.

        getHeader = ptyp_Header

    End Function


    Function getMotor(ByVal PostNo As Integer) As PriceMotor
        'Returns one subrecord with price data for Motors.
        'Returns an empty record if no datafile is loaded

        Dim intIndex As Integer
        Dim objPriceMotor As New PriceMotor

        If pstr_Filename = "" Then
            getMotor = objPriceMotor
            Exit Function
        End If '##EndOfsSecIf

        intIndex = ptyp_Header.pint_StartMotors + (PostNo * objPriceMotor.MotorLength)

        '# Check that the output position is inside the Motors area
        If intIndex >= ptyp_Header.pint_StartBNP Or intIndex < ptyp_Header.pint_StartMotors Then
            ThrowError(ErrorInvalidIndex)
        End If '##EndOfsSecIf

        objPriceMotor.pstr_Name = Trim(Mid(pstr_Contents, intIndex + 0, 8))
        objPriceMotor.pdbl_Price = ReadFloat(Mid(pstr_Contents, intIndex + 8, 6))

        getMotor = objPriceMotor

    End Function


    ''' <summary>
    ''' Only an exact name match counts, and records must be sorted by name.
    ''' </summary>
    Function getMotorPrice(ByVal Name As String) As Double
        'Find the Motor with the name in the parameter and return the price found

        Dim intCounter As Integer
        Dim objMotor As New PriceMotor

        If pstr_Filename = "" Then
            getMotorPrice = -1
            Exit Function
        End If '##EndOfsSecIf

        Name = UCase(Name)

        Do While True

            On Error GoTo Whoops
            objMotor = Me.getMotor(intCounter)
            On Error GoTo 0

            If UCase(objMotor.pstr_Name) > Name Then Exit Do

            If UCase(objMotor.pstr_Name) = Name Then

                On Error GoTo 0
                Return objMotor.pdbl_Price

            End If '##EndOfsSecIf

            intCounter = intCounter + 1

        Loop '##EndOfsIntLoop

StopLooking:

        On Error GoTo Whoops
        getMotorPrice = -1
        On Error GoTo 0
        Exit Function

Whoops:

        If Err.Number = ErrorInvalidIndex Then
            Resume StopLooking
        End If '##EndOfsSecIf

        traceErr("calculate price", VB.Err)

    End Function


    Function getBNP(ByVal PostNo As Integer) As PriceBNP
        'Returns one subrecord with price data for BNP.
        'Returns an empty record if no datafile is loaded

        Dim intIndex As Integer
        Dim objPriceBNP As New PriceBNP

        If pstr_Filename = "" Then
            getBNP = objPriceBNP
            Exit Function
        End If '##EndOfsSecIf

        intIndex = ptyp_Header.pint_StartBNP + (PostNo * objPriceBNP.BNPLength)

        '# Check that the output position is inside the BNP area
        If intIndex >= ptyp_Header.pint_StartCasings Or intIndex < ptyp_Header.pint_StartBNP Then
            ThrowError(ErrorInvalidIndex)
        End If '##EndOfsSecIf

        objPriceBNP.pint_MinDiameter = ReadInteger(Mid(pstr_Contents, intIndex + 0, 6))
        objPriceBNP.pdbl_Price = ReadFloat(Mid(pstr_Contents, intIndex + 6, 6))

        getBNP = objPriceBNP

    End Function


    ''' <summary>
    ''' Records must be sorted by ascending diameter. An exact match returns its price, and a
    ''' diameter between two records is interpolated. A diameter below the first record or above the
    ''' last gives -1.
    ''' </summary>
    Function getBNPPrice(ByVal Diameter As Integer) As Double
        'Find the BNP(CEMB) for the given diameter and return the price found

        Dim blnIsBuffered As Boolean
        Dim intCounter As Integer
        Dim objBNP As New PriceBNP
        Dim objLastBNP As PriceBNP

        If pstr_Filename = "" Then
            getBNPPrice = -1
            Exit Function
        End If '##EndOfsSecIf

        objLastBNP = Nothing

        Do While True

            On Error GoTo Whoops
            objBNP = Me.getBNP(intCounter)
            On Error GoTo 0

            If objBNP.pint_MinDiameter = Diameter Then

                On Error GoTo 0
                Return objBNP.pdbl_Price

            End If '##EndOfsSecIf

            If objBNP.pint_MinDiameter > Diameter Then

                ' blnIsBuffered is set only after one record has been passed, so a diameter below
                ' the first record gives -1.
                If blnIsBuffered Then

                    On Error GoTo 0
                    Return objLastBNP.pdbl_Price + (((objBNP.pdbl_Price - objLastBNP.pdbl_Price) / (objBNP.pint_MinDiameter - objLastBNP.pint_MinDiameter)) * (Diameter - objLastBNP.pint_MinDiameter))

                End If '##EndOfsSecIf

                On Error GoTo 0
                Return -1

            End If '##EndOfsSecIf

            intCounter = intCounter + 1
            objLastBNP = objBNP
            blnIsBuffered = True

        Loop '##EndOfsIntLoop

StopLooking:

        On Error GoTo Whoops
        getBNPPrice = -1
        On Error GoTo 0
        Exit Function

Whoops:

        If Err.Number = ErrorInvalidIndex Then
            Resume StopLooking
        End If '##EndOfsSecIf

        traceErr("calculate price", VB.Err)

    End Function


    Function getRotor(ByVal PostNo As Integer) As PriceRotor
        'Returns one subrecord with price data for Rotors.
        'Returns an empty record if no datafile is loaded

        Dim intIndex As Integer
        Dim objPriceRotor As New PriceRotor

        If pstr_Filename = "" Then
            getRotor = objPriceRotor
            Exit Function
        End If '##EndOfsSecIf

        intIndex = ptyp_Header.pint_StartRotors + (PostNo * objPriceRotor.RotorLength)

        '# Check that the output position is inside the Rotors area
        If intIndex >= ptyp_Header.pint_StartMotors Or intIndex < ptyp_Header.pint_StartRotors Then
            ThrowError(ErrorInvalidIndex)
        End If '##EndOfsSecIf

        ' Layout: 16 characters of material, 6 of minimum diameter, 6 of price.
        objPriceRotor.pstr_Material = Trim(Mid(pstr_Contents, intIndex, 16))
        objPriceRotor.pint_MinDiameter = ReadInteger(Mid(pstr_Contents, intIndex + 16, 6))
        objPriceRotor.pdbl_Price = ReadFloat(Mid(pstr_Contents, intIndex + 22, 6))

        getRotor = objPriceRotor

    End Function

#Region "Find and return the right price for a rotor"
    'Find the rotor with the right material and the next bigger diameter then calculate the actual price from that data

    Private Function getRotorPricePrivate(ByVal Material As String, ByVal Diameter As Integer) As Double

        Dim intCounter As Integer
        Dim objPriceRotor As New PriceRotor
        Dim objLastPriceRotor As New PriceRotor


        If pstr_Filename = "" Then
            getRotorPricePrivate = -1
            Exit Function
        End If '##EndOfsSecIf

        Do While True

            On Error GoTo Whoops
            objPriceRotor = Me.getRotor(intCounter)
            On Error GoTo 0

            ' Material is compared as given, so callers must pass it in upper case, as
            ' getRotorPrice does.
            If UCase(objPriceRotor.pstr_Material) > Material Then Exit Do

            If UCase(objPriceRotor.pstr_Material) = Material Then

                If objPriceRotor.pint_MinDiameter = Diameter Then Return objPriceRotor.pdbl_Price
                If objPriceRotor.pint_MinDiameter > Diameter Then Exit Do
                objLastPriceRotor = objPriceRotor

            Else

                ' Keeps the fallback at -1 while records of earlier materials are skipped.
                objLastPriceRotor.pdbl_Price = -1


            End If '##EndOfsSecIf

            intCounter = intCounter + 1

        Loop '##EndOfsIntLoop

Nothingfound:

        On Error GoTo NoObject

        ' An empty material means the section held no records. Both records are then blank and the
        ' result is -1.
        If objPriceRotor.pstr_Material = "" Or (UCase(objPriceRotor.pstr_Material) = Material And UCase(objLastPriceRotor.pstr_Material) = Material) Then

            'This is the section to handle the fractal behaviour of the prince list.
            If objPriceRotor.pint_MinDiameter = objLastPriceRotor.pint_MinDiameter Then
                'Avoid a division by zero
                getRotorPricePrivate = -1

            Else

                ' Interpolates between the last smaller diameter and the first larger one of the
                ' same material. Above the largest diameter both records are the same and the
                ' result is -1.
                getRotorPricePrivate = objLastPriceRotor.pdbl_Price + (((objPriceRotor.pdbl_Price - objLastPriceRotor.pdbl_Price) / (objPriceRotor.pint_MinDiameter - objLastPriceRotor.pint_MinDiameter)) * (Diameter - objLastPriceRotor.pint_MinDiameter))

            End If '##EndOfsSecIf

        Else

            getRotorPricePrivate = -1

        End If '##EndOfsSecIf

        On Error GoTo 0

        Exit Function

Whoops:

        If Err.Number = ErrorInvalidIndex Then
            Resume Nothingfound
        End If '##EndOfsSecIf

        traceErr("calculate price", VB.Err)

NoObject:

        If Err.Number = 91 Then

            getRotorPricePrivate = -1
            Exit Function

        End If '##EndOfsSecIf

    End Function
#End Region

#Region "Handle special materials (K3 - N6XR - DR) and return proper prices"
    ''' <summary>
    ''' Tokens are base, complement, rotor, construction and extra; at least five are required. The
    ''' price is complement factor × base price + extra. For example 1.2 × 1000 + 50 = 1250.
    ''' </summary>
    Function getRotorPrice(ByVal MaterialCode As String, ByVal Diameter As Integer) As Double
        'Call getRotorPricePrivate with the parsed material name as first parameter and the rotor diameter as second.
        'If MaterialCode contains a complement material, the price of the base material is multiplied
        'by the value found for the complement material.
        'For example WH-NXR-1150-N-Dr or WH-N-1150-R-D

        Dim strBaseMaterial As String
        Dim strComplementMaterial As String
        Dim strMaterial As String = ""
        Dim strMatCON As String
        Dim strMatROT As String
        Dim strMatEXT As String
        Dim strMatKOP As String
        Dim dblMatROT As Double
        Dim dblMatCOM As Double
        Dim dblMatKOP As Double
        Dim strTokens() As String = Nothing

        ' A nonzero result from Tokenize is taken as failure.
        If Tokenize(strTokens, MaterialCode, "-", -1, False, False) <> 0 Then
            getRotorPrice = -1
            Exit Function

        End If '##EndOfsSecIf

        '# Check that I have anough material specifiers to work with
        If UBound(strTokens) < 4 Then
            getRotorPrice = -1
            Exit Function

        End If '##EndOfsSecIf

        strBaseMaterial = strTokens(0)
        strComplementMaterial = strTokens(1)
        strMatROT = strTokens(2)
        strMatCON = strTokens(3)

        If UBound(strTokens) >= 4 Then
            strMatKOP = strTokens(4)
        Else
            strMatKOP = ""

        End If '##EndOfsSecIf

        ' "N" means no complement, so the factor is 1. Otherwise the rotor price stored under
        ' "WH-" plus the complement is used as the factor.
        If UCase(strComplementMaterial) <> "N" Then
            strMaterial = "WH-" & UCase(strComplementMaterial)
            dblMatCOM = getRotorPricePrivate(strMaterial, Diameter)
        Else
            dblMatCOM = 1
        End If '##EndOfsSecIf

        strMaterial = UCase(strBaseMaterial & "-" & strMatROT & "-" & strMatCON)
        dblMatROT = getRotorPricePrivate(strMaterial, Diameter)

        ' Harmonica
        dblMatKOP = 0.0
        If UCase(strMatKOP) = "H" Then

            ' getAccessoryPrice compares in upper case, so the lower-casing here does not affect
            ' the match.
            strMatEXT = "Horis-" & LCase(strMatROT)
            dblMatKOP = getAccessoryPrice(strMatEXT, Diameter)

        End If '##EndOfsSecIf

        ' If either rotor lookup or the horizontal extra fails, the whole price is -1.
        If dblMatCOM = -1 Or dblMatROT = -1 Or dblMatKOP = -1 Then
            getRotorPrice = -1

        Else

            getRotorPrice = (dblMatCOM * dblMatROT) + dblMatKOP

        End If '##EndOfsSecIf

    End Function
#End Region


    Function openFile(ByVal new_FileName As String, Optional ByVal Quiet As Boolean = False) As Boolean
        'open and read the datafile

        On Error GoTo Whoops
        'Save the new filename
        pstr_Filename = new_FileName

        pstr_Contents = DecodeFromFile2(new_FileName)

        'Check the contents of the file and verify the contents
        If pstr_Contents = "-1" Then

            pstr_Filename = ""
            pstr_Contents = ""
            Return False

        ElseIf pstr_Contents = "-2" Then

            pstr_Filename = ""
            pstr_Contents = ""
            openFile = False

        End If '##EndOfsSecIf

        pint_Filelength = Len(pstr_Contents)

        ' Verify the Length of the header record (do a very LAZY reset of the header to ensure its length)
        ptyp_Header = New PriceHeader
        If pint_Filelength < ptyp_Header.HeaderLength Then
            pstr_Filename = ""
            Return False
        End If '##EndOfsSecIf

        ' Verify the Magic
        If Mid(pstr_Contents, 1, 4) <> MAGIC Then
            pstr_Filename = ""
            Return False
        End If '##EndOfsSecIf

        'Decode and load the header data
        ptyp_Header.pstr_Magic = Trim(Mid(pstr_Contents, 1, 4))
        ptyp_Header.pint_PricelistID = ReadInteger(Mid(pstr_Contents, 5, 6))
        ptyp_Header.pstr_DateTime = Trim(Mid(pstr_Contents, 11, 16))
        ptyp_Header.pstr_Creator = Trim(Mid(pstr_Contents, 27, 6))
        ptyp_Header.pstr_Currenci = Trim(Mid(pstr_Contents, 33, 6))
        ptyp_Header.pstr_CurrencySign = Trim(Mid(pstr_Contents, 129, 5))
        ' The currency sign position is stored as a character code. A blank there trims to an
        ' empty string, Asc fails, and Whoops rejects the file.
        ptyp_Header.pint_CurrencySignPos = CShort(Asc(Trim(Mid(pstr_Contents, 134, 1))))
        ptyp_Header.pstr_ClientNumber = Trim(Mid(pstr_Contents, 135, 25))
        ptyp_Header.pstr_ClientName = Trim(Mid(pstr_Contents, 160, 50))
        ptyp_Header.pstr_Trademark = Trim(Mid(pstr_Contents, 210, 50))
        ptyp_Header.pstr_TrademarkInfo = Trim(Mid(pstr_Contents, 260, 50))
        ptyp_Header.pstr_WinAddr = Trim(Mid(pstr_Contents, 310, 150))
        ptyp_Header.pstr_WinEmail = Trim(Mid(pstr_Contents, 460, 50))
        ptyp_Header.pstr_WinPhone = Trim(Mid(pstr_Contents, 510, 50))
        ptyp_Header.pstr_WinFax = Trim(Mid(pstr_Contents, 560, 50))
        ptyp_Header.pstr_QuoteCompany = Trim(Mid(pstr_Contents, 610, 50))
        ptyp_Header.pstr_QuoteAddr1 = Trim(Mid(pstr_Contents, 660, 50))
        ptyp_Header.pstr_QuoteAddr2 = Trim(Mid(pstr_Contents, 710, 50))
        ptyp_Header.pstr_QuotePhone = Trim(Mid(pstr_Contents, 760, 50))
        ptyp_Header.pstr_QuoteFax = Trim(Mid(pstr_Contents, 810, 50))
        ptyp_Header.pstr_QuoteVAT = Trim(Mid(pstr_Contents, 860, 25))
        ptyp_Header.pint_QuoteLogo = CType(IIf(Mid(pstr_Contents, 885, 1) = "1", 1, 0), Short)
        ' Any character other than a digit fails CShort, and Whoops rejects the file.
        ptyp_Header.pint_QuoteUsage = CShort(Mid(pstr_Contents, 886, 1))
        ptyp_Header.pint_Variant = CType(IIf(Mid(pstr_Contents, 887, 1) = "1", 1, 0), Short)
        ptyp_Header.pint_ActivatedModules = CShort(Asc(Mid(pstr_Contents, 888, 1)))
        ptyp_Header.pint_XL = CType(IIf(Mid(pstr_Contents, 889, 1) = "1", 1, 0), Short)
        ptyp_Header.pstr_QuoteDeliveryTerms = Trim(Mid(pstr_Contents, 891, 150))
        ptyp_Header.pstr_QuoteDeliveryTime = Trim(Mid(pstr_Contents, 1041, 150))
        ptyp_Header.pstr_QuotePaymentConditions = Trim(Mid(pstr_Contents, 1191, 150))
        ptyp_Header.pstr_QuoteWarrantyTime = Trim(Mid(pstr_Contents, 1341, 150))
        ptyp_Header.pstr_QuoteValidityTime = Trim(Mid(pstr_Contents, 1491, 150))
        ptyp_Header.pstr_QuoteOtherTerms = Trim(Mid(pstr_Contents, 1641, 150))
        ptyp_Header.pstr_ClientAtt = Trim(Mid(pstr_Contents, 1791, 50))
        ptyp_Header.pstr_ClientFax = Trim(Mid(pstr_Contents, 1841, 50))
        ptyp_Header.pstr_QuoteDefaultRemarks = Trim(Mid(pstr_Contents, 1891, 200))

        '############################Rotor Price List###########################

        'Check that the rotor price list exist on a proper offset and has a proper length
        ptyp_Header.pint_StartRotors = ReadInteger(Mid(pstr_Contents, 39, 6))
        ptyp_Header.pint_LengthRotors = ReadInteger(Mid(pstr_Contents, 45, 6))
        ' Each section must start at or after the end of the one before it, and its length must be
        ' a whole number of records. With Quiet the file is only rejected. Otherwise the error
        ' handler is dropped first, so ErrorInvalidFileformat reaches the caller instead of Whoops.
        If ptyp_Header.pint_StartRotors < ptyp_Header.HeaderLength Or Not ptyp_Header.pint_LengthRotors Mod sPriceRotor.RotorLength = 0 Then
            pstr_Filename = ""
            If Quiet Then Return False
            On Error GoTo 0
            ThrowError(ErrorInvalidFileformat)

        End If '##EndOfsSecIf

        '############################Motor Price List###########################

        'Check that the motor price list exist on a proper offset and has a proper length
        ptyp_Header.pint_StartMotors = ReadInteger(Mid(pstr_Contents, 51, 6))
        ptyp_Header.pint_LengthMotors = ReadInteger(Mid(pstr_Contents, 57, 6))
        If ptyp_Header.pint_StartMotors < ptyp_Header.pint_StartRotors + ptyp_Header.pint_LengthRotors Or Not ptyp_Header.pint_LengthMotors Mod sPriceMotor.MotorLength = 0 Then
            pstr_Filename = ""
            If Quiet Then Return False
            On Error GoTo 0
            ThrowError(ErrorInvalidFileformat)

        End If '##EndOfsSecIf

        '############################BNP(CEMB) Price List###########################

        'Check that the BNP(CEMB) price list exist on a proper offset and has a proper length
        ptyp_Header.pint_StartBNP = ReadInteger(Mid(pstr_Contents, 111, 6))
        ptyp_Header.pint_LengthBNP = ReadInteger(Mid(pstr_Contents, 117, 6))
        If ptyp_Header.pint_StartBNP < ptyp_Header.pint_StartMotors + ptyp_Header.pint_LengthMotors Or Not ptyp_Header.pint_LengthBNP Mod sPriceBNP.BNPLength = 0 Then
            pstr_Filename = ""
            If Quiet Then Return False
            On Error GoTo 0
            ThrowError(ErrorInvalidFileformat)
        End If '##EndOfsSecIf

        '############################Casing Price List###########################

        'Check that the casing price list exist on a proper offset and has a proper length
        ptyp_Header.pint_StartCasings = ReadInteger(Mid(pstr_Contents, 63, 6))
        ptyp_Header.pint_LengthCasings = ReadInteger(Mid(pstr_Contents, 69, 6))
        If ptyp_Header.pint_StartCasings < ptyp_Header.pint_StartBNP + ptyp_Header.pint_LengthBNP Or Not ptyp_Header.pint_LengthCasings Mod sPriceCasing.CasingLength = 0 Then
            pstr_Filename = ""
            If Quiet Then Return False
            On Error GoTo 0
            ThrowError(ErrorInvalidFileformat)

        End If '##EndOfsSecIf

        '############################Accessory Price List########################

        'Check that the accessory price list exist on a proper offset and has a proper length
        ptyp_Header.pint_StartAccessories = ReadInteger(Mid(pstr_Contents, 75, 6))
        ptyp_Header.pint_LengthAccessories = ReadInteger(Mid(pstr_Contents, 81, 6))
        If ptyp_Header.pint_StartAccessories < ptyp_Header.pint_StartCasings + ptyp_Header.pint_LengthCasings Or Not ptyp_Header.pint_LengthAccessories Mod sPriceAccessory.AccessoryLength = 0 Then
            pstr_Filename = ""
            If Quiet Then Return False
            On Error GoTo 0
            ThrowError(ErrorInvalidFileformat)

        End If '##EndOfsSecIf

        '############################Plate Price List############################

        'Check that the plate price list exist on a proper offset and has a proper length
        ptyp_Header.pint_StartPlates = ReadInteger(Mid(pstr_Contents, 87, 6))
        ptyp_Header.pint_LengthPlates = ReadInteger(Mid(pstr_Contents, 93, 6))
        If ptyp_Header.pint_StartPlates < ptyp_Header.pint_StartAccessories + ptyp_Header.pint_LengthAccessories Or Not ptyp_Header.pint_LengthPlates Mod sPricePlate.PlateLength = 0 Then
            pstr_Filename = ""
            If Quiet Then Return False
            On Error GoTo 0
            ThrowError(ErrorInvalidFileformat)

        End If '##EndOfsSecIf

        '########################## Signature list ########################

        ptyp_Header.pint_StartSignatures = ReadInteger(Mid(pstr_Contents, 99, 6))
        ptyp_Header.pint_LengthSignatures = ReadInteger(Mid(pstr_Contents, 105, 6))
        ' Mid positions start at 1, so the signatures may end exactly at pint_Filelength + 1. For
        ' example, a 3000-character file can hold start 2901 with length 100. Each signature entry
        ' takes 50 characters.
        If ptyp_Header.pint_StartSignatures < ptyp_Header.pint_StartPlates + ptyp_Header.pint_LengthPlates Or ptyp_Header.pint_StartSignatures + ptyp_Header.pint_LengthSignatures > pint_Filelength + 1 Or Not ptyp_Header.pint_LengthSignatures Mod 50 = 0 Then
            pstr_Filename = ""
            If Quiet Then Return False
            On Error GoTo 0
            ThrowError(ErrorInvalidFileformat)

        End If '##EndOfsSecIf

        ptyp_Header.pstr_QuoteNames = Mid(pstr_Contents, ptyp_Header.pint_StartSignatures, ptyp_Header.pint_LengthSignatures)

        'Check validity date and signal an error if the pricelist is out of date
        Dim strValidDate As String = getValidDate()

        ' Both sides are yyyy-MM-dd text, so string order is date order. A list whose valid date
        ' is today still opens.
        If strValidDate < Now().ToString("yyyy-MM-dd") Then

            pstr_Filename = ""
            If Quiet Then Return False
            On Error GoTo 0
            ThrowError(ErrorPricelistTooOld)

        End If '##EndOfsSecIf

        Return True

Whoops:

        ' Any other failure while reading is logged, and the list is left unloaded.
        traceErr("open and read the datafile " & new_FileName & ".", VB.Err)
        pstr_Filename = ""
        Return False

    End Function


    ''' <summary>
    ''' Six characters hold a value in thousandths, for example 123456 reads as 123.456. A record
    ''' running past the end of the contents gives a shorter Mid result and throws ErrorStringLengthMissmatch
    ''' here.
    ''' </summary>
    Function ReadFloat(ByVal C As String) As Double
        'The parameter is a string containing two floating point numbers, each containing
        'three significant numbers but also three post decimal numbers.

        'check length of C
        If Len(C) < 6 Then
            ThrowError(ErrorStringLengthMissmatch)

        End If '##EndOfsSecIf
        'Convert the contents of C

        ReadFloat = StringToLong2(C) / 1000

    End Function


    Function ReadInteger(ByVal C As String) As Integer

        'check length of C
        If Len(C) < 6 Then
            ThrowError(ErrorStringLengthMissmatch)
        End If '##EndOfsSecIf
        'Convert the contents of C

        ReadInteger = StringToLong2(C)

    End Function

    Function getPLID() As String
        On Error GoTo Whoops
        getPLID = CStr(getHeader.pint_PricelistID)

        On Error GoTo 0
        Exit Function

Whoops:

        ' This error returns Nothing without logging.
        If Err.Number = ErrorFileNotOpened Then
            Exit Function
        End If '##EndOfsSecIf
        traceErr("get pricelist ID", VB.Err)

    End Function

    Function getPLDate() As String
        If FileName() = "" Then
            ' "1900-01-01" is returned when no list is loaded.
            getPLDate = "1900-01-01"
            Exit Function
        End If '##EndOfsSecIf

        On Error GoTo Whoops
        getPLDate = VB.Left(getHeader.pstr_DateTime, 10)

        On Error GoTo 0
        Exit Function

Whoops:

        If Err.Number = ErrorFileNotOpened Then
            Exit Function
        End If '##EndOfsSecIf

        traceErr("get pricelist Date", VB.Err)

    End Function


    Function getPLValidDate() As String
        If FileName() = "" Then
            ' "1900-01-01" is returned when no list is loaded.
            getPLValidDate = "1900-01-01"
            Exit Function
        End If '##EndOfsSecIf

        On Error GoTo Whoops
        getPLValidDate = getValidDate()

        On Error GoTo 0
        Exit Function

Whoops:

        If Err.Number = ErrorFileNotOpened Then
            Exit Function

        End If '##EndOfsSecIf

        traceErr("get pricelist Date", VB.Err)

    End Function


    Function getCurrency() As String
        If FileName() = "" Then
            ' An empty string is returned when no list is loaded.
            getCurrency = ""
            Exit Function

        End If '##EndOfsSecIf

        On Error GoTo Whoops
        getCurrency = getHeader.pstr_Currenci

        On Error GoTo 0
        Exit Function

Whoops:

        If Err.Number = ErrorFileNotOpened Then
            Exit Function
        End If '##EndOfsSecIf

        traceErr("get pricelist currency", VB.Err)

    End Function

End Class
