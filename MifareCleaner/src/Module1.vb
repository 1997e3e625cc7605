Module Module1
    Public Mifare As Boolean
    ''' <summary>
    ''' Indexed by sector number, 0 to 39: blocks 0 to 255 map to sectors 0 to 39 through
    ''' CalcSector.
    ''' </summary>
    Public SectorKeys(39) As String

    ''' <summary>
    ''' Usage: MifareCleaner [key ...]. Each key is the current key A of one sector, 12 hex digits,
    ''' in sector order; later sectors take the last key, and with none every sector takes
    ''' FFFFFFFFFFFF. Every sector of the card in the first reader whose key authenticates is reset
    ''' to the factory state, block 0 aside. Returns 0 when every sector was cleaned, 1 when a key
    ''' was refused, and 2 when there is no reader, no card or no Mifare card.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim reader As New clsFENLARIA
        Dim cardKind As clsFENLARIA.CardType
        Dim result As Integer = 0
        For sector As Integer = 0 To 39
            SectorKeys(sector) = If(args.Length = 0, "FFFFFFFFFFFF", args(Math.Min(sector, args.Length - 1)))
        Next
        Try
            reader.Reader = reader.CardReaders(0)
            reader.connectToCard(clsPCSC.SCARD_SHARE.SCARD_SHARE_EXCLUSIVE, clsPCSC.SCARD_PROTOCOL.SCARD_PROTOCOL_DEFAULT)
            cardKind = reader.FindCardType
        Catch ex As Exception
            Console.WriteLine("No card to clean: " & ex.Message)
            reader.endSession()
            Return 2
        End Try
        Mifare = cardKind = clsFENLARIA.CardType.Mifare1k OrElse cardKind = clsFENLARIA.CardType.Mifare4k
        If Not Mifare Then
            Console.WriteLine("The card in " & reader.Reader & " is not a Mifare 1K or 4K.")
            reader.endSession()
            Return 2
        End If
        For sector As Integer = 0 To CalcSector(If(cardKind = clsFENLARIA.CardType.Mifare1k, 63, 255))
            reader.TransmitApdu(reader.Validate_KeyA(HexStrtoByt(SectorKeys(sector))))
            If clsPCSC.APDUT1Response.Code(reader.TransmitApdu(reader.Authenticate_Key(CalcKeyBlock(sector), clsFENLARIA.KeyType.KeyA, 0))) <> &H9000 Then
                Console.WriteLine("Sector " & sector & ": key " & SectorKeys(sector) & " was refused; left as it was.")
                result = 1
                Continue For
            End If
            ' The data blocks run back from the key block to the previous sector's; block 0 stays.
            For block As Integer = CalcKeyBlock(sector) - 1 To 1 Step -1
                If isKeyBlock(block) Then Exit For
                reader.TransmitApdu(reader.Write_Binary(block, clsFENLARIA.ZeroData))
            Next
            reader.TransmitApdu(reader.Write_Binary(CalcKeyBlock(sector), reader.Sector_Config(clsFENLARIA.FFKeys, clsFENLARIA.StandardConfig, clsFENLARIA.FFKeys)))
            Console.WriteLine("Sector " & sector & ": cleaned.")
        Next
        reader.endSession()
        Return result
    End Function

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
            CalcKeyBlock = (MySectorNum - 32) * 16 + 143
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
