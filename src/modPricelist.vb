''' <summary>
''' Defines the price list error codes, maps each one to a message and raises them as Visual Basic
''' errors. ThrowError looks up the text through ErrorMessage and passes both to Err.Raise, so a
''' caller only needs the code. The nine codes run consecutively from vbObjectError + 1
''' (-2147221503) to vbObjectError + 9 (-2147221495), the range reserved for user-defined errors.
''' </summary>
Module modPricelist
    Public Const ErrorFileNotOpened As Integer = -2147221503
    Public Const ErrorStringLengthMissmatch As Integer = -2147221502
    Public Const ErrorInvalidMagic As Integer = -2147221501
    Public Const ErrorUnableToDecode As Integer = -2147221500
    Public Const ErrorNumericValueOutOfRange As Integer = -2147221499
    Public Const ErrorInvalidFileformat As Integer = -2147221498
    Public Const ErrorInvalidIndex As Integer = -2147221497
    Public Const ErrorEmptyOrNonExistingFile As Integer = -2147221496
    Public Const ErrorPricelistTooOld As Integer = -2147221495

    ''' <summary>
    ''' Codes are matched by exact value, so any number outside the nine constants, including zero
    ''' or a system error number, gets the undefined-error text.
    ''' </summary>
    Public Function ErrorMessage(ByVal Errornumber As Integer) As String
        Select Case Errornumber
            Case ErrorFileNotOpened
                Return "No file has not been loaded into the pricelistmodule."
            Case ErrorStringLengthMissmatch
                Return "Tried to convert the string to numeric. Length missmatch, the stringlength is not 4."
            Case ErrorInvalidMagic
                Return "Invalid magic in pricelistfile. The file does not seem to be a pricelist!"
            Case ErrorUnableToDecode
                Return "The program was unable to decode the pricelistfile. The file does not seem to be a pricelist!"
            Case ErrorNumericValueOutOfRange
                Return "The numeric value you tried to encode is out of range."
            Case ErrorInvalidFileformat
                Return "The file format doesn't comply to the file format description."
            Case ErrorInvalidIndex
                Return "The index you used does not exist!"
            Case ErrorEmptyOrNonExistingFile
                Return "The file is empty or does not exist."
            Case ErrorPricelistTooOld
                Return "The pricelist you try to load is too old. Please contact Torvotor to get an updated pricelist!"
            Case Else
                Return "An undefined error has occured."
        End Select
    End Function

    ''' <summary>
    ''' Err.Raise does not return, so callers never continue past this call. The source is always
    ''' "Fendalin.Pricelist".
    ''' </summary>
    Public Sub ThrowError(ByVal Errornumber As Integer)
        ' Because the message comes from ErrorMessage, an unknown number is still raised, carrying
        ' the generic undefined-error text.
        Err.Raise(Errornumber, "Fendalin.Pricelist", ErrorMessage(Errornumber))
    End Sub
End Module
