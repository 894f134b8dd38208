''' <summary>
''' Turns encoded text or files back into plain text by undoing a byte shift driven by a seeded
''' pseudo-random sequence. Decode reads a raw format whose first four characters give the seed and
''' last two a checksum. Decode2 reads a Base64-style format, using the charset and pad constants,
''' with a six-character seed and a three-character checksum. The StringTo helpers turn those
''' headers into numbers, and DecodeFromFile and DecodeFromFile2 read a whole file and pass it to
''' the matching decoder. Failures are signalled by "-1", "-2" or an empty string.
''' </summary>
Module modDecode
    ''' <summary>
    ''' Standard Base64 alphabet; a character's zero-based position here is its 6-bit value, found
    ''' with InStr minus 1 so that absent characters give -1.
    ''' </summary>
    Private Const charset As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789abcdefghijklmnopqrstuvwxyz+/"
    Private Const pad As String = "="

    ''' <summary>
    ''' Reads four characters as a little-endian number, with the first character as the lowest
    ''' byte: codes 1,0,0,0 give 1 and codes 0,1,0,0 give 256.
    ''' </summary>
    Public Function StringToLong(ByVal s As String) As Integer
        StringToLong = (256 ^ 3 * Asc(Mid(s, 4, 1)) + _
            256 ^ 2 * Asc(Mid(s, 3, 1)) + _
            256 ^ 1 * Asc(Mid(s, 2, 1)) + _
            256 ^ 0 * Asc(Mid(s, 1, 1)))
    End Function

    ''' <summary>
    ''' Reads six alphabet characters as four little-endian bytes packed 6 bits per character.
    ''' Returns -1 if any character is outside the alphabet, or if the top byte would exceed 127,
    ''' which keeps the result a non-negative Integer. For example, "BAAAAA" has B=1, so the first
    ''' byte is 1*4+0 = 4 and the result is 4.
    ''' </summary>
    Public Function StringToLong2(ByVal s As String) As Integer
        Dim value As Integer
        Dim tempValue As Integer
        Dim iLeftover As Integer

        value = InStr(charset, Mid(s, 1, 1), CompareMethod.Binary) - 1
        If value = -1 Then GoTo Done

        tempValue = InStr(charset, Mid(s, 2, 1), CompareMethod.Binary) - 1
        If tempValue = -1 Then GoTo Done

        ' The first byte is all 6 bits of character 1 plus the top 2 bits of character 2; the low
        ' 4 bits carry into the next byte.
        value = value * 4 + tempValue \ 16

        iLeftover = tempValue Mod 16

        tempValue = InStr(charset, Mid(s, 3, 1), CompareMethod.Binary) - 1
        If tempValue = -1 Then GoTo Done
        value = value + (iLeftover * 16 + tempValue \ 4) * 256

        iLeftover = tempValue Mod 4

        tempValue = InStr(charset, Mid(s, 4, 1), CompareMethod.Binary) - 1
        If tempValue = -1 Then GoTo Done
        ' The fourth character's 6 bits complete the third byte together with the 2 bits left over
        ' from character 3.
        value = value + (iLeftover * 64 + tempValue) * (256 ^ 2)

        tempValue = InStr(charset, Mid(s, 5, 1), CompareMethod.Binary) - 1
        If tempValue = -1 Then GoTo Done

        iLeftover = InStr(charset, Mid(s, 6, 1), CompareMethod.Binary) - 1
        If iLeftover = -1 Or tempValue * 4 + iLeftover \ 16 > 127 Then GoTo Done

        value = value + (tempValue * 4 + iLeftover \ 16) * (256 ^ 3)

        StringToLong2 = value
        Exit Function
Done:
        StringToLong2 = -1
    End Function

    ''' <summary>
    ''' Two-character little-endian counterpart of StringToLong, used for the raw checksum.
    ''' </summary>
    Public Function StringToInteger(ByVal s As String) As Short
        StringToInteger = (256 ^ 1 * Asc(Mid(s, 2, 1)) + _
            256 ^ 0 * Asc(Mid(s, 1, 1)))
    End Function

    ''' <summary>
    ''' Three alphabet characters give two little-endian bytes, and the low 2 bits of the third
    ''' character are not part of the result. "BAA" gives 4, and any character outside the alphabet
    ''' gives -1.
    ''' </summary>
    Public Function StringToInteger2(ByVal s As String) As Short
        Dim value As Integer
        Dim tempValue As Integer
        Dim iLeftover As Integer
        value = InStr(charset, Mid(s, 1, 1), CompareMethod.Binary) - 1
        If value = -1 Then GoTo Done

        tempValue = InStr(charset, Mid(s, 2, 1), CompareMethod.Binary) - 1
        If tempValue = -1 Then GoTo Done

        value = value * 4 + tempValue \ 16

        iLeftover = tempValue Mod 16

        tempValue = InStr(charset, Mid(s, 3, 1), CompareMethod.Binary) - 1
        If tempValue = -1 Then GoTo Done
        value = value + (iLeftover * 16 + tempValue \ 4) * 256

        iLeftover = tempValue Mod 4

        StringToInteger2 = value
        Exit Function
Done:
        StringToInteger2 = -1
    End Function

    ''' <summary>
    ''' Scales the six-character value by 1/1000, so 12345 becomes 12.345; invalid input yields
    ''' -0.001.
    ''' </summary>
    Public Function StringToFloat2(ByVal s As String) As Double
        StringToFloat2 = StringToLong2(s) / 1000
    End Function

    ''' <summary>
    ''' An empty file skips the read and reaches ERR_HANDLER, so it returns "-1" just as a missing
    ''' or unreadable file does.
    ''' </summary>
    Public Function DecodeFromFile(ByVal Filnamn As String) As String
        On Error GoTo ERR_HANDLER
        If FileLen(Filnamn) <> 0 Then
            Dim sTemp As String
            FileOpen(1, Filnamn, OpenMode.Binary)
            sTemp = InputString(1, LOF(1))
            FileClose(1)
            Return Decode(sTemp)
        End If
ERR_HANDLER:
        DecodeFromFile = "-1"

        ' FileClose with no arguments closes every open file, releasing handle 1 if the failure
        ' happened after FileOpen.
        FileClose()
    End Function

    ''' <summary>
    ''' Same flow as DecodeFromFile, but for the Base64-style format.
    ''' </summary>
    Public Function DecodeFromFile2(ByVal Filnamn As String) As String
        On Error GoTo ERR_HANDLER
        If FileLen(Filnamn) <> 0 Then
            Dim sTemp As String
            FileOpen(1, Filnamn, OpenMode.Binary)
            sTemp = InputString(1, LOF(1))
            FileClose(1)
            Return Decode2(sTemp)
        End If
ERR_HANDLER:
        DecodeFromFile2 = "-1"

        FileClose()
    End Function

    ''' <summary>
    ''' Text of 6 characters or fewer returns empty, a checksum mismatch also returns empty, and a
    ''' runtime error returns "-2".
    ''' </summary>
    Public Function Decode(ByVal TextToDecode As String) As String
        Dim i As Integer, iRowValue As Integer, rowValue As Integer, checkValue As Integer
        Dim lSeed, lChecksum As Integer

        If Len(TextToDecode) <= 6 Then Return ""

        On Error GoTo ERR_HANDLER

        lSeed = StringToLong(Left(TextToDecode, 4))
        lChecksum = StringToInteger(Right(TextToDecode, 2))

        TextToDecode = Mid(TextToDecode, 5, Len(TextToDecode) - 6)

        ' Calling Rnd with a negative argument before Randomize resets the generator, so the
        ' offsets depend only on the seed and decoding reproduces the encoder's sequence.
        Rnd(-1)

        Randomize(lSeed)
        For i = 1 To Len(TextToDecode)
            ' The checksum sums the encoded characters modulo 32767, reading each one before the
            ' body is overwritten.
            checkValue = (checkValue + Asc(Mid(TextToDecode, i, 1))) Mod 32767
            iRowValue = Rnd() * 256
            rowValue = Asc(Mid(TextToDecode, i, 1)) - iRowValue
            ' Wraps the difference back into 0-255: encoded 10 minus offset 200 is -190, and
            ' adding 256 gives 66.
            While rowValue < 0 : rowValue = rowValue + 256 : End While
            Mid(TextToDecode, i, 1) = Chr(rowValue)
        Next i
        If checkValue <> lChecksum Then TextToDecode = ""

        Decode = TextToDecode
        Exit Function
ERR_HANDLER:
        Decode = "-2"

    End Function

    ''' <summary>
    ''' Inputs of 9 characters or fewer, or a bad header, return "-1"; a body character outside the
    ''' alphabet returns empty, and a runtime error returns "-2".
    ''' </summary>
    Public Function Decode2(ByVal TextToDecode As String) As String
        Dim i As Integer, j As Integer, tempValue As Integer, value As Integer, checkValue As Integer
        Dim lSeed, lChecksum As Integer

        If Len(TextToDecode) <= 9 Then Return "-1"

        On Error GoTo ERR_HANDLER

        lSeed = StringToLong2(Left(TextToDecode, 6))

        lChecksum = StringToInteger2(Right(TextToDecode, 3))

        If lSeed = -1 Or lChecksum = -1 Then Return "-1"

        TextToDecode = Mid(TextToDecode, 7, Len(TextToDecode) - 9)

        Decode2 = ""

        Rnd(-1)

        Randomize(lSeed)
        For i = 1 To Len(TextToDecode)
            ' Each group of four characters yields up to three bytes. checkValue carries the
            ' leftover low bits of one character into the next byte, and each output byte consumes
            ' one Rnd offset.
            Select Case (i - 1) Mod 4
                Case 0
                    value = InStr(charset, Mid(TextToDecode, i, 1), CompareMethod.Binary) - 1
                    If value = -1 Then
                        Return ""
                    End If
                Case 1
                    tempValue = Rnd() * 256
                    j = InStr(charset, Mid(TextToDecode, i, 1), CompareMethod.Binary) - 1
                    If j = -1 Then
                        Return ""
                    End If
                    value = value * 4 + j \ 16
                    checkValue = j Mod 16
                    value = value - tempValue
                    While value < 0 : value = value + 256 : End While
                    Decode2 = Decode2 & Chr(value)

                Case 2
                    tempValue = Rnd() * 256
                    ' A pad character ends decoding; if the leftover bits are nonzero, they are
                    ' shifted up and emitted as one final byte.
                    If Mid(TextToDecode, i, 1) <> pad Then
                        j = InStr(charset, Mid(TextToDecode, i, 1), CompareMethod.Binary) - 1
                        If j = -1 Then
                            Return ""
                        End If
                    Else
                        If checkValue > 0 Then
                            Decode2 = Decode2 & Chr(checkValue * 16)
                        End If
                        Exit For
                    End If
                    value = checkValue * 16 + j \ 4
                    value = value - tempValue
                    While value < 0 : value = value + 256 : End While
                    checkValue = j Mod 4
                    Decode2 = Decode2 & Chr(value)

                Case 3
                    tempValue = Rnd() * 256
                    If Mid(TextToDecode, i, 1) <> pad Then
                        value = InStr(charset, Mid(TextToDecode, i, 1), CompareMethod.Binary) - 1
                        If value = -1 Then
                            Return ""
                        End If
                    Else
                        If checkValue > 0 Then
                            Decode2 = Decode2 & Chr(checkValue * 64)
                        End If
                        Exit For
                    End If
                    value = checkValue * 64 + value
                    value = value - tempValue
                    While value < 0 : value = value + 256 : End While
                    Decode2 = Decode2 & Chr(value)

            End Select
        Next i
        checkValue = 0
        For i = 1 To Len(Decode2)
            checkValue = (checkValue + Asc(Mid(Decode2, i, 1))) Mod 32767
        Next i
        Return Decode2
ERR_HANDLER:
        Decode2 = "-2"
    End Function

End Module
