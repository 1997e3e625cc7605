Public Class clsACR38_Synchronous
    Inherits clsPCSC


#Region "Enumerations"
    Public Enum CardType
        MCU = 0
        I2CAUTODETECT = 1
        I2C1k = 2
        I2C2k = 3
        I2C4k = 4
        I2C8k = 5
        I2C16k = 6
        I2C32k = 7
        I2C64k = 8
        I2C128k = 9
        I2C256k = 10
        I2C512k = 11
        I2C1024k = 12
        AT88SC153 = 13
        AT88SC1608 = 14
        SLE4418 = 15
        sle4428 = 16
        sle4432 = 17
        sle4442 = 18
        MCUT0 = 19
        MCUT1 = 20
        AUTODETECT = 21
    End Enum

    Public Enum I2C_Pagesize
        k8bytes = 0
        k16bytes = 1
        k32bytes = 2
        k64bytes = 3
        k128bytes = 4
    End Enum

    Public Enum cardvoltage
        auto_detect = 0
        volt5v = 1
        volt3v = 2
        volt1_8v = 3
    End Enum
#End Region

#Region "Custom Exception"
    Public Class ACR38Exception
        Inherits Exception
        Private _errorcode As Integer

        ''' <summary>
        ''' With this constructor ErrorCode stays 0.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal errmessage As String)
            MyBase.New(errmessage)
            _errorcode = 0
        End Sub

        Public Sub New(ByVal errmessage As String, ByVal errcode As Integer)
            MyBase.New(errmessage)
            _errorcode = errcode
        End Sub

        Public ReadOnly Property ErrorCode() As Integer
            Get
                Return _errorcode
            End Get
        End Property

    End Class
#End Region


#Region "Variables"
    ''' <summary>
    ''' Until it is set, this is MCU (0), the default value of the enum.
    ''' </summary>
    Private Current_Card As CardType
#End Region

#Region "Properties"
    Public Property ACSCardType As CardType
        Get
            Return Current_Card
        End Get
        Set(value As CardType)
            Current_Card = value
        End Set
    End Property
#End Region

#Region "Public Functions"
    Public Function SetMemoryCardType(ByVal card As CardType) As Boolean

        'Synchronous cards

        Dim recbytes As Integer
        Dim Receiv(11) As Byte
        ' Current_Card is set only once the reader answers 90 00. After an exception or a False
        ' return, ACSCardType still holds the type that was set before, and the PIN methods check it.

        ' The card type value is sent as one byte to the reader through a control call. Passing
        ' card 21 sends byte 21.
        Dim retCode As Integer = winSCard.SCardControl( _
            Cardhandle, _
           IOCTL.IOCTL_SMARTCARD_SET_CARD_TYPE, _
           CByte(card), _
           4, _
           Receiv(0), _
           10, _
           recbytes)

        If (retCode <> 0) Then
            'failed to switch
            Dim myerr As New clsErrorMessage(retCode)

            Throw New PcScException(myerr.errMessage, retCode)
        End If

        ' The switch counts as done only when the reply starts with status bytes 90 00. Any other
        ' reply returns False instead of throwing.
        If (Receiv(0) = &H90 And Receiv(1) = 0) Then
            Debug.WriteLine("SCardControl OK")
            Current_Card = card
            Return True
        Else
            Debug.WriteLine("SCardControl FAILED")
            Return False
        End If
    End Function

#Region "I2C Cards"
    ''' <summary>
    ''' This only builds the APDU. Sending it is left to the caller, as in every builder in this
    ''' class.
    ''' </summary>
    Public Function Set_I2C_Pagesize(ByVal pagesize As I2C_Pagesize) As APDURec
        'supports all types of I2C cards

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = 1
            .bP1 = 0
            .bP2 = 0
            .bLc = 1
        End With

        ' The data byte is the enum value plus 3, so k8bytes (0) sends 3 and k128bytes (4) sends
        ' 7. There is no Case Else, so any other value leaves Data unset.
        Select Case pagesize

            'Set  I2C CARD Page Size 128 Bytes
            Case I2C_Pagesize.k128bytes
                oapdu.Data = {7}
            Case I2C_Pagesize.k64bytes
                oapdu.Data = {6}

            Case I2C_Pagesize.k32bytes
                oapdu.Data = {5}

            Case I2C_Pagesize.k16bytes
                oapdu.Data = {4}

            Case I2C_Pagesize.k8bytes
                oapdu.Data = {3}

        End Select

        Return oapdu
    End Function

    Public Function Read_I2C_Card(ByVal address As Integer, ByVal length As Byte) As APDURec

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            ' Bit 16 of the address becomes the low bit of the instruction, bits 8-15 go to P1 and
            ' bits 0-7 go to P2. For address &H12345 this gives INS 177, P1 &H23 and P2 &H45. Bits
            ' above 16 are dropped.
            .bINS = 176 + ((address >> 16) And 1)
            .bP1 = (address >> 8) And 255
            .bP2 = address And 255
            .bLe = length
        End With

        Return oapdu

    End Function

    Public Function Write_I2C_Card(ByVal address As Integer, ByVal data As Byte()) As APDURec
        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            ' The same split as the read is used, on base instruction 208. For address &H10005
            ' this gives INS 209, P1 0 and P2 5.
            .bINS = 208 + ((address >> 16) And 1)
            .bP1 = (address >> 8) And 255
            .bP2 = (address) And 255
            .bLc = data.Length
            .Data = data
        End With

        Return oapdu

    End Function
#End Region

#Region "AT88SC153"
    Public Function Read_AT88SC153(ByVal zone As Byte, ByVal address As Byte, ByVal length As Byte) As APDURec
        'supports Atmel AT88SC153 card
        'read card - 5 Zones - 255 bytes per Zone - Read-Only ZONE
        If zone > 4 Then
            Throw New ACR38Exception("Maximum of 5 zones in a AT88SC153 card (0 - 4)")
        End If

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            ' Zones 0 to 4 map to read instructions 176 to 180.
            .bINS = 176 + zone
            .bP1 = 0
            .bP2 = address
            .bLe = length
        End With


        Return oapdu
    End Function

    Public Function Write_AT88SC153(ByVal zone As Byte, ByVal address As Byte, ByVal data As Byte()) As APDURec

        'supports Atmel AT88SC153 card
        'write card - 5 Zones, 256 bytes per zone
        If zone > 4 Then
            Throw New ACR38Exception("Maximum of 5 zones in a AT88SC153 card")
        End If

        ' This accepts at most 255 bytes per write, even though the message says 256.
        If data.Length > 255 Then
            Throw New ACR38Exception("An AT88SC153 card has only 256 bytes per zone")
        End If

        'Write 208-212 depending on zone
        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = 208 + zone
            .bP1 = 0
            .bP2 = address
            .bLc = data.Length
            .Data = data
        End With

        Return oapdu
    End Function

    Public Function Verify_Password_AT88SC153(ByVal password As Byte, ByVal data As Byte()) As APDURec
        'Password for Zone 0 (00)
        'PASSWORD ATTEMPS LIMIT
        'Password = Secret code in ASCII characters (3 bytes).

        'Verify - Secret Code in AT88SC153
        If password > 3 Then
            Throw New ACR38Exception("AT88SC153 card can only have 4 types of password")
        End If

        ' Exactly 3 bytes are required. Shorter and longer codes are both rejected.
        If data.Length <> 3 Then
            Throw New ACR38Exception("An AT88SC153 card has a 3 character password")
        End If

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &H20
            .bP1 = 0
            .bP2 = password
            .bLc = data.Length
            .Data = data
        End With

        Return oapdu
    End Function

    Public Function Initialize_Authentication_AT88SC153(ByVal data As Byte()) As APDURec
        'AT88SC153 - Initialize Authentication

        If data.Length <> 8 Then
            Throw New ACR38Exception("An AT88SC153 card requires 8 characters for Authentication")
        End If

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &H84
            .bP1 = 0
            .bP2 = 0
            .bLc = 8
            .Data = data
        End With

        Return oapdu
    End Function

    Public Function Verify_Authentication_AT88SC153(ByVal data As Byte()) As APDURec
        'AT88SC153 - Verify Authentication

        If data.Length <> 8 Then
            Throw New ACR38Exception("An AT88SC153 card requires 8 characters for Authentication")
        End If

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &H82
            .bP1 = 0
            .bP2 = 0
            .bLc = 8
            .Data = data
        End With

        Return oapdu
    End Function
#End Region

#Region "SLE4428/4442"
    Public Function Read_SLE44X8(ByVal address As Short, ByVal length As Byte) As APDURec
        ' This overload reads without protection bits.
        Return Read_SLE44X8(address, length, False)
    End Function

    Public Function Read_SLE44X8(ByVal address As Short, ByVal length As Byte, ByVal withprotectionbits As Boolean) As APDURec
        'all data read/written will reset after each card insert or power down.  Or new
        'address is selected

        'read protection bits see SLE4328,SLE4442 datasheet or manual for more informatio.  
        '4428 - card provides 1024 bytes of data
        If length > &HEC Then
            Throw New ACR38Exception("Data length is too long, maximum is &HEC")
        End If
        If address > &H3FF Then
            Throw New ACR38Exception("Address is too big, maximum is &H3FF")
        End If

        Dim oapdu As New APDURec
        With oapdu
            ' 4428 - card provides 1024 bytes of data
            .bCLa = &HFF
            ' Reading with protection bits uses instruction &HB2. A plain read uses &HB0.
            If withprotectionbits Then
                .bINS = &HB2
            Else
                .bINS = &HB0
            End If
            .bP1 = (address >> 8) And 3
            .bP2 = address And 255
            .bLe = length
        End With

        Return oapdu
    End Function


    Public Function Write_SLE44X8(ByVal address As Short, ByVal data As Byte()) As APDURec
        ' This overload writes data memory, not protection bits.
        Return Write_SLE44X8(address, data, False)
    End Function

    Public Function Write_SLE44X8(ByVal address As Short, ByVal data As Byte(), ByVal withprotectionbits As Boolean) As APDURec

        ' This allows at most 255 bytes, so that the length fits in the one-byte Lc.
        If data.Length > 255 Then
            Throw New ACR38Exception("Too much data,maximum is 256 bytes")
        End If

        If address > &H3FF Then
            Throw New ACR38Exception("Address is too big, maximum is &H3FF")
        End If


        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            'write protection bits
            If withprotectionbits = False Then
                .bINS = &HD0
            Else
                .bINS = &HD1
            End If
            .bP1 = (address >> 8) And 3
            .bP2 = address And 255
            .bLc = data.Length
            .Data = data
        End With

        Return oapdu
    End Function
#End Region

    'SLE4432/SLE4442

#Region "SLE4428/4442 Security"
    Public Function Verify_PIN(ByVal data As Byte()) As APDURec
        'provides 256*8 bit memory.from address 0 - 255. It also has 8 bit 
        'protection memory, each bit corresponds to a byte in the data memory
        'SLE4428 - chip can be locked.  3 byte PIN.  3 chances to satisfy. 
        'else  card freezes and no longer functions.
        '4442 - chip can be locked.  3 byte PIN.  8 chances to satisfy. 
        'else  card freezes and no longer functions.

        If ACSCardType = CardType.sle4442 Then
            If data.Length > 3 Then
                Throw New ACR38Exception("3 Bytes are required to verify a SLE4442 Pin")
            End If
        ElseIf ACSCardType = CardType.sle4428 Then
            If data.Length > 2 Then
                Throw New ACR38Exception("2 Bytes are required to verify a SLE4428 Pin")
            End If
        Else
            ' Here a PcScException is thrown, not an ACR38Exception. A caller catching only
            ' ACR38Exception will miss it.
            Throw New PcScException("You cannot verify a PIN on this chip type")
        End If

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &H20
            .bP1 = 0
            .bP2 = 0
            .bLc = data.Length
            .Data = data
        End With

        Return oapdu
    End Function

    Public Function Change_PIN(ByVal data As Byte()) As APDURec
        'can only change pin for 4442, only change if pin verified first

        If ACSCardType <> CardType.sle4442 Then
            Throw New ACR38Exception("You cannot change the PIN on this chip type")
        End If

        If data.Length > 3 Then
            Throw New ACR38Exception("3 Bytes are required to verify a SLE4442 Pin")
        End If

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &HD2
            .bP1 = 0
            .bP2 = 1
            .bLc = data.Length
            .Data = data
        End With

        Return oapdu
    End Function

    Public Function Read_Pin_Error_Count() As APDURec
        Select Case ACSCardType
            ' The error counter can be read only for the two SLE44x8/44x2 types with a PIN. Every
            ' other type throws before the command is built.
            Case CardType.sle4428, CardType.sle4442
                ' Following are good
            Case Else
                Throw New ACR38Exception("You can only read the error count on a SLE4428 or SLE4442")

        End Select

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &HB1
            .bP1 = 0
            .bP2 = 0
            ' Le 0 leaves the reply length for the reader to decide.
            .bLe = 0
        End With

        Return oapdu
    End Function

    Public Function Write_protection_memory_SLE44x2(ByVal address As Byte, ByVal data As Byte()) As APDURec

        ' Protection memory addresses are limited to 0 through 31. The data length is not checked
        ' here.
        If address > 31 Then
            Throw New ACR38Exception("Valid memory range for protection memory is 0 to &H1F")
        End If

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &HD1
            .bP1 = 0
            .bP2 = address
            .bLc = data.Length
            .Data = data
        End With

        Return oapdu
    End Function

    Public Function Write_SLE44x2(ByVal address As Byte, ByVal data As Byte()) As APDURec
        'provides 256*8 bit memory.from address 0 - 255. It also has 8 bit 
        'protection memory, each bit corresponds to a byte in the data memory
        'A write operation for an individual data byte to an EEPROM cell already programmed always 
        'performs an ERASE before the WRITE operation


        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &HD0
            .bP1 = 0
            .bP2 = address
            .bLc = data.Length
            .Data = data
        End With

        Return oapdu
    End Function

    Public Function Read_SLE44x2(ByVal address As Byte, ByVal length As Byte) As APDURec
        'provides 256*8 bit memory.from address 0 - 255. It also has 8 bit 
        'protection memory, each bit corresponds to a byte in the data memory
        'SLE4428 can be locked by setting ALL bits in protection memory to 0.
        'SLE4442 can be locked by reducing write cycle from 16 to 1

        Dim oapdu As New APDURec
        With oapdu
            .bCLa = &HFF
            .bINS = &HB0
            .bP1 = 0
            .bP2 = address
            .bLe = length
        End With

        Return oapdu

    End Function

    ' 0 = Read PIN Presents Count (3 Tries left..2 Tries..1..0..Card will lock after 0) value to verify on SLE4428
    ' 3 = Read PIN Presents Count FF(Unlock / Low power state)	 00 (Lock Card) 01~07	 (How many tries left) value to verify on SLE4442 

#End Region


#End Region

End Class
