''' <summary>
''' Holds the accessory options chosen for one rotor and prices them from a price list. Most options
''' are Boolean flags. Insulation and duct connections are enum values whose setters accept only two
''' members each, and the rotor diameter is the size passed into every price lookup. getPrice loads
''' the requested file through the shared pCurrentList only when it differs from the one already
''' loaded, then sums one lookup per selected option, so RotorDiameter should be set before pricing.
''' </summary>
Public Class Accessory

    Private pbol_Drainage As Boolean
    Private pbol_EClean16 As Boolean

    Private pbol_DoubleBS As Boolean
    Private pbol_EdgeReinforcement As Boolean
    Private pbol_PowderCoatedCasing As Boolean
    Private pbol_SectHalfMount As Boolean
    Private pbol_SectFullMount As Boolean
    Private pint_RotorDiam As Integer
    Private pbol_CoverPlates As Boolean
    Private penu_Insulation As Casing.Insulation = Casing.Insulation.i0
    Private penu_Ductconnections As Casing.eDuctconnections = Casing.eDuctconnections.dcNone

    Public Property Ductconnections() As Casing.eDuctconnections
        Get
            Return Me.penu_Ductconnections
        End Get
        Set(ByVal value As Casing.eDuctconnections)
            ' Values other than dcNone and dc50 are ignored, so the previous setting stays. The
            ' field starts at dcNone.
            Select Case value
                Case Casing.eDuctconnections.dcNone, Casing.eDuctconnections.dc50
                    Me.penu_Ductconnections = value
            End Select
        End Set
    End Property
    Public Property Drainage() As Boolean
        Get
            Drainage = Me.pbol_Drainage
        End Get
        Set(ByVal value As Boolean)
            Me.pbol_Drainage = value
        End Set
    End Property
    Public Property EClean16() As Boolean
        Get
            EClean16 = Me.pbol_EClean16
        End Get
        Set(ByVal value As Boolean)
            Me.pbol_EClean16 = value
        End Set
    End Property
    Public Property EClean18() As Boolean
        Get
            ' Always reads False and the setter stores nothing, so getPrice never adds a price for
            ' this option.
            EClean18 = False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Public Property CoverPlates() As Boolean
        Get
            CoverPlates = Me.pbol_CoverPlates
        End Get
        Set(ByVal value As Boolean)
            Me.pbol_CoverPlates = value
        End Set
    End Property
    Public Property Insulation() As Casing.Insulation
        Get
            Insulation = Me.penu_Insulation
        End Get
        Set(ByVal value As Casing.Insulation)
            ' Only i0 and i50 are stored. Any other value leaves the current insulation unchanged.
            Select Case value
                Case Casing.Insulation.i0, Casing.Insulation.i50
                    Me.penu_Insulation = value
            End Select
        End Set
    End Property

#Region " Some other stuff "
    Public Property DoubleBS() As Boolean
        Get
            DoubleBS = Me.pbol_DoubleBS
        End Get
        Set(ByVal value As Boolean)
            Me.pbol_DoubleBS = value
        End Set
    End Property
    Public Property EdgeReinforcement() As Boolean
        Get
            EdgeReinforcement = Me.pbol_EdgeReinforcement
        End Get
        Set(ByVal value As Boolean)
            Me.pbol_EdgeReinforcement = value
        End Set
    End Property
    Public Property PowderCoatedCasing() As Boolean
        Get
            PowderCoatedCasing = Me.pbol_PowderCoatedCasing
        End Get
        Set(ByVal value As Boolean)
            Me.pbol_PowderCoatedCasing = value
        End Set
    End Property
    Public Property HalfMountedSectorizedCasing() As Boolean
        Get
            HalfMountedSectorizedCasing = Me.pbol_SectHalfMount
        End Get
        Set(ByVal value As Boolean)
            Me.pbol_SectHalfMount = value
        End Set
    End Property
    Public Property FullMountedSectorizedCasing() As Boolean
        Get
            FullMountedSectorizedCasing = Me.pbol_SectFullMount
        End Get
        Set(ByVal value As Boolean)
            Me.pbol_SectFullMount = value
        End Set
    End Property
    Public Property RotorDiameter() As Integer
        Get
            RotorDiameter = Me.pint_RotorDiam
        End Get
        Set(ByVal value As Integer)
            ' Negative diameters are ignored, leaving the last accepted value, which is 0 by
            ' default.
            If value >= 0 Then Me.pint_RotorDiam = value
        End Set
    End Property
#End Region


    Public Function getPrice(ByVal FileName As String) As Double
        ' The loaded list is switched only when the requested file name differs, so repeated calls
        ' for the same file do not reopen it. A failed open gives -1 before anything is summed.
        If pCurrentList.FileName <> FileName Then
            If Not pCurrentList.openFile(FileName, True) Then Return -1
        End If

        ' The price is a running sum of the selected options, and with nothing selected the result
        ' is 0. For example, Drainage priced at 120 and CoverPlates at 80 give 200.
        getPrice = 0

        If Me.pbol_Drainage Then
            ' A lookup of -1 or lower aborts the whole sum with -1, so one missing entry makes the
            ' total unavailable instead of too low. Drainage and the two sectorized-mount keys
            ' pass False as the last argument, and the other keys pass True.
            Dim tmp As Double = pCurrentList.getAccessoryPrice("Drainage", Me.pint_RotorDiam, False)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
        If Me.pbol_EClean16 Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice("EClean16", Me.pint_RotorDiam, True)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If

        If Me.pbol_DoubleBS Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice("DoubleBS", Me.pint_RotorDiam, True)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
        If Me.pbol_EdgeReinforcement Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice("EdgeRein", Me.pint_RotorDiam, True)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
        If Me.pbol_PowderCoatedCasing Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice("PowdCoat", Me.pint_RotorDiam, True)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
        If Me.pbol_SectHalfMount Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice("HalfMoun", Me.pint_RotorDiam, False)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
        If Me.pbol_SectFullMount Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice("FullMoun", Me.pint_RotorDiam, False)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
        If Me.pbol_CoverPlates Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice("CovPla", Me.pint_RotorDiam, True)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
        ' The "-" key marks an enum value with no priced entry, so i0 insulation and dcNone
        ' connections add nothing.
        Dim strKey As String
        Select Case Me.penu_Insulation
            Case Casing.Insulation.i50
                strKey = "Insul50"
            Case Else
                strKey = "-"
        End Select
        If strKey <> "-" Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice(strKey, pint_RotorDiam, True)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
        ' strKey is reused for the duct connection lookup once insulation has been handled.
        Select Case Me.penu_Ductconnections
            Case Casing.eDuctconnections.dc50
                strKey = "DuctC50"
            Case Else
                strKey = "-"
        End Select
        If strKey <> "-" Then
            Dim tmp As Double = pCurrentList.getAccessoryPrice(strKey, pint_RotorDiam, True)
            If tmp > -1 Then getPrice += tmp Else Return -1
        End If
    End Function
End Class
