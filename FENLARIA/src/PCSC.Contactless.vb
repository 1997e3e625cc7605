' Builds command APDUs and reader escape commands for a contactless PC/SC reader, choosing between
' two encodings on each call. Each public dispatcher tests isPCSC2, which reads the _IFDVersion
' value captured by connectToCard: while that value is still 0 every request takes the FENLARIA
' path, and at or above the threshold it takes the SDI path. The key, read, write, authenticate
' and value methods only return APDURec values for the caller to transmit. The UID, ATS,
' baud-rate, retry, 848 kbps and RF-field members talk to the reader themselves through GetAtr,
' TransmitApdu or SCard_Control. The sector and block helpers convert numbers for a layout of 32
' four-block sectors followed by 8 sixteen-block sectors.
Imports System.Text

''' <summary>
''' Adds contactless card commands to clsPCSC. Beyond the base class it holds only two pieces of
''' state: the reader version that selects the encoding, and the flag that routes escape commands.
''' </summary>
Public Class clsFENLARIA
    Inherits clsPCSC

    ''' <summary>
    ''' Vendor IFD version, read in connectToCard as a 32-bit integer. A value of 0 means it has not
    ''' been read yet, and both isPCSC2 and Support_848KBPS treat 0 as the older reader path.
    ''' </summary>
    Private _IFDVersion As Integer = 0
    ''' <summary>
    ''' Default route for the two-argument SendEscapeCommand: False sends through SCard_Control,
    ''' True wraps the command in an APDU. The one-argument overload ignores this flag.
    ''' </summary>
    Dim _SendEscapeCommandsByApdu As Boolean = False

    Public Sub New()
        ' Changes the UI culture of whichever thread constructs the object, and the change stays
        ' on that thread after construction, so resource lookups there use the invariant culture.
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.InvariantCulture
    End Sub

#Region "Key objects"
    ''' <summary>
    ''' Each key getter builds a fresh 6-byte array, so a caller can modify the result without
    ''' changing what later calls return. Six bytes is the length every Validate builder requires.
    ''' </summary>
    Public Shared ReadOnly Property FFKeys() As Byte()
        Get
            Dim returnval() As Byte
            ReDim returnval(5)
            returnval(0) = &HFF
            returnval(1) = &HFF
            returnval(2) = &HFF
            returnval(3) = &HFF
            returnval(4) = &HFF
            returnval(5) = &HFF
            Return returnval
        End Get
    End Property
    Public Shared ReadOnly Property A0Keys() As Byte()
        Get
            Dim returnval() As Byte
            ReDim returnval(5)
            returnval(0) = &HA0
            returnval(1) = &HA1
            returnval(2) = &HA2
            returnval(3) = &HA3
            returnval(4) = &HA4
            returnval(5) = &HA5
            Return returnval
        End Get
    End Property
    Public Shared ReadOnly Property B0Keys() As Byte()
        Get
            Dim returnval() As Byte
            ReDim returnval(5)
            returnval(0) = &HB0
            returnval(1) = &HB1
            returnval(2) = &HB2
            returnval(3) = &HB3
            returnval(4) = &HB4
            returnval(5) = &HB5
            Return returnval
        End Get
    End Property
#End Region

#Region "Data objects"
    ''' <summary>
    ''' Sixteen bytes is the only length the Write_Binary builders accept, so this array and
    ''' ZeroData can be written directly as block content; each get returns a new array.
    ''' </summary>
    Public Shared ReadOnly Property FFData() As Byte()
        Get
            Dim returnval() As Byte
            ReDim returnval(15)
            returnval(0) = &HFF
            returnval(1) = &HFF
            returnval(2) = &HFF
            returnval(3) = &HFF
            returnval(4) = &HFF
            returnval(5) = &HFF
            returnval(6) = &HFF
            returnval(7) = &HFF
            returnval(8) = &HFF
            returnval(9) = &HFF
            returnval(10) = &HFF
            returnval(11) = &HFF
            returnval(12) = &HFF
            returnval(13) = &HFF
            returnval(14) = &HFF
            returnval(15) = &HFF
            Return returnval
        End Get
    End Property

    Public Shared ReadOnly Property ZeroData() As Byte()
        Get
            Dim returnval() As Byte
            ReDim returnval(15)
            returnval(0) = &H0
            returnval(1) = &H0
            returnval(2) = &H0
            returnval(3) = &H0
            returnval(4) = &H0
            returnval(5) = &H0
            returnval(6) = &H0
            returnval(7) = &H0
            returnval(8) = &H0
            returnval(9) = &H0
            returnval(10) = &H0
            returnval(11) = &H0
            returnval(12) = &H0
            returnval(13) = &H0
            returnval(14) = &H0
            returnval(15) = &H0
            Return returnval
        End Get
    End Property
#End Region

#Region "Sector Access configs"
    ''' <summary>
    ''' These 4-byte configurations are sized for the config slot, bytes 6 to 9, of Sector_Config;
    ''' as with the key arrays, each get returns a new array.
    ''' </summary>
    Public Shared ReadOnly Property OpenConfig() As Byte()
        Get
            Dim returnval() As Byte
            ReDim returnval(3)
            returnval(0) = &HFF
            returnval(1) = &H7
            returnval(2) = &H80
            returnval(3) = &H0
            Return returnval
        End Get
    End Property

    Public Shared ReadOnly Property StandardConfig() As Byte()
        Get
            Dim returnval() As Byte
            ReDim returnval(3)
            returnval(0) = &HFF
            returnval(1) = &H7
            returnval(2) = &H80
            returnval(3) = &H69
            Return returnval
        End Get
    End Property

    Public Shared ReadOnly Property ABConfig() As Byte()
        Get
            Dim returnval() As Byte
            ReDim returnval(3)
            returnval(0) = &H7F
            returnval(1) = &H7
            returnval(2) = &H88
            returnval(3) = &H0
            Return returnval
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Read by the two-argument SendEscapeCommand overload, which the ATS, baud-rate, retry-query
    ''' and FENLARIA 848 kbps escape calls use.
    ''' </summary>
    Public Property SendEscapeCommandsByApdu() As Boolean
        Get
            Return _SendEscapeCommandsByApdu
        End Get
        Set(ByVal value As Boolean)
            _SendEscapeCommandsByApdu = value
        End Set
    End Property

#Region "Key functions"

    ''' <summary>
    ''' Each dispatcher picks the SDI or FENLARIA builder through isPCSC2 and returns the APDU
    ''' unsent. Both builders throw FENLARIAException when the key is not exactly 6 bytes.
    ''' </summary>
    Public Function Validate_KeyA(ByVal keydata As Byte()) As clsPCSC.APDURec
        If Me.isPCSC2 = True Then
            Return SDIValidate_KeyA(keydata)
        Else
            Return FENLARIAValidate_KeyA(keydata)
        End If
    End Function

    Public Function Validate_KeyB(ByVal keydata As Byte()) As clsPCSC.APDURec
        If Me.isPCSC2 = True Then
            Return SDIValidate_KeyB(keydata)
        Else
            Return FENLARIAValidate_KeyB(keydata)
        End If
    End Function


    Public Function Validate_KeyFF(ByVal keydata As Byte()) As clsPCSC.APDURec
        If Me.isPCSC2 = True Then
            Return SDIValidate_KeyFF(keydata)
        Else
            Return FENLARIAValidate_KeyFF(keydata)
        End If
    End Function

    ''' <summary>
    ''' Neither builder has a case for KeyType.KeyFF, so for that key the key-type byte is not
    ''' assigned.
    ''' </summary>
    Public Function Validate_key(ByVal key As KeyType, ByVal keydata() As Byte) As clsPCSC.APDURec
        If Me.isPCSC2 = True Then
            Return SDIValidate_key(key, keydata)
        Else
            Return FENLARIAValidate_key(key, keydata)
        End If
    End Function

    ''' <summary>
    ''' Both builders narrow the block with CByte, so block must lie in 0–255 or an
    ''' OverflowException is raised.
    ''' </summary>
    Public Function Authenticate_Key(ByVal block As Integer, ByVal key As KeyType, ByVal keynumber As Integer) As clsPCSC.APDURec
        If Me.isPCSC2 = True Then
            Return SDIAuthenticate_Key(block, key)
        Else
            Return FENLARIAAuthenticate_Key(block, key)
        End If
    End Function

#End Region

#Region "Functions to get data, read or write"
    ''' <summary>
    ''' Unlike the APDU builders, this talks to the reader. The SDI path transmits FF CA 00 00 and
    ''' strips the status word; the FENLARIA path parses the UID out of the ATR.
    ''' </summary>
    Public Function Contactless_Card_UID() As Byte()
        If Me.isPCSC2 Then
            Return SDIContactless_Card_UID()
        Else
            Return FENLARIAContactless_Card_UID()
        End If

    End Function

    ''' <summary>
    ''' On the SDI path nothing is sent and True is returned. On the FENLARIA path the escape
    ''' command is sent and the card is reconnected.
    ''' </summary>
    Public Function Enable_Pupi_bytes() As Boolean
        If Me.isPCSC2 = True Then
            Return SDIEnable_Pupi_bytes()
        Else
            Return FENLARIAEnable_Pupi_bytes()
        End If
    End Function

    Public Function Get_ats() As Byte()
        If Me.isPCSC2 = True Then
            Return SDIGet_ats()
        Else
            Return FENLARIAGet_ats()
        End If
    End Function

    ''' <summary>
    ''' Returns the read command only, for the caller to transmit. FENLARIA puts the block in P1 and
    ''' SDI puts it in P2, both with Le 0.
    ''' </summary>
    Public Function Read_Binary(ByVal block As Integer) As clsPCSC.APDURec
        If Me.isPCSC2 = True Then
            Return SDIRead_Binary(block)
        Else
            Return FENLARIARead_Binary(block)
        End If
    End Function

    ''' <summary>
    ''' Both builders return Nothing for any data length other than 16, so a caller must check the
    ''' result before transmitting it.
    ''' </summary>
    Public Function Write_Binary(ByVal block As Integer, ByVal data() As Byte) As clsPCSC.APDURec
        If Me.isPCSC2 = True Then
            Return SDIWrite_Binary(block, data)
        Else
            Return FENLARIAWrite_Binary(block, data)
        End If
    End Function

    ''' <summary>
    ''' The two encodings carry the value differently: FENLARIA sends it as one byte, SDI as four
    ''' bytes from BitConverter.
    ''' </summary>
    Public Function ValueBlock(ByVal block As Integer, ByVal inc As Fenlaria.clsFENLARIA.ValueChange, ByVal value As Integer) As clsPCSC.APDURec
        If Me.isPCSC2 = True Then
            Return SDIValueBlock(block, inc, value)
        Else
            Return FENLARIAValueBlock(block, inc, value)
        End If
    End Function

    ''' <summary>
    ''' Both paths end in Support_848KBPS, which picks the encoding from _IFDVersion itself and
    ''' reports False while the version is 0.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)> _
    Public Property Enable_848KBPS() As Boolean
        Get
            If Me.isPCSC2 = True Then
                Return SDIEnable_848KBPS
            Else
                Return FENLARIAEnable_848KBPS
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.isPCSC2 = True Then
                SDIEnable_848KBPS = value
            Else
                FENLARIAEnable_848KBPS = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' True means the reader answered 0 to the retry escape, and the setter maps True and False to
    ''' argument bytes 0 and 1. When the control call fails, the SDI getter throws PcScException
    ''' while the FENLARIA getter returns False.
    ''' </summary>
    Public Property Contactless_Retries() As Boolean

        Get
            If Me.isPCSC2 = True Then
                Return SDIContactless_Retries
            Else
                Return FENLARIAContactless_Retries
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.isPCSC2 = True Then
                SDIContactless_Retries = value
            Else
                FENLARIAContactless_Retries = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both paths map the same reply bytes to rates; only the failure handling differs, baudunknown
    ''' on one path versus PcScException on the other.
    ''' </summary>
    Public ReadOnly Property BaudRate() As ContactlessBaudRate
        Get
            If Me.isPCSC2 Then
                Return SDIBaudRate
            Else
                Return FENLARIABaudRate
            End If
        End Get
    End Property

    ''' <summary>
    ''' Outside design mode the list always holds exactly one CardType; in design mode it is empty.
    ''' </summary>
    <System.ComponentModel.DefaultValue(CardType.Unknown), _
    System.ComponentModel.Description("Returns a collection of cardtype showing the functions of the card being used")> _
        Public ReadOnly Property FindCardFunctions() As Collections.ArrayList
        Get
            If Me.isPCSC2 Then
                Return SDIFindCardFunctions
            Else
                Return FENLARIAFindCardFunctions
            End If
        End Get
    End Property

    ''' <summary>
    ''' The FENLARIA path reads ATR byte 12, and the SDI path reads ATR bytes 13 and 14 as a
    ''' four-hex-digit code.
    ''' </summary>
    Public ReadOnly Property FindCardType() As CardType
        Get
            If Me.isPCSC2 Then
                Return SDIFindCardType
            Else
                Return FENLARIAFindCardType
            End If
        End Get
    End Property
#End Region
#Region "Development Version Commands"
    ''' <summary>
    ''' Use the validate key command to 
    ''' verify if the corresponding keys 
    ''' comply with the key type.
    ''' DLLs up until 3.2.2775.606 put the
    ''' key type in the P2 parameter, but this
    ''' is incorrect according to the PCSC specs
    ''' </summary>
    ''' <param name="keydata">The key data</param>
    Private Function FENLARIAValidate_KeyA(ByVal keydata As Byte()) As APDURec
        ' The Length test runs before anything is built, so a null keydata raises
        ' NullReferenceException rather than FENLARIAException.
        If keydata.Length <> 6 Then
            Throw New FENLARIAException("Keys must have 6 bytes")
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFC
        tmpAPDU.bINS = &H20
        ' P1 carries the key-type byte and P2 stays 0: 0x60 here, 0x61 in the KeyB builder and
        ' 0xFF in the FF builder. The SDI builders do the reverse, with P1 0 and the type in P2.
        tmpAPDU.bP1 = &H60
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLc = 6
        tmpAPDU.Data = keydata
        Return tmpAPDU
    End Function

    Private Function FENLARIAValidate_KeyB(ByVal keydata As Byte()) As APDURec
        If keydata.Length <> 6 Then
            Throw New FENLARIAException("Keys must have 6 bytes")
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFC
        tmpAPDU.bINS = &H20
        tmpAPDU.bP1 = &H61
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLc = 6
        tmpAPDU.Data = keydata
        Return tmpAPDU
    End Function

    Private Function FENLARIAValidate_KeyFF(ByVal keydata As Byte()) As APDURec
        If keydata.Length <> 6 Then
            Throw New FENLARIAException("Keys must have 6 bytes")
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFC
        tmpAPDU.bINS = &H20
        tmpAPDU.bP1 = &HFF
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLc = 6
        tmpAPDU.Data = keydata
        Return tmpAPDU
    End Function

    Private Function FENLARIAValidate_key(ByVal key As KeyType, ByVal keydata As Byte()) As APDURec
        If keydata.Length <> 6 Then
            Throw New FENLARIAException("Key must have 6 bytes")
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFC
        tmpAPDU.bINS = &H20

        ' With KeyType.KeyFF no case matches, so P1 is left unassigned here.
        Select Case key
            Case KeyType.KeyA
                tmpAPDU.bP1 = &H60
            Case KeyType.KeyB
                tmpAPDU.bP1 = &H61
        End Select
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLc = 6
        tmpAPDU.Data = keydata
        ' Assigning to the function name sets the return value, and since the function ends right
        ' after, it behaves like Return.
        FENLARIAValidate_key = tmpAPDU
    End Function

    ''' <summary>
    ''' Puts the key-type byte in bLe rather than in a data field and the block in P2; this command
    ''' carries no Data.
    ''' </summary>
    Private Function FENLARIAAuthenticate_Key(ByVal block As Integer, ByVal key As KeyType) As APDURec
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &H88
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = CByte(block)
        Select Case key
            Case KeyType.KeyA
                tmpAPDU.bLe = &H60
            Case KeyType.KeyB
                tmpAPDU.bLe = &H61
            Case KeyType.KeyFF
                tmpAPDU.bLe = &HFF
        End Select
        Return tmpAPDU
    End Function

    ''' <summary>
    ''' The block goes in P1 and P2 is 0. Le 0, in an ISO 7816 short APDU, asks for up to 256
    ''' response bytes.
    ''' </summary>
    Private Function FENLARIARead_Binary(ByVal block As Integer) As APDURec
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFC
        tmpAPDU.bINS = &HB0
        tmpAPDU.bP1 = CByte(block)
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLe = 0
        Return tmpAPDU
    End Function

    Private Function FENLARIAWrite_Binary(ByVal block As Integer, ByVal data() As Byte) As APDURec
        ' Only a 16-byte array gets past this test; every other length, including 4, returns
        ' Nothing. A null array raises NullReferenceException.
        If data.Length <> 16 Or data.Length = 4 Then
            Return Nothing
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFC
        tmpAPDU.bINS = &HD0
        tmpAPDU.bP1 = CByte(block)
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLc = CByte(data.Length)
        tmpAPDU.Data = data
        Return tmpAPDU
    End Function

    ''' <summary>
    ''' Both value and block are narrowed with CByte, so value must be 0–255. A value of 200 becomes
    ''' the single data byte 0xC8, while 300 raises OverflowException.
    ''' </summary>
    Private Function FENLARIAValueBlock(ByVal block As Integer, ByVal inc As ValueChange, ByVal value As Integer) As APDURec
        'Create an APDU structure,
        'create the command bytes required
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFC
        tmpAPDU.bINS = &HF0
        tmpAPDU.bP1 = CByte(block)
        ' P2 picks the operation: 0xC0 increments and 0xC1 decrements.
        Select Case inc
            Case ValueChange.decrement
                tmpAPDU.bP2 = &HC1
            Case ValueChange.increment
                tmpAPDU.bP2 = &HC0
        End Select
        tmpAPDU.bLc = &H2

        ' Data is [value, block], so the block appears both in P1 and in the data.
        tmpAPDU.Data = New Byte() {CByte(value), CByte(block)}
        Return tmpAPDU
    End Function

#End Region

#Region "Contactless commands"
    ''' <summary>
    ''' Builds a 16-byte block with key A at bytes 0–5, the config at bytes 6–9 and key B at bytes
    ''' 10–15. Example: Sector_Config(FFKeys, StandardConfig, FFKeys) gives six 0xFF bytes, then FF
    ''' 07 80 69, then six 0xFF bytes, which matches the length Write_Binary needs.
    ''' </summary>
    Public Function Sector_Config(ByVal keya() As Byte, ByVal config() As Byte, ByVal keyb() As Byte) As Byte()
        Dim returnval(15) As Byte
        ' Nulls are rejected first so that the Length tests below never dereference Nothing.
        If keya Is Nothing Or keyb Is Nothing Or config Is Nothing Then
            Throw New FENLARIAException("One of the key or the access configuration is missing!")
        End If
        If keya.Length <> 6 Or keyb.Length <> 6 Or config.Length <> 4 Then
            Throw New FENLARIAException("A key or the config is of the wrong length!")
        End If
        keya.CopyTo(returnval, 0)
        config.CopyTo(returnval, 6)
        keyb.CopyTo(returnval, 10)
        Return returnval
    End Function

    ''' <summary>
    ''' Sectors 0–31 hold 4 blocks starting at block 0, and sectors 32–39 hold 16 blocks starting at
    ''' block 128. Examples: (5, 2) gives 5*4+2 = 22, and (33, 1) gives 1*16+1+128 = 145.
    ''' </summary>
    Public Function SectorToBlock(ByVal sector As Integer, ByVal offset As Integer) As Integer
        Select Case sector
            Case 0 To 31
                If offset < 4 Then
                    Return sector * 4 + offset
                Else
                    Throw New FENLARIAException("This sector has a maximum offset of 3")
                End If
            Case 32 To 39
                If offset < 16 Then
                    Return ((sector - 32) * 16) + offset + 128
                Else
                    Throw New FENLARIAException("This sector has a maximum offset of 15")
                End If
            Case Else
                Throw New FENLARIAException("Mifares have a maximum sector number of 39")
        End Select
    End Function

    ''' <summary>
    ''' Returns the first block of a sector; for example, sector 32 gives 128.
    ''' </summary>
    Public Function SectorToBlock(ByVal sector As Integer) As Integer
        Return SectorToBlock(sector, 0)
    End Function

    ''' <summary>
    ''' Inverse of SectorToBlock. The \ operator truncates, so every block in a sector maps to that
    ''' sector: block 22 gives 22\4 = 5, and block 145 gives (17\16)+32 = 33.
    ''' </summary>
    Public Function BlockToSector(ByVal block As Integer) As Integer
        Select Case block
            Case 0 To 127
                Return block \ 4
            Case 128 To 255
                Return ((block - 128) \ 16) + 32
            Case Else
                Throw New FENLARIAException("Mifares have a maximum block number of 255")
        End Select
    End Function

    ''' <summary>
    ''' Gives the position inside the sector: 22 Mod 4 = 2, and (145−128) Mod 16 = 1. For blocks
    ''' 0–255, SectorToBlock(BlockToSector(b), BlockSectorOffset(b)) returns b.
    ''' </summary>
    Public Function BlockSectorOffset(ByVal block As Integer) As Integer
        Select Case block
            Case 0 To 127
                Return block Mod 4
            Case 128 To 255
                Return (block - 128) Mod 16
            Case Else
                Throw New FENLARIAException("Mifares have a maximum block number of 255")
        End Select
    End Function

    ''' <summary>
    ''' Returns 4 or 16, matching the offset limits that SectorToBlock enforces.
    ''' </summary>
    Public Function BlocksPerSector(ByVal sector As Integer) As Integer
        Select Case sector
            Case 0 To 31
                Return 4
            Case 32 To 39
                Return 16
            Case Else
                Throw New FENLARIAException("Mifares have a maximum sector number of 39")
        End Select
    End Function

    ''' <summary>
    ''' Requires an ATR of at least 21 bytes. Byte 11 must hold an ASCII 'A' or 'B', and that letter
    ''' decides where the length byte and the UID sit.
    ''' </summary>
    Private Function FENLARIAContactless_Card_UID() As Byte()
        Dim tmpBuffer As Byte() = GetAtr()
        Dim UIDlen As Integer
        Dim UIDpos As Integer
        If tmpBuffer.Length < 21 Then
            Throw New FENLARIAException("Reader does not have PUPI bytes enabled")
        End If
        ' Example: if byte 11 is 'A' and byte 13 is 4, the UID is bytes 14–17. For 'B', the length
        ' is at byte 12 and the UID starts at byte 13.
        Select Case tmpBuffer(11)
            Case AscW("A")
                'Mifare type card
                UIDlen = tmpBuffer(13)
                UIDpos = 14
            Case AscW("B")
                UIDlen = tmpBuffer(12)
                UIDpos = 13
            Case Else
                Throw New FENLARIAException("Could not determine card Type A or B")
        End Select
        ' A zero length would make ReDim produce an empty array, so this case is rejected with an
        ' exception instead.
        If UIDlen < 1 Then
            Throw New FENLARIAException("Card ATR does not contain a valid UID")
        End If
        ' The function name doubles as the result variable: ReDim sizes it to UIDlen bytes and
        ' Array.Copy fills it. Array.Copy throws if UIDpos + UIDlen runs past the end of the ATR.
        ReDim FENLARIAContactless_Card_UID(UIDlen - 1)
        Array.Copy(tmpBuffer, UIDpos, FENLARIAContactless_Card_UID, 0, UIDlen)
    End Function

    ''' <summary>
    ''' Sends a one-byte escape holding the GET_ATS code along the route chosen by
    ''' SendEscapeCommandsByApdu.
    ''' </summary>
    Private Function FENLARIAGet_ats() As Byte()
        Dim bytArray() As Byte = {CCID_ESCAPE.READER_CNTLESS_GET_ATS}
        Dim resultbuff(100) As Byte
        ' On the APDU route, resultbuff is replaced with the reply minus its status word. On the
        ' SCard_Control route, the 101-byte buffer is handed to SCard_Control as it is.
        Dim result As Boolean = SendEscapeCommand(bytArray, resultbuff)
        If result = True Then
            Dim ArrayItem As Byte
            Dim x As New System.Text.StringBuilder()
            For Each ArrayItem In resultbuff
                x.Append(ArrayItem.ToString("X2", System.Globalization.CultureInfo.CurrentCulture))
                x.Append(" ")
            Next
            ' The hex dump goes only to Debug output, which is dropped from builds without DEBUG
            ' defined.
            Debug.WriteLine(x.ToString)
            Return resultbuff
        End If
        ' Failure returns an empty array, not Nothing, so callers can test Length.
        Return New Byte() {}
    End Function

    ''' <summary>
    ''' This overload always goes by APDU and discards the reply, whatever SendEscapeCommandsByApdu
    ''' says.
    ''' </summary>
    Public Function SendEscapeCommand(ByVal command As Byte()) As Boolean
        Return Me.SendEscapeCommand(command, New Byte() {}, True)
    End Function

    ''' <summary>
    ''' ByRef lets the APDU route replace returnvalue with a new, trimmed array.
    ''' </summary>
    Public Function SendEscapeCommand(ByVal command As Byte(), ByRef returnvalue As Byte()) As Boolean
        Return Me.SendEscapeCommand(command, returnvalue, _SendEscapeCommandsByApdu)
    End Function

    Public Function SendEscapeCommand(ByVal command As Byte(), ByRef returnvalue As Byte(), ByVal ByApdu As Boolean) As Boolean
        If ByApdu = True Then
            Return Me.SendEscapeCommandByApdu(command, returnvalue)
        Else
            Return SendEscapeCommandScardControl(command, returnvalue)
        End If
    End Function

    ''' <summary>
    ''' Success means SCard_Control returned 0; the reply is left in returnvalue as SCard_Control
    ''' filled it.
    ''' </summary>
    Private Function SendEscapeCommandScardControl(ByVal command As Byte(), ByRef returnvalue As Byte()) As Boolean
        Dim result As Integer = SCard_Control(IOCTL.IOCTL_SMARTCARD_CCID_ESCAPE, command, returnvalue)
        Return result = 0
    End Function

    Private Function SendEscapeCommandByApdu(ByVal command As Byte(), ByRef returnvalue As Byte()) As Boolean
        ' A null or empty command returns False without touching returnvalue.
        If command Is Nothing Then Return False
        If command.Length <= 0 Then Return False
        Dim escapeapdu As New clsPCSC.APDURec
        ' The class byte is 0xFF on PC/SC 2 readers and 0xFD otherwise. INS 0xCC with P1 and P2 at
        ' 0 forms the wrapper, and Data carries the raw escape bytes.
        escapeapdu.bCLa = CByte(IIf(Me.isPCSC2(), &HFF, &HFD))
        escapeapdu.bINS = &HCC
        escapeapdu.bP1 = 0
        escapeapdu.bP2 = 0
        ' CByte limits the command to 255 bytes; a longer command raises OverflowException.
        escapeapdu.bLc = CByte(command.Length)
        escapeapdu.Data = command
        Dim transmitresult As Byte() = Me.TransmitApdu(escapeapdu)
        If transmitresult.Length >= 2 Then
            ' 144 is 0x90, the SW1 byte of a success status. Example: the reply 01 02 90 00 has
            ' UBound 3 and byte 2 is 0x90, so returnvalue becomes 01 02.
            If transmitresult(UBound(transmitresult) - 1) = 144 Then
                returnvalue = transmitresult
                ReDim Preserve returnvalue(UBound(returnvalue) - 2)
                Return True
            Else
                ' ReDim to −1 yields an empty array, so a failed status never leaves old data in
                ' returnvalue.
                ReDim returnvalue(-1)
                Return False
            End If
        End If
        ' A reply shorter than two bytes returns False and leaves returnvalue as the caller passed
        ' it.
        Return False
    End Function

#Region "Older Version Commands"

    Private Function FENLARIAEnable_Pupi_bytes() As Boolean

        ' Argument 1 goes out through the one-argument overload, so this escape always travels by
        ' APDU.
        Me.SendEscapeCommand(New Byte() {CCID_ESCAPE.READER_CNTLESS_PUPI, 1})
        ' The reconnect follows the escape, so later ATR reads, such as the one in
        ' FENLARIAContactless_Card_UID, come from a fresh connection.
        Me.ReconnectToCard()
        Return True
    End Function

    Private Property FENLARIAContactless_Retries() As Boolean

        Get
            ' In design mode, or when Context is 0, the reader is not queried and False is
            ' returned.
            If Me.DesignMode = True OrElse Me.Context = 0 Then
                Return False
            End If
            Dim retvalue As Byte() = New Byte(100) {}
            ' The getter sends 0xFF as the argument, while the setter sends 0 or 1; a first reply
            ' byte of 0 reads as True.
            Dim result As Boolean = SendEscapeCommand(New Byte() {CCID_ESCAPE.READER_DISABLE_CNTLESS_RETRIES, &HFF}, retvalue)
            If result = True Then
                If retvalue(0) = 0 Then

                    Return True
                Else

                    Return False
                End If
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.DesignMode = True OrElse Me.Context = 0 Then
                Exit Property
            End If
            Dim retvalue As Byte() = New Byte(100) {}
            Dim bytArray() As Byte
            If value = True Then
                bytArray = New Byte() {CCID_ESCAPE.READER_DISABLE_CNTLESS_RETRIES, &H0}
            Else
                bytArray = New Byte() {CCID_ESCAPE.READER_DISABLE_CNTLESS_RETRIES, &H1}
            End If
            ' The one-argument SendEscapeCommand always uses the APDU route, unlike the getter,
            ' which follows SendEscapeCommandsByApdu.
            SendEscapeCommand(bytArray)
        End Set
    End Property

    ''' <summary>
    ''' Chooses the encoding from _IFDVersion using the same threshold as isPCSC2. With version 0,
    ''' nothing is sent and False comes back.
    ''' </summary>
    Private Function Support_848KBPS(ByVal value As Byte) As Boolean
        If _IFDVersion <> 0 Then
            If _IFDVersion >= 117440512 Then
                Return SDISupport_848KBPS(value)
            Else
                Return FENLARIASupport_848KBPS(value)
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the escape succeeds and the first reply byte is 1.
    ''' </summary>
    Private Function FENLARIASupport_848KBPS(ByVal value As Byte) As Boolean
        If Me.DesignMode = True Then
            Return False
        End If
        Dim bytArray() As Byte = {CCID_ESCAPE.READER_CNTLESS_848KBPS, value}
        Dim resultbuff(100) As Byte
        Dim result As Boolean = SendEscapeCommand(bytArray, resultbuff)
        If result = True Then
            ' GetLowerBound(0) is 0 for VB arrays, so this reads the first reply byte.
            Return (resultbuff(resultbuff.GetLowerBound(0))) = 1
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The getter sends 0xFF and the setter sends 0 or 1; the setter's result is discarded.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)> _
     Private Property FENLARIAEnable_848KBPS() As Boolean
        Get
            If Me.DesignMode Then Return False

            Return Support_848KBPS(&HFF)
        End Get
        Set(ByVal value As Boolean)
            If Me.DesignMode Then Return

            If value = False Then
                Support_848KBPS(0)
            Else
                Support_848KBPS(1)
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The baud-rate properties return these values. baudunknown appears only when the FENLARIA
    ''' escape fails, and Asynchronous covers design mode and any reply byte that is not recognised.
    ''' </summary>
    Public Enum ContactlessBaudRate
        baudunknown = &H0
        baud106kbps = &H1
        baud212kbps = &H2
        baud424kbps = &H3
        baud848kbps = &H4
        Asynchronous = &H5
    End Enum

    Public ReadOnly Property FENLARIABaudRate() As ContactlessBaudRate
        Get
            If Me.DesignMode = True Then
                Return ContactlessBaudRate.Asynchronous
            End If
            Dim bytArray() As Byte = {CCID_ESCAPE.READER_CNTLESS_BAUDRATE}
            Dim returnarray(100) As Byte
            ' On the SCard_Control route, returnarray keeps its 101-byte size. On the APDU route
            ' it is replaced with the reply minus its status word.
            Dim result As Boolean = SendEscapeCommand(bytArray, returnarray)
            If result = True Then
                Dim ArrayItem As Byte
                Dim x As New System.Text.StringBuilder("Baudrate register is ")
                For Each ArrayItem In returnarray
                    x.Append(ArrayItem.ToString("X2", System.Globalization.CultureInfo.CurrentCulture))
                    x.Append(" ")
                Next
                Debug.WriteLine(x.ToString)
                Select Case returnarray(0)
                    Case &H0
                        'Returned &H0 for 106KBPS
                        Return ContactlessBaudRate.baud106kbps
                    Case &H11
                        'Returned &H11 for 212KBPS
                        Return ContactlessBaudRate.baud212kbps
                    Case &H22
                        'Returned &H22 for 424KBPS
                        Return ContactlessBaudRate.baud424kbps
                    Case &H33
                        'Returned &H33 for 848KBPS
                        Return ContactlessBaudRate.baud848kbps
                    Case Else
                        Return ContactlessBaudRate.Asynchronous
                End Select
            Else
                Return ContactlessBaudRate.baudunknown
            End If
        End Get
    End Property

    <System.ComponentModel.Description("Returns the type of card being used")> _
    Public ReadOnly Property FENLARIAFindCardType() As CardType
        Get
            If Me.DesignMode Then Return CardType.Unknown
            ' Atr(12) throws IndexOutOfRangeException for an ATR of 12 bytes or fewer. The values
            ' 136 (0x88) and 24 (0x18) sit alongside 8 and 56 as exact matches.
            Dim Atr() As Byte = GetAtr()
            Select Case Atr(12)
                Case 8, 136
                    Return CardType.Mifare1k
                Case 56, 24
                    Return CardType.Mifare4k
                Case (40)
                    Return CardType.JCOP
                Case (0)
                    Return CardType.UltraLite
                Case Else
                    Return CardType.Unknown
            End Select
        End Get
    End Property

    <System.ComponentModel.DefaultValue(CardType.Unknown), _
    System.ComponentModel.Description("Returns a collection of cardtype showing the functions of the card being used")> _
    Public ReadOnly Property FENLARIAFindCardFunctions() As Collections.ArrayList
        Get
            If Not (Me.DesignMode) Then
                Dim lstFunctions As New Collections.ArrayList
                Dim Atr() As Byte = GetAtr()
                Dim fnctn As Byte = Atr(12)

                ' Tests bits of ATR byte 12 rather than exact values. Examples: 0x18 has both 0x08
                ' and 0x10 set and gives Mifare4k; 0x08 gives Mifare1k; 0x20 gives ISO14443; 0x00
                ' gives Unknown.
                If (fnctn And &H8) = &H8 Then
                    If (fnctn And &H10) = &H10 Then
                        lstFunctions.Add(CardType.Mifare4k)
                    Else
                        lstFunctions.Add(CardType.Mifare1k)
                    End If
                Else
                    If (fnctn And &H20) = &H20 Then
                        lstFunctions.Add(CardType.ISO14443)
                    Else
                        lstFunctions.Add(CardType.Unknown)
                    End If

                End If
                Return lstFunctions
            Else
                Return New Collections.ArrayList
            End If
        End Get
    End Property

#End Region

#Region "PCSC 2 Commands"
    ''' <summary>
    ''' Same layout as the FENLARIA builders, except with CLA 0xFF, INS 0x82, P1 0 and the key type
    ''' in P2.
    ''' </summary>
    Private Function SDIValidate_KeyA(ByVal keydata As Byte()) As APDURec
        If keydata.Length <> 6 Then
            Throw New FENLARIAException("Keys must have 6 bytes")
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &H82
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = &H60
        tmpAPDU.bLc = 6
        tmpAPDU.Data = keydata
        Return tmpAPDU
    End Function

    Private Function SDIValidate_KeyB(ByVal keydata As Byte()) As APDURec
        If keydata.Length <> 6 Then
            Throw New FENLARIAException("Keys must have 6 bytes")
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &H82
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = &H61
        tmpAPDU.bLc = 6
        tmpAPDU.Data = keydata
        Return tmpAPDU
    End Function

    Private Function SDIValidate_KeyFF(ByVal keydata As Byte()) As APDURec
        If keydata.Length <> 6 Then
            Throw New FENLARIAException("Keys must have 6 bytes")
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &H82
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = &HFF
        tmpAPDU.bLc = 6
        tmpAPDU.Data = keydata
        Return tmpAPDU
    End Function

    Private Function SDIValidate_key(ByVal key As KeyType, ByVal keydata As Byte()) As APDURec
        If keydata.Length <> 6 Then
            Throw New FENLARIAException("Key must have 6 bytes")
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &H82
        tmpAPDU.bP1 = &H0
        Select Case key
            Case KeyType.KeyA
                tmpAPDU.bP2 = &H60
            Case KeyType.KeyB
                tmpAPDU.bP2 = &H61
        End Select
        tmpAPDU.bLc = 6
        ' keydata is already 6 bytes here, so ReDim Preserve only copies it into a new array of
        ' the same length; the caller's own array is not the one stored in the APDU.
        ReDim Preserve keydata(5)
        tmpAPDU.Data = keydata
        Return tmpAPDU
    End Function

    ''' <summary>
    ''' Puts the authentication parameters in a 5-byte data field: a fixed 1, a fixed 0, the block
    ''' as one byte, the key-type byte, and a fixed 1. Example: block 4 with KeyA gives 01 00 04 60
    ''' 01. bLc is computed from the field, so it is 5.
    ''' </summary>
    Public Function SDIAuthenticate_Key(ByVal block As Integer, ByVal Key As KeyType) As clsPCSC.APDURec
        Dim keybyte As Byte
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &H86
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = &H0
        keybyte = 0
        Select Case Key
            Case KeyType.KeyA
                keybyte = &H60
            Case KeyType.KeyB
                keybyte = &H61
            Case KeyType.KeyFF
                keybyte = &HFF
        End Select
        tmpAPDU.Data = New Byte() {1, 0, CByte(block), keybyte, 1}
        tmpAPDU.bLc = CByte(tmpAPDU.Data.Length)
        Return tmpAPDU
    End Function

    ''' <summary>
    ''' Puts the block in P2 and the key-type byte in bLc, then sizes Data from bLc; KeyA, for
    ''' example, gives 0x60 = 96 zero bytes.
    ''' </summary>
    Private Function SDIAuthenticate_Key2(ByVal block As Integer, ByVal key As KeyType) As APDURec
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &H86
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = CByte(block)
        Select Case key
            Case KeyType.KeyA
                tmpAPDU.bLc = &H60
            Case KeyType.KeyB
                tmpAPDU.bLc = &H61
            Case KeyType.KeyFF
                tmpAPDU.bLc = &HFF
        End Select
        ReDim tmpAPDU.Data(tmpAPDU.bLc - 1)
        Return tmpAPDU
    End Function

    ''' <summary>
    ''' Same read as FENLARIARead_Binary, but with CLA 0xFF and the block moved to P2.
    ''' </summary>
    Private Function SDIRead_Binary(ByVal block As Integer) As APDURec
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &HB0
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = CByte(block)
        tmpAPDU.bLe = 0
        Return tmpAPDU
    End Function

    ''' <summary>
    ''' Same length rule as FENLARIAWrite_Binary, with INS 0xD6 and the block in P2.
    ''' </summary>
    Private Function SDIWrite_Binary(ByVal block As Integer, ByVal data() As Byte) As APDURec
        If data.Length <> 16 Or data.Length = 4 Then
            Return Nothing
        End If
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &HD6
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = CByte(block)
        tmpAPDU.bLc = CByte(data.Length)
        tmpAPDU.Data = data
        Return tmpAPDU
    End Function

    ''' <summary>
    ''' Data is [op, block, four value bytes], and op 0xC1 decrements while 0xC0 increments.
    ''' BitConverter follows machine byte order, so on a little-endian machine an increment of 5 on
    ''' block 8 gives C0 08 05 00 00 00. Unlike the FENLARIA builder, value may be any Integer.
    ''' </summary>
    Private Function SDIValueBlock(ByVal block As Integer, ByVal inc As ValueChange, ByVal value As Integer) As APDURec
        Dim tmpAPDU As New APDURec
        Dim valuebytes As Byte() = BitConverter.GetBytes(value)
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &HF0
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = CByte(block)
        tmpAPDU.bLc = 6
        tmpAPDU.Data = New Byte() {CByte(IIf(inc = ValueChange.decrement, &HC1, &HC0)), CByte(block), 0, 0, 0, 0}
        ' CopyTo at index 2 exactly fills the four zero placeholders at the end of Data.
        valuebytes.CopyTo(tmpAPDU.Data, 2)
        Return tmpAPDU
    End Function

    Private Function SDIContactless_Card_UID() As Byte()
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &HCA
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLe = 0
        Dim result As Byte() = TransmitApdu(tmpAPDU)
        ' Strips the two status bytes: the reply 04 A1 B2 C3 90 00 becomes 04 A1 B2 C3. A two-byte
        ' reply becomes empty, and a shorter reply is returned unchanged.
        If result.Length >= 2 Then
            ReDim Preserve result(result.Length - 3)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Uses the same escape code as FENLARIAGet_ats, wrapped directly in an FF CC APDU whatever
    ''' SendEscapeCommandsByApdu says, and trims the status word the same way
    ''' SDIContactless_Card_UID does.
    ''' </summary>
    Private Function SDIGet_ats() As Byte()
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &HCC
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLc = 1
        Dim result As Byte()
        tmpAPDU.Data = New Byte() {CCID_ESCAPE.READER_CNTLESS_GET_ATS}
        result = TransmitApdu(tmpAPDU)
        If result.Length >= 2 Then
            ReDim Preserve result(result.Length - 3)
        End If
        Return result
    End Function

    Private Function SDIEnable_Pupi_bytes() As Boolean
        ' No command is sent on this path; the method always reports True.
        Return True
    End Function

    ''' <summary>
    ''' Always uses SCard_Control, whatever SendEscapeCommandsByApdu says, and turns a non-zero
    ''' result into a PcScException carrying its error text.
    ''' </summary>
    Private Property SDIContactless_Retries() As Boolean
        Get
            If Me.DesignMode = True OrElse Me.Context = 0 Then
                Return False
            End If
            Dim retvalue As Byte() = New Byte(100) {}
            Dim bytArray() As Byte = {CCID_ESCAPE.READER_DISABLE_CNTLESS_RETRIES, &HFF}
            Dim result As Integer = SCard_Control(IOCTL.IOCTL_SMARTCARD_CCID_ESCAPE, bytArray, retvalue)
            If result = 0 Then
                Return retvalue(retvalue.GetLowerBound(0)) = 0
            Else
                Dim errmsg As New clsPCSC.clsErrorMessage(result)
                Throw New clsPCSC.PcScException(errmsg.errMessage, result)
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.DesignMode = True OrElse Me.Context = 0 Then
                Exit Property
            End If
            Dim retvalue As Byte() = New Byte(100) {}
            Dim bytArray() As Byte
            If value = True Then
                bytArray = New Byte() {CCID_ESCAPE.READER_DISABLE_CNTLESS_RETRIES, &H0}
            Else
                bytArray = New Byte() {CCID_ESCAPE.READER_DISABLE_CNTLESS_RETRIES, &H1}
            End If
            Dim result As Integer = SCard_Control(IOCTL.IOCTL_SMARTCARD_CCID_ESCAPE, bytArray, retvalue)
            If result <> 0 Then
                Dim errmsg As New clsPCSC.clsErrorMessage(result)
                Throw New clsPCSC.PcScException(errmsg.errMessage, result)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sends the 848 kbps escape wrapped in FF CC. The reply is not trimmed, so result(0) is its
    ''' first byte, and True means that byte is 1.
    ''' </summary>
    Private Function SDISupport_848KBPS(ByVal value As Byte) As Boolean
        If Me.DesignMode Then Return False
        Dim tmpAPDU As New APDURec
        tmpAPDU.bCLa = &HFF
        tmpAPDU.bINS = &HCC
        tmpAPDU.bP1 = &H0
        tmpAPDU.bP2 = &H0
        tmpAPDU.bLc = 2
        Dim result As Byte()
        tmpAPDU.Data = New Byte() {CCID_ESCAPE.READER_CNTLESS_848KBPS, value}
        result = TransmitApdu(tmpAPDU)
        Return result(0) = 1
    End Function

    ''' <summary>
    ''' Identical to FENLARIAEnable_848KBPS; both leave the choice of encoding to Support_848KBPS.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)> _
    Private Property SDIEnable_848KBPS() As Boolean
        Get
            If Me.DesignMode Then Return False
            Return Support_848KBPS(&HFF)
        End Get
        Set(ByVal value As Boolean)
            If Me.DesignMode Then Return

            If value = False Then
                Support_848KBPS(0)
            Else
                Support_848KBPS(1)
            End If
        End Set
    End Property

    Public ReadOnly Property FieldOn() As Boolean
        Get
            ' Sends RF_SWITCH with argument 0xFF into a one-byte buffer and reports True when that
            ' byte is 0.
            Dim bytArray() As Byte = {CCID_ESCAPE.READER_CNTLESS_RF_SWITCH, &HFF}
            Dim retvalue As Byte() = New Byte(0) {}
            SCard_Control(IOCTL.IOCTL_SMARTCARD_CCID_ESCAPE, bytArray, retvalue)
            Return retvalue(0) = 0
        End Get
    End Property

    Public Sub EnableField(ByVal enabled As Boolean)
        ' IIf returns Object, so CByte converts the chosen 1 or 0 back to a byte. The reply buffer
        ' is not inspected.
        Dim bytArray() As Byte = {CCID_ESCAPE.READER_CNTLESS_RF_SWITCH, CByte(IIf(enabled, 1, 0))}
        Dim retvalue As Byte() = New Byte(100) {}
        SCard_Control(IOCTL.IOCTL_SMARTCARD_CCID_ESCAPE, bytArray, retvalue)
    End Sub

    ''' <summary>
    ''' Same byte mapping as FENLARIABaudRate, but a failed SCard_Control throws PcScException.
    ''' </summary>
    Public ReadOnly Property SDIBaudRate() As ContactlessBaudRate
        Get
            If Me.DesignMode = True Then
                Return ContactlessBaudRate.Asynchronous
            End If
            Dim bytArray() As Byte = {CCID_ESCAPE.READER_CNTLESS_BAUDRATE}
            Dim returnarray(100) As Byte
            Dim result As Integer = SCard_Control(IOCTL.IOCTL_SMARTCARD_CCID_ESCAPE, bytArray, returnarray)
            If result = 0 Then
                Dim ArrayItem As Byte
                Dim x As New System.Text.StringBuilder("Baudrate register is ")
                For Each ArrayItem In returnarray
                    x.Append(ArrayItem.ToString("X2", System.Globalization.CultureInfo.CurrentCulture))
                    x.Append(" ")
                Next
                Debug.WriteLine(x.ToString)
                ' Example: a first reply byte of 0x22 gives baud424kbps, while 0x12 gives
                ' Asynchronous.
                Select Case returnarray(0)
                    Case &H0
                        Return ContactlessBaudRate.baud106kbps
                    Case &H11
                        Return ContactlessBaudRate.baud212kbps
                    Case &H22
                        Return ContactlessBaudRate.baud424kbps
                    Case &H33
                        Return ContactlessBaudRate.baud848kbps
                    Case Else
                        Return ContactlessBaudRate.Asynchronous
                End Select
            Else
                Dim errmsg As New clsPCSC.clsErrorMessage(result)
                Throw New clsPCSC.PcScException(errmsg.errMessage, result)
            End If
        End Get
    End Property

    <System.ComponentModel.Description("Returns the type of card being used")> _
    Public ReadOnly Property SDIFindCardType() As CardType
        Get
            If Me.DesignMode Then Return CardType.Unknown
            ' Hex-encodes the whole ATR; since Mid is 1-based, characters 27–30 are ATR bytes 13
            ' and 14. Example: bytes 00 02 give "0002", which maps to Mifare4k.
            Dim atrString As New System.Text.StringBuilder("")
            For Each atrByte As Byte In GetAtr()
                atrString.Append(atrByte.ToString("X2"))
            Next
            ' An ATR shorter than 15 bytes yields a shorter or empty string, which falls through
            ' to Unknown.
            Dim cardName As String = Mid(atrString.ToString(), 27, 4)
            Select Case cardName.ToUpper()
                Case "0001"
                    Return CardType.Mifare1k
                Case "0002"
                    Return CardType.Mifare4k
                Case "0003"
                    Return CardType.UltraLite
                Case "0004"
                    Return CardType.SLE55R_XXXX
                Case "0006"
                    Return CardType.SR176
                Case "0007"
                    Return CardType.SRIX4K
                Case "0008"
                    Return CardType.AT88RF020
                Case "0009"
                    Return CardType.AT88SC0204CRF
                Case "000A"
                    Return CardType.AT88SC0808CRF
                Case "000B"
                    Return CardType.AT88SC1616CRF
                Case "000C"
                    Return CardType.AT88SC3216CRF
                Case "000D"
                    Return CardType.AT88SC6416CRF
                Case "000E"
                    Return CardType.SRF55V10P
                Case "000F"
                    Return CardType.SRF55V02P
                Case "0010"
                    Return CardType.SRF55V10S
                Case "0011"
                    Return CardType.SRF55V02S
                Case "0012"
                    Return CardType.TAG_it
                Case "0013"
                    Return CardType.LRI512
                Case "0014"
                    Return CardType.ICODESLI
                Case "0015"
                    Return CardType.TEMPSENS
                Case "0016"
                    Return CardType.ICODE1
                Case "0017"
                    Return CardType.PICOPASS2K
                Case "0018"
                    Return CardType.PICOPASS2KS
                Case "0019"
                    Return CardType.PICOPASS16K
                Case "001A"
                    Return CardType.PICOPASS16KS
                Case "001B"
                    Return CardType.PICOPASS16K8X2
                Case "001C"
                    Return CardType.PICOPASS16KS8X2
                Case "001D"
                    Return CardType.PICOPASS32KS1616
                Case "001E"
                    Return CardType.PICOPASS32KS168X2
                Case "001F"
                    Return CardType.PICOPASS32KS82X16
                Case "0020"
                    Return CardType.PICOPASS32KS82X82
                Case "0021"
                    Return CardType.LRI64
                Case "0022"
                    Return CardType.ICODEUID
                Case "0023"
                    Return CardType.ICODEEPC
                Case "0024"
                    Return CardType.LRI12
                Case "0025"
                    Return CardType.LRI128
                Case "0026"
                    Return CardType.MIFAREMINI
                Case Else
                    Return CardType.Unknown
            End Select
        End Get
    End Property

    <System.ComponentModel.Description("Returns a collection of cardtype showing the functions of the card being used"), _
    System.ComponentModel.DefaultValue(CardType.Unknown)> _
    Public ReadOnly Property SDIFindCardFunctions() As Collections.ArrayList
        Get
            If Not (Me.DesignMode) Then
                Dim lstFunctions As New Collections.ArrayList
                ' Goes through the public FindCardType dispatcher, so SDIFindCardType is used only
                ' when isPCSC2 is True. Only Mifare4k and Mifare1k are reported by name; anything
                ' else is added as Unknown.
                Dim cardkind As CardType = FindCardType
                If cardkind = CardType.Mifare4k Then
                    lstFunctions.Add(CardType.Mifare4k)
                ElseIf cardkind = CardType.Mifare1k Then
                    lstFunctions.Add(CardType.Mifare1k)
                Else
                    lstFunctions.Add(CardType.Unknown)
                End If
                Return lstFunctions
            Else
                Return New Collections.ArrayList
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Shadows hides the base method instead of overriding it. A call through a clsPCSC-typed
    ''' reference runs the base version, and _IFDVersion is then not updated.
    ''' </summary>
    Public Shadows Sub connectToCard(ByVal share_type As clsPCSC.SCARD_SHARE, ByVal ProtocolIn As clsPCSC.SCARD_PROTOCOL)
        MyBase.connectToCard(share_type, ProtocolIn)
        Dim versionbytes As Byte() = GetVendorIFDVersion()
        ' ToInt32 reads the first four bytes in machine byte order and throws ArgumentException if
        ' fewer than four bytes come back.
        _IFDVersion = BitConverter.ToInt32(versionbytes, 0)
    End Sub

    ''' <summary>
    ''' These are plain ordinals; the builders translate them into the key-type bytes 0x60, 0x61 and
    ''' 0xFF.
    ''' </summary>
    Public Enum KeyType
        KeyA = 0
        KeyB = 1
        KeyFF = 2
    End Enum

    Public Enum ProtocolType
        TypeA = 0
        TypeB = 1
    End Enum

    Public Enum ValueChange
        increment = 0
        decrement = 1
    End Enum

    ''' <summary>
    ''' Unknown (40) is the fallback of every card-type lookup. The SDI mapping uses codes 0x0001 to
    ''' 0x0026 and has no case for 0x0005.
    ''' </summary>
    Public Enum CardType
        Mifare = 0
        Mifare1k = 1
        Mifare4k = 2
        UltraLite = 3
        SLE55R_XXXX = 4
        SR176 = 5
        SRIX4K = 6
        AT88RF020 = 7
        AT88SC0204CRF = 8
        AT88SC0808CRF = 9
        AT88SC1616CRF = 10
        AT88SC3216CRF = 11
        AT88SC6416CRF = 12
        SRF55V10P = 13
        SRF55V02P = 14
        SRF55V10S = 15
        SRF55V02S = 16
        TAG_it = 17
        LRI512 = 18
        ICODESLI = 19
        TEMPSENS = 20
        ICODE1 = 21
        PICOPASS2K = 22
        PICOPASS2KS = 23
        PICOPASS16K = 24
        PICOPASS16KS = 25
        PICOPASS16K8X2 = 26
        PICOPASS16KS8X2 = 27
        PICOPASS32KS1616 = 28
        PICOPASS32KS168X2 = 29
        PICOPASS32KS82X16 = 30
        PICOPASS32KS82X82 = 31
        LRI64 = 32
        ICODEUID = 33
        ICODEEPC = 34
        LRI12 = 35
        LRI128 = 36
        MIFAREMINI = 37
        ISO14443 = 38
        JCOP = 39
        Unknown = 40
    End Enum

    ''' <summary>
    ''' Sub-command codes, each sent as the first byte of an escape command.
    ''' </summary>
    Public Enum CCID_ESCAPE As Byte
        READER_CNTLESS_SEND_REQ = &H90
        READER_CNTLESS_SEND_LOOP = &H91
        READER_CNTLESS_GET_MIFARE_REV = &H92
        READER_CNTLESS_GET_ATS = &H93
        READER_CNTLESS_GET_TYPE = &H94
        READER_CNTLESS_SET_TYPE = &H95
        READER_CNTLESS_RF_SWITCH = &H96
        READER_CNTLESS_RAW_CFG = &H97
        READER_CNTLESS_RAW_XMIT = &H98
        READER_CNTLESS_DISABLE_PPS = &H99
        READER_GPIO_WRITE_SPECIAL = &H9A
        READER_CNTLESS_PUPI = &H9B
        READER_SWITCH_RF_ON_OFF = &H9C
        READER_CNTLESS_848KBPS = &H9D
        READER_CNTLESS_BAUDRATE = &H9E
        READER_CNTLESS_READ_REG = &H9F
        READER_CNTLESS_WRITE_REG = &HA0
        READER_CNTLESS_CONFIG_WRITE = &HA2
        READER_CNTLESS_CONFIG_READ = &HA3
        READER_CNTLESS_FORCE_BAUDRATE = &HA6
        READER_DISABLE_CNTLESS_RETRIES = &HA7
        READER_CNTLESS_MFRC_SOURCE_CONDUCTANCE_PARAMS = &HA8
        READER_READ_REG = &HA9
        READER_WRITE_REG = &HAA
        READER_CNTLESS_UPDATE_LED_STATE = &HAB
        READER_CNTLESS_DISABLE_NAK_POLLING = &HAC
        READER_CNTLESS_FORCE_BAUDRATE_PCSC_REV2 = &HAD
        READER_CNTLESS_RAW_XMIT_EX = &HAE
    End Enum

    ''' <summary>
    ''' Every dispatcher routes on this result. A version of 0 means connectToCard has not set it,
    ''' which selects the FENLARIA path.
    ''' </summary>
    Private Function isPCSC2() As Boolean
        If _IFDVersion <> 0 Then
            Return _IFDVersion >= 117440512
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' ErrorCode stays 0 unless the two-argument constructor is used.
    ''' </summary>
    Public Class FENLARIAException
        Inherits Exception
        Dim _errorcode As Integer = 0
        Public Sub New()

        End Sub

        Public Sub New(ByVal errmessage As String)
            MyBase.new(errmessage)
            _errorcode = 0
        End Sub

        Public Sub New(ByVal errmessage As String, ByVal errcode As Integer)
            MyBase.new(errmessage)
            _errorcode = errcode
        End Sub

        Public ReadOnly Property ErrorCode() As Integer
            Get
                Return _errorcode
            End Get
        End Property
    End Class
End Class
