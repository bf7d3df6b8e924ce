''' <summary>
''' Holds shared helpers that bring strings to fixed widths and convert numbers between decimal,
''' hexadecimal and binary text. It also formats panel data as byte lists and converts UTC dates to
''' local time. The class holds no fields, so the functions share no state and can be called in any
''' order. Many routines use On Error, so bad input yields a partial, default or empty result
''' instead of an exception. The zero and blank padders fill on the left and keep the rightmost
''' characters, while PadN, Pad and the width-first Padblank fill on the right and keep the
''' leftmost.
''' </summary>
Friend Class Utils

#Region "      F U N C T I O N S"

    ''' <summary>
    ''' Right-pads with Chr(0) or truncates to exactly newlen characters. "AB" with 4 gives AB plus
    ''' two NULs, and "ABCDE" with 3 gives "ABC".
    ''' </summary>
    Shared Function PadN(processString As String, newlen As Short) As String
        Return Left(processString & StrDup(newlen, vbNullChar), newlen)
    End Function

    ''' <summary>
    ''' Left-pads with zeros and keeps the rightmost newLen characters, so "7" with 3 gives "007". A
    ''' longer input loses its leading characters: "12345" with 3 gives "345".
    ''' </summary>
    Public Shared Function ZiPad(iVal As String, newLen As Integer) As String
        Return Right$(StrDup(newLen, "0") & Format(iVal), newLen)
    End Function
    ''' <summary>
    ''' Left-pads and keeps the rightmost characters like ZiPad, but with spaces: "7" with 3 gives "
    ''' 7".
    ''' </summary>
    Public Shared Function Padblank(iVal As String, newLen As Integer) As String
        Return Right$(StrDup(newLen, " ") & Format(iVal), newLen)
    End Function
    ''' <summary>
    ''' This overload is told apart from the one above by argument types, with the width first.
    ''' Trailing spaces are trimmed, then the text is right-padded with spaces or cut to its first
    ''' swidth characters. "AB  " with 5 gives "AB   ".
    ''' </summary>
    Public Shared Function Padblank(ByRef swidth As Integer, ByRef pstr As String) As String
        Dim s As String
        Dim bstr As String = RTrim(pstr)
        If Len(bstr) < swidth Then
            s = bstr & Space(swidth - Len(bstr))
        Else
            s = Left(bstr, swidth)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Gives the same result as ZiPad, using Right instead of Right$.
    ''' </summary>
    Public Shared Function ZPad(iVal As String, newLen As Integer) As String
        Return Right(StrDup(newLen, "0") & Format(iVal), newLen)
    End Function

    ''' <summary>
    ''' Right-pads with spaces or truncates to exactly newLen characters: "AB" with 4 gives "AB  ".
    ''' </summary>
    Public Shared Function Pad(sVal As String, newLen As Integer) As String
        Return Left(sVal & Space(newLen), newLen)
    End Function

    ''' <summary>
    ''' Turns "10" to "15" into lower-case "a" to "f" and returns any other string unchanged.
    ''' calcden2hex uses it for digit values above 9.
    ''' </summary>
    Private Shared Function lcalc(remainder As String) As String
        'Function used for border conditions that usually result in the need to return
        'a letter instead of a number. Similar to switches. This is needed because of the
        'autocorrect.
        On Error GoTo Err
        Select Case remainder
            Case "10"
                remainder = "a"
            Case "11"
                remainder = "b"
            Case "12"
                remainder = "c"
            Case "13"
                remainder = "d"
            Case "14"
                remainder = "e"
            Case "15"
                remainder = "f"
        End Select
        Return remainder
Err:
    End Function

    ''' <summary>
    ''' For 0 to 255 the result is two hex digits. 26 gives First = 26 \ 16 = 1 and Second = 26 - 16
    ''' = 10, which lcalc turns into "a", giving "1a". Letters come out lower case, unlike
    ''' DecimalDoubleToHex.
    ''' </summary>
    Public Shared Function calcden2hex(den As String) As String
        'This function converts a decimal number to a hexadecimal number.

        On Error Resume Next
        Dim First As String = CStr(CLng(den) \ 16)

        If CDbl(First) > 9 Then
            First = lcalc(First)
        End If

        Dim Second As String = CStr(CDbl(den) - ((CLng(den) \ 16) * 16))

        If CDbl(Second) > 9 Then
            Second = lcalc(Second)
        End If

        Return String.Concat(First, Second)
    End Function

    ''' <summary>
    ''' Collects remainders of repeated division by 2 from the right, then left-pads to 8 digits, so
    ''' 5 gives "101" and then "00000101". A result longer than 8 digits, as for 256, falls to Case
    ''' Else and returns "00000000".
    ''' </summary>
    Public Shared Function calcdec2bin(ByRef DecimalNum As Long) As String
        On Error Resume Next
        Dim Num As Long = DecimalNum
        Dim bin As String = Trim(Str(Num Mod 2))

        Num = Num \ 2

        While Num <> 0
            bin = Trim(Str(Num Mod 2)) & bin
            Num = Num \ 2
        End While

        calcdec2bin = bin

        Select Case Len(bin)
            Case 8
                bin = bin
            Case 7
                bin = "0" & bin
            Case 6
                bin = "00" & bin
            Case 5
                bin = "000" & bin
            Case 4
                bin = "0000" & bin
            Case 3
                bin = "00000" & bin
            Case 2
                bin = "000000" & bin
            Case 1
                bin = "0000000" & bin
            Case Else
                bin = "00000000"
        End Select

        Return bin
    End Function

    ''' <summary>
    ''' Builds the same bit string as calcdec2bin, but with no Case Else a result longer than 8
    ''' digits is returned in full: 300 gives "100101100".
    ''' </summary>
    Public Shared Function calcdec2binFull(DecimalNum As Long) As String
        On Error Resume Next
        Dim Num As Long = DecimalNum
        Dim bin As String = Trim(Str(Num Mod 2))

        Num = Num \ 2

        While Num <> 0
            bin = Trim(Str(Num Mod 2)) & bin
            Num = Num \ 2
        End While

        calcdec2binFull = bin

        Select Case Len(bin)
            Case 8
                bin = bin
            Case 7
                bin = "0" & bin
            Case 6
                bin = "00" & bin
            Case 5
                bin = "000" & bin
            Case 4
                bin = "0000" & bin
            Case 3
                bin = "00000" & bin
            Case 2
                bin = "000000" & bin
            Case 1
                bin = "0000000" & bin
        End Select

        Return bin
    End Function

    ''' <summary>
    ''' Val reads the "&amp;H" prefix as hexadecimal, so "1F" gives 31.
    ''' </summary>
    Public Shared Function HexToDecimal(ByRef hex As String) As Decimal
        HexToDecimal = Val("&H" & hex)
    End Function

    ''' <summary>
    ''' Builds a positional sum with the most significant digit first: "1F" gives 1 * 16 + 15 = 31.
    ''' UCase lets lower-case digits through. Any other character makes the result 0, and an empty
    ''' string also gives 0.
    ''' </summary>
    Public Shared Function HexToDec(ByVal HexNum As String) As Long
        On Error GoTo HexToDecErr

        Dim i As Integer
        Dim digit As Integer
        Dim NumLen As Integer

        Dim sum As Long

        sum = 0
        NumLen = Len(HexNum)

        For i = 1 To NumLen
            digit = Asc(UCase(Mid(HexNum, i, 1)))

            Select Case digit
                Case 48 To 57       '0 - 9
                    sum = sum + (digit - Asc("0")) * 16 ^ (NumLen - i)
                Case 65 To 70       'A - F
                    sum = sum + (digit - Asc("A") + 10) * 16 ^ (NumLen - i)
                Case Else
                    ' not a valid hex number
                    Return 0
            End Select

        Next i

        Return sum

HexToDecErr:
    End Function

    ''' <summary>
    ''' Builds digits from the least significant up by repeated division by 16, reading each digit
    ''' from the fractional part of the quotient times 16. 255 / 16 = 15.9375, so 0.9375 * 16 = 15
    ''' gives "F"; then 15 / 16 gives another "F", for "FF" in upper case.
    ''' </summary>
    Public Shared Function DecimalDoubleToHex(myDouble As Double) As String
        On Error GoTo DecToHex_Err

        Dim OldNum As Double
        Dim newNum As Double

        Dim TempVal As Double

        Dim strHex As String = ""

        OldNum = myDouble

        ' The loop runs only while the value is positive, so 0 or a negative input returns an
        ' empty string rather than "0".
        Do While OldNum > 0

            TempVal = (OldNum / 16)

            newNum = Int(OldNum / 16)

            TempVal = (TempVal - newNum) * 16

            If TempVal = 15 Then
                strHex = "F" & strHex
            ElseIf TempVal = 14 Then
                strHex = "E" & strHex
            ElseIf TempVal = 13 Then
                strHex = "D" & strHex
            ElseIf TempVal = 12 Then
                strHex = "C" & strHex
            ElseIf TempVal = 11 Then
                strHex = "B" & strHex
            ElseIf TempVal = 10 Then
                strHex = "A" & strHex
            ElseIf TempVal = 9 Then
                strHex = "9" & strHex
            ElseIf TempVal = 8 Then
                strHex = "8" & strHex
            ElseIf TempVal = 7 Then
                strHex = "7" & strHex
            ElseIf TempVal = 6 Then
                strHex = "6" & strHex
            ElseIf TempVal = 5 Then
                strHex = "5" & strHex
            ElseIf TempVal = 4 Then
                strHex = "4" & strHex
            ElseIf TempVal = 3 Then
                strHex = "3" & strHex
            ElseIf TempVal = 2 Then
                strHex = "2" & strHex
            ElseIf TempVal = 1 Then
                strHex = "1" & strHex
            ElseIf TempVal = 0 Then
                strHex = "0" & strHex
            End If

            OldNum = newNum
        Loop

        Return strHex

DecToHex_Err:

        Return String.Empty

    End Function

    ''' <summary>
    ''' Returns the first byte of the UTF-16 little-endian encoding, which is the low byte of the
    ''' character code. "A" gives 65, and a character above 255 keeps only its low byte.
    ''' </summary>
    Public Shared Function AscB(value As Char) As Byte
        Return System.Text.Encoding.Unicode.GetBytes(CStr(value)).First()
    End Function

    ''' <summary>
    ''' Renders the low 32 bits as four 8-bit groups, separated by spaces unless removespaces is
    ''' set, and reverseones writes each bit inverted. 5 gives "00000000 00000000 00000000
    ''' 00000101", or "11111111 11111111 11111111 11111010" with reverseones.
    ''' </summary>
    Public Shared Function LongToBinary(long_value As Long, reverseones As Boolean, Optional removespaces As Boolean = False) As String
        On Error GoTo LongToBinary_Err

        Dim hex_string As String
        Dim i As Integer
        Dim value As Integer

        ' Return the binary representation.
        Dim bit_string As String = Nothing
        ' Get the integer's value as an unsigned binary
        ' string of digits 0 and/or 1.
        hex_string = Hex$(long_value)

        ' Pad to 8 digits.
        hex_string = Right$("0000000" & hex_string, 8)

        ' Walks the 8 hex digits from the right. The inner loop tests masks 1, 2, 4 and 8 while
        ' prepending, so each nibble ends up most significant bit first.
        For i = 8 To 1 Step -1
            ' Get the next digit and pad to 4 bits.
            value = CInt("&H" & Mid$(hex_string, i, 1))
            Dim pad As Integer = 1   'Start with 1
            Dim temp_string As String = ""

            ' Pad to 4 bits.
            For j As Integer = 3 To 0 Step -1
                If (value And pad) Then
                    If reverseones Then
                        temp_string = "0" & temp_string
                    Else
                        temp_string = "1" & temp_string
                    End If
                Else
                    If reverseones Then
                        temp_string = "1" & temp_string
                    Else
                        temp_string = "0" & temp_string
                    End If
                End If
                pad = pad * 2
            Next j
            ' Add the new hex digit's binary string
            ' value to the binary string.
            bit_string = temp_string & bit_string
        Next i


        If removespaces = True Then
            bit_string = Mid(bit_string, 1, 8) & Mid(bit_string, 9, 8) & Mid(bit_string, 17, 8) & Mid(bit_string, 25, 8)
        Else
            bit_string = Mid(bit_string, 1, 8) & " " & Mid(bit_string, 9, 8) & " " & Mid(bit_string, 17, 8) & " " & Mid(bit_string, 25, 8)
        End If


        Return bit_string

LongToBinary_Err:

        Return ""
    End Function

    ''' <summary>
    ''' Lists each character's AscB byte in decimal, separated by commas with none after the last:
    ''' "AB" gives "65,66". An empty string leaves the result as Nothing.
    ''' </summary>
    Public Shared Function ConvertPanelDataToAscValue(ByRef PanelData As String) As Object

        On Error Resume Next

        Dim bytearry As String
        bytearry = Nothing
        For i As Long = 1 To Len(PanelData)
            bytearry = bytearry & AscB(Mid(PanelData, i, 1)) & If(i = Len(PanelData), "", ",")
        Next
        Return bytearry
    End Function

    ''' <summary>
    ''' Walks the string like the decimal version but writes unpadded hex bytes, so "AB" gives
    ''' "41,42" and a character code of 10 gives "A", not "0A".
    ''' </summary>
    Public Shared Function ConvertPanelDataToHexValue(ByRef PanelData As String) As Object

        On Error Resume Next

        Dim bytearry As String
        bytearry = Nothing
        For i As Long = 1 To Len(PanelData)
            bytearry = bytearry & Hex(AscB(Mid(PanelData, i, 1))) & If(i = Len(PanelData), "", ",")
        Next
        ' The result also replaces the caller's string through ByRef, so the original text is lost
        ' after the call.
        PanelData = bytearry
        Return bytearry
    End Function

    ''' <summary>
    ''' Reads the string from its last character, doubling the weight at each step: "101" gives 1 *
    ''' 1 + 0 * 2 + 1 * 4 = 5.
    ''' </summary>
    Public Shared Function calcbin2den(bin As String) As String
        On Error Resume Next
        Dim Num As Integer = 0
        Dim lenbin As Integer
        Dim Ndigit As Integer
        Dim Increment As String = ""

        'Start with 0
        lenbin = 0
        'In x^0 position
        Ndigit = 1
        'Go thru the string
        While lenbin < Len(bin)
            'Increment position
            lenbin = lenbin + 1
            If lenbin > 1 Then Ndigit = Ndigit * 2
            'Get Digit
            Increment = Left(Right(bin, lenbin), 1)
            'Increment
            Num = Num + (Ndigit * CDbl(Increment))
        End While

        Return CStr(Num)
    End Function

    ''' <summary>
    ''' SpecifyKind marks the value as UTC whatever Kind it had, so even a local time is shifted by
    ''' the machine's offset.
    ''' </summary>
    Public Shared Function ConvertDateFromUTCDate(dateToConvert As Date) As Date
        Return TimeZoneInfo.ConvertTimeFromUtc([Date].SpecifyKind(dateToConvert, DateTimeKind.Utc), TimeZoneInfo.Local)
    End Function

#End Region
End Class
