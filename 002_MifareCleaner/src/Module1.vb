Module Module1
    Public Mifare As Boolean
    ''' <summary>
    ''' Indexed by sector number, 0 to 39: blocks 0 to 255 map to sectors 0 to 39 through
    ''' CalcSector.
    ''' </summary>
    Public SectorKeys(39) As String

    Public Function ConvertToASCII(ByVal Input As String) As String
        Dim sRet As String = ""
        Dim x As Short
        ' Input needs an even length, or the last Substring runs past the end.
        For x = 0 To Input.Length - 1 Step 2
            sRet &= Chr(Convert.ToByte(Input.Substring(x, 2), 16))
        Next
        ConvertToASCII = sRet
    End Function

    Function HexDec(ByVal HexData As String) As Double
        ' Purpose : Convert a hexadecimal string to decimal
        Dim iVal As Integer
        Dim iPos As Integer
        Dim iMultiplier As Integer
        Dim iDigit As Integer
        Dim dTotal As Double
        iVal = Len(HexData)
        iMultiplier = 0
        dTotal = 0
        For iPos = iVal To 1 Step -1
            ' Letters A-F land 7 past '9', so 'A' gives 65 - 48 - 7 = 10 and "1F" gives 31. Other
            ' characters are not rejected.
            iDigit = Asc(UCase(Mid(HexData, iPos, 1))) - 48
            If iDigit > 9 Then iDigit = iDigit - 7
            dTotal = dTotal + (iDigit * 16 ^ iMultiplier)
            iMultiplier = iMultiplier + 1
        Next
        HexDec = dTotal
    End Function

    Function CalcKeyBlock(ByVal MySectorNum As Integer) As Integer
        If MySectorNum < 32 Then
            ' Small sectors hold four blocks with the key block last, so sector 5 gives 23.
            CalcKeyBlock = MySectorNum * 4 + 3
        Else
            CalcKeyBlock = (MySectorNum - 32) * 16 + 128
        End If
    End Function

    Function CalcSector(ByVal MyBlockNumber As Integer) As Integer
        If MyBlockNumber < 128 Then
            CalcSector = Int(MyBlockNumber / 4)
        Else
            ' Int drops the fraction, so block 200 gives 72 / 16 = 4.5, then 4, then sector 36.
            CalcSector = Int(((MyBlockNumber - 128) / 16)) + 32
        End If
    End Function

    Function isKeyBlock(ByVal MyBlockNumber As Integer) As Boolean
        If MyBlockNumber < 128 Then
            If (MyBlockNumber + 1) Mod 4 = 0 Then
                isKeyBlock = True
            Else
                isKeyBlock = False
            End If
        Else
            ' The last of each 16-block sector, so 143 and 159 are key blocks and 128 is not.
            If (MyBlockNumber - 127) Mod 16 = 0 Then
                isKeyBlock = True
            Else
                isKeyBlock = False
            End If
        End If

    End Function

    Function String_to_bcd(ByVal input As String) As Byte()
        'Convert decimal string into bcd version
        ' by taking two digits at a time, left-shifting
        ' the first digit by 4 bits and adding the second
        ' digit to the right half. The string must have an
        ' even number of digits (2 per byte).
        Dim output(input.Length / 2 - 1) As Byte
        If (input.Length And 1) Then ' test low-order bit
            Throw New System.Exception( _
               "String must be of an even number of characters")
        Else
            Dim n As Integer = 0
            Dim i As Integer
            For i = 1 To input.Length Step 2
                ' "42" becomes &H42. Val yields 0 for a non-digit.
                output(n) = (Val(Mid(input, i, 1)) << 4) + Val(Mid(input, i + 1, 1))
                n = n + 1
            Next
        End If
        Return output
    End Function

    Function strtobyt(ByVal input As String) As Byte()
        strtobyt = System.Text.Encoding.Default.GetBytes(input)
    End Function


    Function HexStrtoByt(ByVal input As String) As Byte()
        Dim output(5) As Byte
        Dim x As Short

        If input.Length <> 12 Then
            Stop
        End If
        For x = 0 To 5
            output(x) = HexDec(input.Substring(x * 2, 2))
        Next
        Return output
    End Function

    Function StrByte(ByVal input As String) As Byte()
        Dim output(5) As Byte
        output(0) = &H0
        output(1) = &H0
        output(2) = &H0
        output(3) = &H0
        output(4) = &H0
        output(5) = &H0
        Return output
    End Function

    Function ByteToHexStr(ByVal input() As Byte) As String
        Dim sRet As String = ""
        For x As Integer = 0 To input.Length - 1
            ' Hex omits leading zeros, so &HA would be "A" without the padding.
            sRet = sRet & Hex(input(x)).PadLeft(2, "0")
        Next x
        Return sRet
    End Function

    Public Function StringToHex(ByVal input As String) As String
        Dim sRet As String = ""
        For x As Integer = 0 To input.Length - 1
            sRet = sRet & Hex(Asc(input.Substring(x, 1))).PadLeft(2, "0")
        Next
        Return sRet
    End Function

End Module
