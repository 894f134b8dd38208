''' <summary>
''' String and path helpers: fixed-width padding and truncation, splitting a path at its last
''' separator, a debug-only error message, and a splitting wrapper that fills a caller's array.
''' </summary>
Module modGeneral
    ''' <summary>
    ''' Side to pad or cut: Hoger works on the end of the text, Vanster on the start.
    ''' </summary>
    Public Enum Sida
        Hoger = 0
        Vanster = 1
    End Enum

    ''' <summary>
    ''' Forces exactly intAntal characters by padding, then truncating, on the chosen side:
    ''' exLen("abc", 5) gives "abc  ", and exLen("abcdef", 4, Sida.Vanster) gives "cdef".
    ''' </summary>
    Public Function exLen(ByVal strText As String, ByVal intAntal As Short, Optional ByVal enmKapsida As Sida = Sida.Hoger, Optional ByVal Tecken As Char = " "c) As String
        exLen = MaxLen(MinLen(strText, intAntal, enmKapsida, Tecken), intAntal, enmKapsida)
    End Function

    Public Function MaxLen(ByVal strText As String, ByVal intAntal As Short, Optional ByVal enmKapsida As Sida = Sida.Hoger) As String
        If Len(strText) > intAntal Then
            If enmKapsida = Sida.Hoger Then
                MaxLen = Left(strText, intAntal)
            Else
                MaxLen = Right(strText, intAntal)
            End If
        Else
            MaxLen = strText
        End If
    End Function

    Public Function MinLen(ByVal strText As String, ByVal intAntal As Short, Optional ByVal enmKapsida As Sida = sida.Hoger, Optional ByVal Tecken As Char = " "c) As String
        If Len(strText) < intAntal Then
            If enmKapsida = sida.Hoger Then
                MinLen = strText & New String(Tecken, intAntal - Len(strText))
            Else
                MinLen = New String(Tecken, intAntal - Len(strText)) & strText
            End If
        Else
            MinLen = strText
        End If
    End Function

    ''' <summary>
    ''' Returns everything up to and including the last backslash, so "dir\sub\f.txt" gives
    ''' "dir\sub\"; without a backslash the result is empty.
    ''' </summary>
    Function sepDir(ByVal Fil As String) As String
        Dim i, n As Integer

        Do
            i = n
            ' The loop stops when InStr returns 0, leaving i at the position of the last match.
            n = InStr(i + 1, Fil, "\")
        Loop While n
        sepDir = Left(Fil, i)
    End Function

    ''' <summary>
    ''' Returns the text after the last separator, or the whole string when there is none.
    ''' </summary>
    Function sepFil(ByVal Fil As String, Optional ByVal separator As String = "\") As String
        Dim i, n As Integer

        Do
            i = n
            n = InStr(i + 1, Fil, separator)
        Loop While n
        sepFil = Mid(Fil, i + 1)
    End Function

    ''' <summary>
    ''' Shows a message only in DEBUG builds, and only when err holds an error.
    ''' </summary>
    Public Sub traceErr(ByVal trying As String, ByVal err As ErrObject)
#If DEBUG Then
        If err.Number <> 0 Then
            MsgBox(trying & " (" & err.Number & ") " & err.Description)
        End If
#End If
    End Sub

    ''' <summary>
    ''' Results come back only through strParts.
    ''' </summary>
    Public Function Tokenize(ByRef strParts() As String, ByVal strSeparate As String, Optional ByVal strToken As String = "-", Optional ByVal intMaxParts As Short = -1, Optional ByVal bolTrimParts As Boolean = False, Optional ByVal dropRemainingParts As Boolean = False) As Integer
        Dim i As Integer

        If intMaxParts <> -1 Then
            If dropRemainingParts Then
                ' Splitting into one extra part and then cutting the array to intMaxParts discards
                ' the unsplit remainder; with fewer parts, ReDim Preserve pads the array with
                ' Nothing entries.
                strParts = Split(strSeparate, strToken, intMaxParts + 1)
                ReDim Preserve strParts(intMaxParts - 1)
            Else
                ' Without dropping, the last element holds the rest of the text, separators
                ' included.
                strParts = Split(strSeparate, strToken, intMaxParts)
            End If
        Else
            strParts = Split(strSeparate, strToken)
        End If

        If bolTrimParts Then
            For i = LBound(strParts) To UBound(strParts)
                strParts(i) = Trim(strParts(i))
            Next
        End If

        Return Nothing
    End Function

End Module
