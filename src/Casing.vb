''' <summary>
''' Describes a rotor casing by type, outer dimensions, insulation, cover and connection plates,
''' installation orientation and rotor style, and derives price, weight and size limits from them.
''' getPrice builds a text key from type, depth, style and orientation and looks it up, together
''' with the dimensions, in the shared price list. getWeight computes a weight from the casing's
''' mean side length. smallestPossibleCasing sizes a casing for a given diameter, and
''' largestPossibleRotor calls it repeatedly to find the largest diameter that fits a given side.
''' typeString and GetCasingType convert between the enum and the short type codes.
''' </summary>
Public Class Casing

    ''' <summary>
    ''' casingNone is the default and means no casing: getPrice returns 0, getWeight returns 0 and
    ''' typeString returns an empty string for it.
    ''' </summary>
    Public Enum CasingTypes
        casingNone
        casingOCS
        casingOCL
        casingCS
        casingCSD
        casingD
        casingDS
    End Enum
    ''' <summary>
    ''' Member values equal the thickness figures 0 and 50.
    ''' </summary>
    Public Enum Insulation
        i0 = 0
        i50 = 50
    End Enum

    ''' <summary>
    ''' dc50 has the underlying value 2, not 50, so casting the number 50 does not yield it.
    ''' </summary>
    Public Enum eDuctconnections
        dcNone = 0
        dc50 = 2
    End Enum

    Private iLength As Integer = 0
    Private iHeight As Integer = 0


    Private iDepth As Integer = 0
    Private udtCasingtype As CasingTypes = CasingTypes.casingNone
    Private bolCoverPlates As Boolean = False
    Private udtInsulated As Insulation = Insulation.i0
    Private udtConnPlates As eDuctconnections = eDuctconnections.dcNone

    Public Property Length() As Integer
        Get
            Return iLength
        End Get
        Set(ByVal value As Integer)
            Me.iLength = value
        End Set
    End Property
    Public Property Height() As Integer
        Get
            Return iHeight
        End Get
        Set(ByVal value As Integer)
            Me.iHeight = value
        End Set
    End Property
    Public Property Depth() As Integer
        Get
            Return iDepth
        End Get
        Set(ByVal value As Integer)
            iDepth = value
        End Set
    End Property

    Public Property CasingType() As CasingTypes
        Get
            Return udtCasingType
        End Get
        Set(ByVal value As CasingTypes)
            udtCasingType = value
        End Set
    End Property
    Public Property CoverPlates() As Boolean
        Get
            Return bolCoverPlates
        End Get
        Set(ByVal value As Boolean)
            bolCoverPlates = value
        End Set
    End Property
    Public Property Insulated() As Insulation
        Get
            Return udtInsulated
        End Get
        Set(ByVal value As Insulation)
            udtInsulated = value
        End Set
    End Property
    Public Property ConnectionPlates() As eDuctconnections
        Get
            Return udtConnPlates
        End Get
        Set(ByVal value As eDuctconnections)
            udtConnPlates = value
        End Set
    End Property
    Public Property OpenLength() As Integer
        Get
            Return iOpenLength
        End Get
        Set(ByVal value As Integer)
            iOpenLength = value
        End Set
    End Property

    Private iOpenLength As Integer = 0
    Private bHoriz As Boolean = False
    Private rStyle As Rotor.RotorStyle = Rotor.RotorStyle.Winded

    Public Property HorizontalInstallation() As Boolean
        Get
            Return bHoriz
        End Get
        Set(ByVal value As Boolean)
            bHoriz = value
        End Set
    End Property
    Public Property Style() As Rotor.RotorStyle
        Get
            Return rStyle
        End Get
        Set(ByVal value As Rotor.RotorStyle)
            rStyle = value
        End Set
    End Property

    Private iDiameter As Integer = 0
    Public Property Diameter() As Integer
        Get
            Return iDiameter
        End Get
        Set(ByVal value As Integer)
            iDiameter = value
        End Set
    End Property

    Public Function getPrice(ByVal FileName As String) As Double
        ' Returns before the price list is touched, so a configuration without a casing needs no
        ' valid file.
        If udtCasingtype = CasingTypes.casingNone Then Return 0

        ' Product code part of the key. It is set only for a CS casing whose Depth is exactly 340;
        ' otherwise it stays empty.
        Dim strProd As String = ""

        Dim strCsg As String
        Select Case Me.udtCasingtype
            Case CasingTypes.casingOCS
                strCsg = "OCS"
            Case CasingTypes.casingOCL
                strCsg = "OCL"
            Case CasingTypes.casingCS
                strCsg = "CS"
                If Me.Depth = 340 Then strProd = "4"
            Case CasingTypes.casingCSD
                strCsg = "CSD"
            Case CasingTypes.casingD
                strCsg = "D"
            Case CasingTypes.casingDS
                strCsg = "DS"
            Case Else
                strCsg = "?"
        End Select
        ' The key has four dash-separated parts: type, product code, S for Sectorized or W for any
        ' other style, and H or nothing for horizontal. A CS of depth 340, sectorized and
        ' horizontal, gives "CS-4-S-H". A Winded, vertical OCS gives "OCS--W-".
        strCsg = strCsg & "-" & strProd & "-" & If(Me.rStyle = Rotor.RotorStyle.Sectorized, "S", "W") & "-" & If(Me.bHoriz, "H", "")
        ' Same reload rule as accessory pricing: the shared list is reopened only for a different
        ' file name, and a failed open yields -1.
        If pCurrentList.FileName <> FileName Then
            If Not pCurrentList.openFile(FileName, True) Then
                Return -1
            End If
        End If
        ' Length, Height and Diameter go into the lookup. Depth affects only the key.
        Return pCurrentList.getCasingPrice(strCsg, iLength, iHeight, Diameter)
    End Function
    ''' <summary>
    ''' Passing another Casing weighs that object with the same coefficients. With no argument, this
    ''' instance is weighed.
    ''' </summary>
    Function getWeight(Optional ByVal Casing As Casing = Nothing) As Double
        If Casing Is Nothing Then Casing = Me
        Dim Linear0, Quadratic0, Quadratic50, Linear50 As Double
        ' CS, CSD and DS set only the uninsulated coefficients, so for those types with i50 both
        ' 50 coefficients keep their default 0 and the body term evaluates to 0.
        Select Case Casing.CasingType
            Case CasingTypes.casingOCS
                Quadratic50 = 0.0000114297
                Quadratic0 = 0.0000097836
                Linear50 = 0.0543412731
                Linear0 = 0.0400265961
            Case CasingTypes.casingOCL
                Quadratic50 = 0.0000115451
                Quadratic0 = 0.0000097511
                Linear50 = 0.0558952943
                Linear0 = 0.0420537062
            Case CasingTypes.casingCS, CasingTypes.casingCSD
                Quadratic0 = 0.0000160872
                Linear0 = 0.0084633684
            Case CasingTypes.casingD
                Quadratic50 = 0.0000044293
                Quadratic0 = 0.0000044293
                Linear50 = 0.0946614258
                Linear0 = 0.0816704258
            Case CasingTypes.casingDS
                Quadratic0 = 0.0000044293
                Linear0 = 0.0706294258
            ' No casing weighs 0 and skips the connection plate term.
            Case CasingTypes.casingNone
                getWeight = 0
                Exit Function
        End Select
        Dim W As Double = 0
        ' The formula uses the mean of Height and Length as its single size input. For Height 1200
        ' and Length 800, H = 1000.
        Dim H As Double = (Casing.Height + Casing.Length) / 2


        ' Uninsulated casings use Quadratic0*H² + Linear0*H. For example, an OCS with H = 1000 gives
        ' 9.78 + 40.03 = 49.81.
        If Casing.Insulated = Insulation.i0 Then
            W = (Quadratic0) * H ^ 2 + (Linear0) * H
        ElseIf Casing.Insulated = Insulation.i50 Then
            W = (Quadratic50) * H ^ 2 + (Linear50) * H
        End If
        If W < 0 Then W = 0

        ' A CSD weighs 20% more and an OCL 10% more than their base formulas. A CSD with a base of
        ' 50 becomes 60.
        If Casing.CasingType = CasingTypes.casingCSD Then
            W *= 1.2
        ElseIf Casing.CasingType = CasingTypes.casingOCL Then
            W *= 1.1
        End If

        ' Plate area: two plates, each (Height - 150) by (Length - 150 - OpenLength), with each
        ' side divided by 1000. Height 1150, Length 1150 and OpenLength 0 give 1 × 1 × 2 = 2.
        Dim ConnPlates As Double = (Casing.Height - 150) / 1000 * (Casing.Length - 150 - Casing.OpenLength) / 1000 * 2

        If ConnPlates < 0 Then ConnPlates = 0

        ' Only dc50 plates add weight, at 18 per unit of that area, so the example above adds 36.
        ' Any other setting adds 0.
        Select Case Casing.ConnectionPlates
            Case eDuctconnections.dc50
                ConnPlates *= 18
            Case Else
                ConnPlates = 0
        End Select


        getWeight = W + ConnPlates
    End Function
    ''' <summary>
    ''' Returns the minimum casing height H, width W and depth L for a rotor diameter through its
    ''' ByRef arguments. All three start at 0 and stay 0 for an unknown type or for a diameter above
    ''' the type's largest band, so H = 0 signals no fit.
    ''' </summary>
    Sub smallestPossibleCasing(ByVal Diameter As Integer, ByVal CasingType As String, ByVal Depth As Rotor.RotorDepth, ByRef H As Integer, ByRef W As Integer, ByRef L As Integer)
        ' The code is uppercased, so "cs" and "CS" reach the same branch.
        CasingType = UCase(CasingType)
        H = 0
        W = 0
        L = 0

        Select Case CasingType
            Case "CS"
                ' Bands are tested top to bottom, so each Case covers diameters above the previous
                ' limit. A diameter of 450 falls in the second band and gives H = 600.
                Select Case Diameter
                    Case Is <= 399
                        H = Diameter + 170
                    Case Is <= 499
                        H = Diameter + 150
                    Case Is <= 599
                        H = Diameter + 120
                    Case Is <= 1500
                        H = Diameter + 100
                    Case Is <= 2450
                        H = Diameter + 100
                End Select
            Case "CSD"
                Select Case Diameter
                    Case Is <= 2400
                        H = Diameter + 140
                End Select
            Case "OCS"
                Select Case Diameter
                    Case Is <= 2200
                        H = Diameter + 130
                    Case Is <= 2800
                        H = Diameter + 170
                End Select
            Case "DS"
                Select Case Diameter
                    Case Is <= 5000
                        H = Diameter + 200
                End Select
            Case "D"
                Select Case Diameter
                    Case Is <= 5000
                        H = Diameter + 230
                End Select
            Case "OCL"
                Select Case Diameter
                    Case Is <= 2450
                        H = Diameter + 100
                End Select
        End Select

        ' Width always equals height here, including the 0 case.
        W = H
        Select Case CasingType
            Case "CS"
                ' L comes from the rotor depth only when the diameter lies in the type's window;
                ' outside that window L is 0 even when H was set. A CS at diameter 450 with depth
                ' d150 gets H = W = 600 and L = 240.
                Select Case Depth
                    Case Rotor.RotorDepth.d100
                        L = If(Diameter >= 300 And Diameter <= 1500, 190, 0)
                    Case Rotor.RotorDepth.d150
                        L = If(Diameter >= 300 And Diameter <= 1500, 240, 0)
                    Case Rotor.RotorDepth.d200
                        L = If(Diameter >= 300 And Diameter <= 2450, 290, 0)
                    Case Else
                        L = 0
                End Select
            Case "CSD"
                Select Case Depth
                    Case Rotor.RotorDepth.d200
                        L = If(Diameter >= 800 And Diameter <= 2400, 290, 0)
                    Case Else
                        L = 0
                End Select
            Case "OCS"
                Select Case Depth
                    Case Rotor.RotorDepth.d100
                        L = If(Diameter > 800 And Diameter <= 1500, 240, 0)
                    Case Rotor.RotorDepth.d150
                        L = If(Diameter > 800 And Diameter <= 1500, 290, 0)
                    Case Rotor.RotorDepth.d200
                        L = If(Diameter > 800 And Diameter <= 2500, 340, If(Diameter > 2500 And Diameter <= 2800, 380, 0))
                    Case Else
                        ' OCS also gets a depth for rotor depths other than the three listed, but
                        ' only for diameters from 801 to 2200.
                        L = If(Diameter > 800 And Diameter <= 2200, 390, 0)
                End Select
            Case "D", "DS"
                Select Case Depth
                    Case Rotor.RotorDepth.d200
                        L = If(Diameter > 2450 And Diameter <= 5000, 430, 0)
                    Case Else
                        L = 0
                End Select
            Case "OCL"
                Select Case Depth
                    Case Rotor.RotorDepth.d200
                        L = If(Diameter >= 300 And Diameter < 2000, 340, If(Diameter >= 2000 And Diameter <= 2450, 340, 0))
                    Case Else
                        L = 0
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Searches downward from SmallestSide in steps of 10 and stops once the diameter drops
    ''' below 400. Only H and W are compared, and an H of 0 (no casing fits) is passed over. The
    ''' depth L is not checked.
    ''' </summary>
    Friend Function largestPossibleRotor(ByVal SmallestSide As Integer, ByVal CasingType As String, ByVal Depth As Rotor.RotorDepth, ByRef Diameter As Integer) As Boolean
        ' Example for CS with SmallestSide 700: diameters 700 down to 610 need H from 800 down to
        ' 710, which is too large, while 600 needs exactly 700. The function therefore returns
        ' True with Diameter = 600. On False, Diameter holds the value that ended the loop, which
        ' is below 400.
        Diameter = SmallestSide
        Dim H, W, L As Integer
        Do While Diameter >= 400
            smallestPossibleCasing(Diameter, CasingType, Depth, H, W, L)
            If H > 0 And H <= SmallestSide And W <= SmallestSide Then Return True
            Diameter += -10
        Loop
        largestPossibleRotor = False
    End Function

    ''' <summary>
    ''' The leading " - " makes the result ready to append to other text, and no casing appends
    ''' nothing.
    ''' </summary>
    Function typeString(Optional ByVal C As Casing = Nothing) As String
        If C Is Nothing Then C = Me
        Select Case C.CasingType
            Case CasingTypes.casingOCS
                typeString = " - OCS"
            Case CasingTypes.casingOCL
                typeString = " - OCL"
            Case CasingTypes.casingCS
                typeString = " - CS"
            Case CasingTypes.casingCSD
                typeString = " - CSD"
            Case CasingTypes.casingD
                typeString = " - D"
            Case CasingTypes.casingDS
                typeString = " - DS"
            Case CasingTypes.casingNone
                typeString = ""
            Case Else
                typeString = " - ?"
        End Select
    End Function
    ''' <summary>
    ''' Matching is exact and case-sensitive, unlike smallestPossibleCasing. "cs" therefore returns
    ''' casingNone, as does any unknown code.
    ''' </summary>
    Friend Shared Function GetCasingType(ByVal CasingString As String) As CasingTypes
        Select Case CasingString
            Case "OCS"
                Return CasingTypes.casingOCS
            Case "OCL"
                Return CasingTypes.casingOCL
            Case "CS"
                Return CasingTypes.casingCS
            Case "CSD"
                Return CasingTypes.casingCSD
            Case "D"
                Return CasingTypes.casingD
            Case "DS"
                Return CasingTypes.casingDS
            Case Else
                Return CasingTypes.casingNone
        End Select
    End Function
End Class
