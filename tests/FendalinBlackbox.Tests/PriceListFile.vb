Imports System.Globalization
Imports System.IO

' Writes price-list files as PriceList.openFile and modDecode.Decode2 read them: a 2090-character
' header and fixed-width sections, each byte raised by Visual Basic's Rnd and written in base 64
' with the file format's own charset.
Friend Module PriceListFile
    Private Const Charset As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789abcdefghijklmnopqrstuvwxyz+/"
    Private Const Base64 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"
    Private Const Seed As Integer = 4711

    Private Function ToCharset(ByVal bytes() As Byte) As String
        Return New String(Convert.ToBase64String(bytes).Select(Function(c) If(c = "="c, c, Charset(Base64.IndexOf(c)))).ToArray())
    End Function

    ' A number in 6 characters, as StringToLong2 reads it.
    Private Function Num(ByVal n As Integer) As String
        Return ToCharset(BitConverter.GetBytes(n)).Substring(0, 6)
    End Function

    ' A price in thousandths, as ReadFloat reads it.
    Private Function Price(ByVal p As Double) As String
        Return Num(CInt(p * 1000))
    End Function

    Function RotorRecord(ByVal material As String, ByVal diameter As Integer, ByVal p As Double) As String
        Return material.PadRight(16) & Num(diameter) & Price(p) & Space(4)
    End Function

    Function MotorRecord(ByVal name As String, ByVal p As Double) As String
        Return name.PadRight(8) & Price(p) & Space(2)
    End Function

    Function BNPRecord(ByVal diameter As Integer, ByVal p As Double) As String
        Return Num(diameter) & Price(p)
    End Function

    Function CasingRecord(ByVal type As String, ByVal side As Integer, ByVal p As Double) As String
        Return type.PadRight(4) & Num(side) & Price(p)
    End Function

    Function AccessoryRecord(ByVal name As String, ByVal diameter As Integer, ByVal p As Double) As String
        Return name.PadRight(8) & Num(diameter) & Price(p)
    End Function

    ''' <summary>
    ''' Writes a list dated on the given day to a new file and returns its path. Records go in
    ''' sorted order; the sections follow each other in the file's order.
    ''' </summary>
    Function Write(ByVal dated As Date, ByVal rotors() As String, ByVal motors() As String, ByVal bnps() As String, ByVal casings() As String, ByVal accessories() As String) As String
        Dim header() As Char = Space(2090).ToCharArray()
        Dim put = Sub(position As Integer, s As String) s.CopyTo(0, header, position - 1, s.Length)
        put(1, "A5B3")
        put(5, Num(1))
        put(11, dated.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture))
        put(27, "TEST")
        put(33, "EUR")
        put(134, "1")
        put(886, "0")

        Dim body As String = ""
        Dim sections = {(39, rotors), (51, motors), (111, bnps), (63, casings), (75, accessories), (87, New String() {}), (99, New String() {})}
        For Each section In sections
            Dim text As String = String.Concat(section.Item2)
            put(section.Item1, Num(2091 + body.Length))
            put(section.Item1 + 6, Num(text.Length))
            body &= text
        Next

        Rnd(-1)
        Randomize(Seed)
        Dim bytes() As Byte = (New String(header) & body).Select(Function(c) CByte((AscW(c) + CInt(Rnd() * 256)) Mod 256)).ToArray()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        File.WriteAllText(path, Num(Seed) & ToCharset(bytes) & "AAA")
        Return path
    End Function
End Module
