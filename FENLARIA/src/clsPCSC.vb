Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Globalization
Imports System.ComponentModel

<ComVisible(False), DefaultEvent("Card_StateChange")> _
Public Class clsPCSC
    Inherits ComponentModel.Component
    '
#Region "Constants"
    Public Const SCARD_S_SUCCESS As Integer = &H0

    Public Const SCARD_ATR_LENGTH As Integer = 60

    Public Const SCARD_POWER_DOWN As Integer = 0
    Public Const SCARD_COLD_RESET As Integer = 1
    Public Const SCARD_WARM_RESET As Integer = 2

    '* CTL_CODE(FILE_DEVICE_SMARTCARD, Function, Method, Access) ((FILE_DEVICE_SMARTCARD) << 16) | ((Access) << 14) | ((Function) << 2) | (Method)

    Public Const FILE_DEVICE_SMARTCARD As Integer = &H310000

#End Region
    '
#Region "Privates"
    Private ThreadLock As New Object
    Private readers As New Generic.List(Of String)
    Private hContext As Integer = 0
    Private hCard As Integer
    Private crdProtocol As Integer
    Private crdShare As Integer
    Private strCrdReader As String = ""
    Private crdATR() As Byte
    Private cardeventthread As Thread
    Private _StatusThreadRunning As Boolean
    Private hContext_thread As Integer = 0
#End Region
    '    
#Region "Enums"
    ''' <summary>
    ''' Values follow the CTL_CODE formula above with access 0. For example, IOCTL_SMARTCARD_POWER =
    ''' &amp;H310000 Or (1 &lt;&lt; 2) Or 0 = &amp;H310004. IOCTL_SMARTCARD_CCID_ESCAPE uses
    ''' function 3500, and 3500 &lt;&lt; 2 = &amp;H36B0.
    ''' </summary>
    Public Enum IOCTL
        IOCTL_SMARTCARD_POWER = &H310004
        IOCTL_SMARTCARD_GET_ATTRIBUTE = &H310008
        IOCTL_SMARTCARD_SET_ATTRIBUTE = &H31000C
        IOCTL_SMARTCARD_CONFISCATE = &H310010
        IOCTL_SMARTCARD_TRANSMIT = &H310014
        IOCTL_SMARTCARD_EJECT = &H310018
        IOCTL_SMARTCARD_SWALLOW = &H31001C
        IOCTL_SMARTCARD_IS_PRESENT = &H310028
        IOCTL_SMARTCARD_IS_ABSENT = &H31002C
        IOCTL_SMARTCARD_SET_PROTOCOL = &H310030
        IOCTL_SMARTCARD_GET_STATE = &H310038
        IOCTL_SMARTCARD_GET_LAST_ERROR = &H31003C
        IOCTL_SMARTCARD_SET_CARD_TYPE = &H312030
        IOCTL_SMARTCARD_CCID_ESCAPE = &H3136B0
        ' Must use for T=0 cards instead of READ_FILE
        'http://www.microsoft.com/whdc/archive/smrtwrc.mspx
        IOCTL_SWITCH_PROPRIETARY_APDU_OPTION = &H310856
    End Enum
    Public Enum SCARD_PROTOCOL As Integer
        '* The default for T=0, T=1, or RAW is T=0

        SCARD_PROTOCOL_RAW = &H10000
        SCARD_PROTOCOL_DEFAULT = &H80000000
        SCARD_PROTOCOL_UNDEFINED = &H0
        SCARD_PROTOCOL_T0 = &H1
        SCARD_PROTOCOL_T1 = &H2
        ''' <summary>
        ''' OPTIMAL and UNDEFINED share the value 0.
        ''' </summary>
        SCARD_PROTOCOL_OPTIMAL = &H0
    End Enum

    ''' <summary>
    ''' Bit flags: a reader state combines several, and each is tested with And as in
    ''' Scard_State_BitSet.
    ''' </summary>
    <Flags()> _
    Public Enum SCARD_STATE As Integer
        SCARD_STATE_UNAWARE = 0
        SCARD_STATE_IGNORE = 1
        SCARD_STATE_CHANGED = 2
        SCARD_STATE_UNKNOWN = 4
        SCARD_STATE_UNAVAILABLE = 8
        SCARD_STATE_EMPTY = &H10
        SCARD_STATE_PRESENT = &H20
        SCARD_STATE_ATRMATCH = &H40
        SCARD_STATE_EXCLUSIVE = &H80
        SCARD_STATE_INUSE = &H100
        SCARD_STATE_MUTE = &H200
        SCARD_STATE_UNPOWERED = &H400
    End Enum
    Public Enum SCardReaderErrorCode As UInteger
        SCARD_F_INTERNAL_ERROR = &H80100001UI
        SCARD_E_CANCELED = &H80100002UI
        SCARD_E_INVALID_HANDLE = &H80100003UI
        SCARD_E_INVALID_PARAMETER = &H80100004UI
        SCARD_E_INVALID_TARGET = &H80100005UI
        SCARD_E_NO_MEMORY = &H80100006UI
        SCARD_F_WAITED_TOO_LONG = &H80100007UI
        SCARD_E_INSUFFICIENT_BUFFER = &H80100008UI
        SCARD_E_UNKNOWN_READER = &H80100009UI
        SCARD_E_TIMEOUT = &H8010000AUI
        SCARD_E_SHARING_VIOLATION = &H8010000BUI
        SCARD_E_NO_SMARTCARD = &H8010000CUI
        SCARD_E_UNKNOWN_CARD = &H8010000DUI
        SCARD_E_CANT_DISPOSE = &H8010000EUI
        SCARD_E_PROTO_MISMATCH = &H8010000FUI
        SCARD_E_NOT_READY = &H80100010UI
        SCARD_E_INVALID_VALUE = &H80100011UI
        SCARD_E_SYSTEM_CANCELED = &H80100012UI
        SCARD_F_COMM_ERROR = &H80100013UI
        SCARD_F_UNKNOWN_ERROR = &H80100014UI
        SCARD_E_INVALID_ATR = &H80100015UI
        SCARD_E_NOT_TRANSACTED = &H80100016UI
        SCARD_E_READER_UNAVAILABLE = &H80100017UI
        SCARD_P_SHUTDOWN = &H80100018UI
        SCARD_E_PCI_TOO_SMALL = &H80100019UI
        SCARD_E_READER_UNSUPPORTED = &H8010001AUI
        SCARD_E_DUPLICATE_READER = &H8010001BUI
        SCARD_E_CARD_UNSUPPORTED = &H8010001CUI
        SCARD_E_NO_SERVICE = &H8010001DUI
        SCARD_E_SERVICE_STOPPED = &H8010001EUI
        SCARD_W_UNSUPPORTED_CARD = &H80100065UI
        SCARD_W_UNRESPONSIVE_CARD = &H80100066UI
        SCARD_W_UNPOWERED_CARD = &H80100067UI
        SCARD_W_RESET_CARD = &H80100068UI
        SCARD_W_REMOVED_CARD = &H80100069UI
    End Enum
    Public Enum SCardReaderState As Integer
        SCARD_UNKNOWN = 0
        SCARD_ABSENT = 1
        SCARD_PRESENT = 2
        SCARD_SWALLOWED = 3
        SCARD_POWERED = 4
        SCARD_NEGOTIABLE = 5
        SCARD_SPECIFIC = 6
    End Enum
    Public Enum SCARD_SCOPE As Integer
        SCARD_SCOPE_USER = 0 '  // The context is a user context, and any
        ' database operations are performed within the 
        ' domain of the user.

        SCARD_SCOPE_TERMINAL = 1 ' // The context is that of the current terminal,
        ' and any database operations are performed 
        ' within the domain of that terminal.  (The
        ' calling application must have appropriate
        ' access permissions for any database actions).

        SCARD_SCOPE_SYSTEM = 2  ' // The context is the system context, and any 
        ' database operations are performed within the 
        ' domain of the system.  (The calling application
        ' must have appropriate access permissions for 
        ' any database actions).
    End Enum
    Public Enum SCARD_OnClose As Integer
        SCARD_LEAVE_CARD = 0 '  // Don't do anything special on close
        SCARD_RESET_CARD = 1 ' (Do a "cold" reset on close)
        SCARD_UNPOWER_CARD = 2 '(Do a "power down" on close)
        SCARD_EJECT_CARD = 3 '  // Eject the card on close
    End Enum
    Public Enum SCARD_SHARE As Integer
        SCARD_SHARE_EXCLUSIVE = 1 '// Exclusive access to smartcard
        SCARD_SHARE_SHARED = 2 '   // Shared access to smartcard
        SCARD_SHARE_DIRECT = 3 '    // Raw access to smartcard

    End Enum


#End Region
    '
#Region "Structures"
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
Public Structure Scard_Status
        Public ATR() As Byte
        Public State As Integer
        Public Protocol As Integer
    End Structure
    Public Class APDURec
        Private _bCLA As Byte = &H0
        Private _bINS As Byte = &H0
        Private _bP1 As Byte = &H0
        Private _bP2 As Byte = &H0
        ''' <summary>
        ''' &amp;H100 does not fit in a byte, so it marks Lc and Le as not set; Reset restores this.
        ''' </summary>
        Private _bLc As Integer = &H100 '// Not specified
        Private _bLe As Integer = &H100 '// Not specified 
        Private _Data(-1) As Byte     '// Empty

        Public Sub Reset()
            _bCLA = &H0
            _bINS = &H0
            _bP1 = &H0
            _bP2 = &H0
            _bLc = &H100
            _bLe = &H100
            _Data = New Byte() {}
        End Sub
        Public Property bCLa() As Byte
            Get
                bCLa = _bCLA

            End Get
            Set(ByVal Value As Byte)
                _bCLA = Value
            End Set
        End Property
        Public Property bINS() As Byte
            Get
                bINS = _bINS
            End Get
            Set(ByVal Value As Byte)
                _bINS = Value
            End Set
        End Property
        Public Property bP1() As Byte
            Get
                bP1 = _bP1
            End Get
            Set(ByVal Value As Byte)
                _bP1 = Value
            End Set
        End Property
        Public Property bP2() As Byte
            Get
                bP2 = _bP2
            End Get
            Set(ByVal Value As Byte)
                _bP2 = Value
            End Set
        End Property
        Public Property bLc() As Byte
            Get
                ' An unset Lc (&H100) reads as 0 here.
                bLc = CByte(_bLc And &HFF)

            End Get
            Set(ByVal Value As Byte)
                _bLc = Value
            End Set
        End Property
        Public Property bLe() As Byte
            Get
                bLe = CByte(_bLe And &HFF)
            End Get
            Set(ByVal Value As Byte)
                _bLe = Value
            End Set
        End Property
        Public Property Data() As Byte()
            Get
                Data = _Data
            End Get
            Set(ByVal Value As Byte())
                ' At most 255 bytes, because Lc is a single byte.
                If Not (Value.Length < 256) Then
                    Throw New clsPCSC.PcScException("Cannot transmit more than 255 bytes")
                End If
                _Data = Value
            End Set
        End Property
        ''' <summary>
        ''' Builds a short command: CLA INS P1 P2, then Lc and Data only when Lc was set, then Le
        ''' only when Le was set. Example: Lc = 2, Data = {&amp;HA0, &amp;H01}, Le = 0 gives 4 + 1 +
        ''' 2 + 1 = 8 bytes. With neither set, the result is the 4-byte header. The 401-byte scratch
        ''' buffer covers the largest case, 4 + 1 + 255 + 1 = 261.
        ''' </summary>
        Public Function ToByteArray() As Byte()
            Dim ByteOut() As Byte = New Byte(400) {}
            Dim offset As Integer = 0
            ByteOut(0) = Me.bCLa
            ByteOut(1) = Me.bINS
            ByteOut(2) = Me.bP1
            ByteOut(3) = Me.bP2
            offset = 4
            ' Compare the raw field, not bLc. The getter masks &H100 to 0, so an unset Lc would
            ' look like a zero Lc.
            If Me._bLc <> &H100 Then
                ' Data length must equal Lc exactly at build time. A zero Lc with empty Data emits
                ' a single 0 length byte.
                If Me.Data.Length <> Me.bLc Then
                    Throw New clsPCSC.PcScException("Data Length does not match Lc")
                End If
                ByteOut(4) = Me.bLc
                offset += 1
                System.Array.Copy(Me.Data, 0, ByteOut, 5, Me.bLc)
                offset += Me.bLc
            End If
            If Me._bLe <> &H100 Then
                ByteOut(offset) = Me.bLe
                offset += 1
            End If
            ReDim Preserve ByteOut(offset - 1)
            Return ByteOut
        End Function
    End Class
    Public Class APDUT1Response
        ''' <summary>
        ''' The status word is the last two bytes, SW1 high and SW2 low. Example: a response ending
        ''' &amp;H12, &amp;H34 gives &amp;H1234.
        ''' </summary>
        Public Shared Function Code(ByRef response() As Byte) As System.UInt16
            If response.Length < 2 Then
                Throw New clsPCSC.PcScException("Response shorter than 2 bytes")
            End If
            Dim index As Integer = response.GetUpperBound(0)
            Code = CUShort((CInt(response(index - 1)) << 8) Or response(index))
        End Function
        ''' <summary>
        ''' Returns every byte except the trailing status word. Example: 5 bytes in gives the first
        ''' 3 out, and a 2-byte response gives an empty array.
        ''' </summary>
        Public Shared Function Data(ByRef response() As Byte) As Byte()

            If response.Length < 2 Then
                Throw New clsPCSC.PcScException("Response shorter than 2 bytes")
            End If
            Data = New Byte(response.Length - 3) {}
            If response.Length = 2 Then
                Data = New Byte() {}
            Else
                System.Array.Copy(response, Data, response.Length - 2)
            End If
        End Function


    End Class
    Public Class CardEvent
        Inherits System.EventArgs

    End Class
    Public Class PCSCEventArgs
        Inherits System.EventArgs
        Private _reader As String
        Private _state As Integer
        Private _oldstate As Integer


        Public Sub New(ByVal reader As String, ByVal state As Integer, ByVal oldstate As Integer)
            _reader = reader
            _state = state
            _oldstate = oldstate
        End Sub
        Public ReadOnly Property Reader() As String
            Get
                Reader = _reader
            End Get
        End Property
        Public ReadOnly Property State() As Int32
            Get
                State = _state
            End Get
        End Property
        Public ReadOnly Property PreviousState() As Int32
            Get
                PreviousState = _oldstate
            End Get
        End Property
        Public ReadOnly Property CardPresent() As Boolean
            Get
                CardPresent = MatchProperty(_state, SCARD_STATE.SCARD_STATE_PRESENT)
            End Get
        End Property
        Public ReadOnly Property InUse() As Boolean
            Get
                InUse = MatchProperty(_state, SCARD_STATE.SCARD_STATE_INUSE)
            End Get
        End Property
        Public ReadOnly Property Mute() As Boolean
            Get
                Mute = MatchProperty(_state, SCARD_STATE.SCARD_STATE_MUTE)
            End Get
        End Property
        Public ReadOnly Property UnPowered() As Boolean
            Get
                UnPowered = MatchProperty(_state, SCARD_STATE.SCARD_STATE_UNPOWERED)
            End Get
        End Property
        Public ReadOnly Property ATRMatch() As Boolean
            Get
                ATRMatch = MatchProperty(_state, SCARD_STATE.SCARD_STATE_ATRMATCH)
            End Get
        End Property
        Public ReadOnly Property Unavailable() As Boolean
            Get
                Unavailable = MatchProperty(_state, SCARD_STATE.SCARD_STATE_UNAVAILABLE)
            End Get
        End Property
        Private Function MatchProperty(ByVal currentstate As Integer, ByVal scard As SCARD_STATE) As Boolean
            ' True only when every bit of the flag is set in the state.
            MatchProperty = (currentstate And CInt(scard)) = CInt(scard)
        End Function
    End Class

    ''' <summary>
    ''' ByRef Byte parameters receive the first element of a managed array, which passes the array's
    ''' start. Callers must pass arrays with at least one element and give the real buffer length
    ''' separately.
    ''' </summary>
    Friend Class winSCard
        Friend Declare Function SCardEstablishContext Lib "winscard.dll" (ByVal dwScope As Integer, ByVal pvReserved1 As Integer, ByVal pvReserved2 As Integer, ByRef phContext As Integer) As Integer
        Friend Declare Function SCardListReadersA Lib "winscard.dll" (ByVal hContext As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal mzGroup As String, ByVal ReaderList As String, ByRef pcchReaders As Integer) As Integer
        Friend Declare Function SCardControl Lib "WINSCARD.DLL" (<[In]()> ByVal hCard As Integer, <[In]()> ByVal dwControlCode As Integer, <[In]()> ByRef pvInBuffer As Byte, <[In]()> ByVal cbInBufferSize As Integer, <Out()> ByRef pvOutBuffer As Byte, <[In]()> ByVal cbOutBufferSize As Integer, <Out()> ByRef pcbBytesReturned As Integer) As Integer

        Friend Declare Function SCardConnectA Lib "winscard.dll" (ByVal hContext As Integer, ByVal szReaderName As String, ByVal dwShareMode As Integer, ByVal dwPrefProtocol As Integer, ByRef hCard As Integer, ByRef ActiveProtocol As Integer) As Integer
        Friend Declare Function SCardReconnect Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwShareMode As Integer, ByVal dwPreferredProtocols As Integer, ByVal dwInitialization As Integer, ByRef pdwActiveProtocol As Integer) As Integer
        Friend Declare Function SCardDisconnect Lib "Winscard.dll" (ByVal hCard As Integer, ByVal Disposistion As Integer) As Integer
        Friend Declare Function SCardTransmit Lib "winscard.dll" (ByVal hCard As Integer, ByRef pioSendRequest As SCARD_IO_REQUEST, ByRef SendBuff As Byte, ByVal SendBuffLen As Integer, ByRef pioRecvRequest As SCARD_IO_REQUEST, ByRef RecvBuff As Byte, ByRef RecvBuffLen As Integer) As Integer
        Friend Declare Function SCardGetAttrib Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwAttrId As UInt32, ByRef pbAttr As Byte, ByRef pcbAttrLen As Integer) As Integer
        Friend Declare Function SCardSetAttrib Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwAttrId As UInt32, ByRef pbAttr As Byte, ByVal cbAttrLen As Integer) As Integer

        Friend Declare Function SCardReleaseContext Lib "Winscard.dll" (ByVal hContext As Integer) As Integer
        Friend Declare Function SCardBeginTransaction Lib "Winscard.dll" (ByVal hCard As Integer) As Integer
        Friend Declare Function SCardEndTransaction Lib "Winscard.dll" (ByVal hCard As Integer, ByVal Disposition As Integer) As Integer
        Friend Declare Function SCardState Lib "Winscard.dll" (ByVal hCard As Integer, ByRef State As Integer, ByRef Protocol As Integer, ByRef ATR As Byte, ByRef ATRLen As Integer) As Integer
        Friend Declare Function SCardStatus Lib "Winscard.dll" Alias "SCardStatusA" (ByVal hCard As Integer, ByVal szReaderName As String, ByRef pcchReaderLen As Integer, ByRef State As Integer, ByRef Protocol As Integer, ByRef ATR As Byte, ByRef ATRLen As Integer) As Integer
        ''' <summary>
        ''' In/Out makes the marshaller copy dwEventState, cbAtr and rgbAtr back into the managed
        ''' array after the call.
        ''' </summary>
        <DllImport("WINSCARD.DLL", EntryPoint:="SCardGetStatusChange", CharSet:=CharSet.Auto)> _
        Friend Shared Function SCardGetStatusChange(ByVal hContext As Integer, ByVal dwTimeout As Integer, <[In](), Out()> ByVal rgReaderStates() As clsPCSC.SCARD_READERSTATE, ByVal cReaders As Integer) As Integer
        End Function
        <DllImport("WINSCARD.DLL", EntryPoint:="SCardCancel", CharSet:=CharSet.Auto)> _
        Friend Shared Function SCardCancel(ByVal hContext As Integer) As Integer
        End Function
        <DllImport("WINSCARD.DLL", EntryPoint:="SCardFreeMemory", CharSet:=CharSet.Auto)> _
        Friend Shared Function SCardFreeMemory(ByVal hContext As Integer, ByRef readers As String) As Integer
        End Function

    End Class

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
            Public Structure ReaderState
        Public name As String
        Public CurrentState As Integer
        Public PreviousState As Integer
        Public ATR() As Byte
    End Structure
    ''' <summary>
    ''' Field order and the fixed 36-byte ATR block follow the native SCARD_READERSTATE layout that
    ''' SCardGetStatusChange reads and writes. Reordering or resizing them breaks marshalling.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Friend Structure SCARD_READERSTATE
        Friend szReader As String
        Friend pvUserData As Integer
        Friend dwCurrentState As Integer
        Friend dwEventState As Integer
        Friend cbAtr As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36, ArraySubType:=UnmanagedType.U1)> _
        Friend rgbAtr() As Byte
    End Structure
    ''' <summary>
    ''' Protocol control information for SCardTransmit, set from the protocol active on the card.
    ''' </summary>
    Public Structure SCARD_IO_REQUEST
        Public dwProtocol As Integer
        Public cbPciLength As Integer
    End Structure


#End Region
    '
#Region "Constructor"
    ''' <summary>
    ''' This sets the UI culture of the whole thread that creates the component, not only this
    ''' object.
    ''' </summary>
    Public Sub New()
        Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture
    End Sub

#End Region
    '
#Region "Overrides and Class Destruction"
    ''' <summary>
    ''' True only while a status thread object exists; always False in the designer. Setting True
    ''' starts monitoring Reader, or all readers when Reader is empty. Setting False stops
    ''' monitoring and releases hContext.
    ''' </summary>
    <DefaultValue(False), Description("Establishes a context to the winscard library and starts the status thread")> _
    Public Property Enabled As Boolean
        Get
            If Me.DesignMode = True Then
                Enabled = False
            Else
                Enabled = Not (Me.cardeventthread Is Nothing)

            End If

        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Me.StartThread()
            Else
                Me.StopThread()

            End If
        End Set
    End Property
    ''' <summary>
    ''' Two contexts result: hContext (user scope), created here for card work unless one exists,
    ''' and a system-scope context that the thread creates for itself. A running thread is kept.
    ''' The apartment must be set before Start, and success shows whether it was accepted.
    ''' </summary>
    <Description("Establishes a context to the winscard library and starts the status thread")> _
    Private Sub StartThread()
        Dim success As Boolean
        If Me.cardeventthread IsNot Nothing AndAlso Me.cardeventthread.IsAlive Then
            Return
        End If
        If Me.hContext = 0 Then
            Me.establishContext(SCARD_SCOPE.SCARD_SCOPE_USER)
        End If
        Debug.WriteLine("New Instance of clsPCSC initiated")
        Me.cardeventthread = New Thread(AddressOf Me.statuschangethread)
        Me.cardeventthread.Name = "winSCARD status change"
        success = Me.cardeventthread.TrySetApartmentState(ApartmentState.MTA)
        Debug.WriteLine("Starting Status Change thread with ApartmentState.MTA " & success.ToString)
        Me.cardeventthread.Priority = ThreadPriority.Lowest
        SyncLock ThreadLock
            Me._StatusThreadRunning = True
        End SyncLock

        Me.cardeventthread.Start()
        Debug.WriteLine("winSCARD status change thread started")
    End Sub
    ''' <summary>
    ''' Order matters. The running flag is cleared first so the loop stops once its wait returns.
    ''' Both contexts are then cancelled, which makes the blocked SCardGetStatusChange return
    ''' SCARD_E_CANCELED. Only after that can Join complete. Cancel failures are kept in sce and
    ''' otherwise ignored, so the Join and release still happen. The thread releases hContext_thread
    ''' itself; this method releases only hContext.
    ''' </summary>
    Private Sub StopThread()
        Dim sce As PcScException
        If cardeventthread Is Nothing Then
            Return
        End If
        SyncLock ThreadLock
            Me._StatusThreadRunning = False
        End SyncLock
        Try
            If Me.hContext <> 0 Then
                Me.Cancel(Me.hContext)
            End If
            If Me.hContext_thread <> 0 Then
                Me.Cancel(Me.hContext_thread)
            End If
        Catch ex As PcScException
            sce = ex

        End Try
        Me.cardeventthread.Join()
        winSCard.SCardReleaseContext(Me.hContext)

        Do While cardeventthread.IsAlive
        Loop
        ' Zeroed handles make Dispose skip them, and make connectToCard create a fresh context.
        Me.hContext = 0
        Me.hContext_thread = 0
        Me.hCard = 0
        Me.cardeventthread = Nothing
    End Sub
    ''' <summary>
    ''' Order matters: stop the thread (which cancels its wait), then close the card, then release
    ''' any context that is left.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Select Case disposing

            Case True
                Me.Enabled = False
                If Me.cardeventthread Is Nothing = False Then
                    If Me.cardeventthread.IsAlive Then
                        Me.StopThread()
                    End If
                End If
                Me.cardeventthread = Nothing
                If Me.Cardhandle <> 0 Then
                    Me.endSession()
                End If
                If Me.Context <> 0 Then
                    Me.ReleaseContext(Me.Context)
                End If
                If Not Me.readers Is Nothing Then
                    Me.readers = Nothing
                End If


        End Select
        MyBase.Dispose(disposing)

    End Sub

#End Region
    '
#Region "Properties"
    Public ReadOnly Property StatusThreadRunning() As Boolean
        Get
            Return Me._StatusThreadRunning
        End Get
    End Property
    <STAThread()> _
    Private Sub statuschangethread()
        Try
            Dim states_in_use As ReaderState()
            ' The thread owns a separate system-scope context so StopThread can cancel this wait
            ' without touching hContext. It is released in Finally on every exit path.
            Me.hContext_thread = Me.CreateContext(SCARD_SCOPE.SCARD_SCOPE_SYSTEM)
            SyncLock ThreadLock
                ' Reader is read under the same lock its setter uses. An empty Reader watches
                ' every attached reader; otherwise only the selected one is watched.
                states_in_use = Me.GetStatusChangeDefaultValue(Me.Reader)
            End SyncLock
            Do While Me.StatusThreadRunning
                Try
                    ' The states returned by one wait are fed into the next, so each wait blocks
                    ' until a reader differs from the last reported state. Int32.MaxValue
                    ' milliseconds is about 24.8 days. On cancel or timeout the call returns
                    ' Nothing instead of throwing; the last states are kept and the loop
                    ' condition decides whether to wait again.
                    Dim changed_states As ReaderState() = Me.GetStatusChange(Me.hContext_thread, System.Int32.MaxValue, states_in_use)
                    If changed_states Is Nothing Then Continue Do
                    states_in_use = changed_states
                Catch ex As PcScException
                    ' Any other PC/SC failure ends monitoring: the loop exits at the next check
                    ' and the context is released in Finally.
                    SyncLock ThreadLock
                        _StatusThreadRunning = False
                    End SyncLock

                End Try
                If Not Me.StatusThreadRunning Then Exit Do
                For Each RS As ReaderState In states_in_use


                    ' Only readers flagged CHANGED by the last wait raise events.
                    If (RS.CurrentState And SCARD_STATE.SCARD_STATE_CHANGED) = SCARD_STATE.SCARD_STATE_CHANGED Then
                        ' The same argument object goes to Card_StateChange and to every specific
                        ' event raised below for this reader.
                        Dim args() As Object = {Me, New PCSCEventArgs(RS.name, RS.CurrentState, RS.PreviousState)}
                        Me.ProcessDelegate(Me.Card_StateChangeEvent, args)
                        Debug.WriteLine("Card_StateChangeEvent Raised")
                        Dim state_mask As Integer = SCARD_STATE.SCARD_STATE_EMPTY
                        ' GetValues returns the flags in ascending order (UNAWARE, IGNORE, CHANGED
                        ' ... UNPOWERED), so EMPTY is tested before PRESENT, INUSE, MUTE and
                        ' UNPOWERED. An event fires only when a watched bit turns on. A bit
                        ' turning off raises nothing by itself. Example: PreviousState &H0 (first
                        ' wait) and CurrentState &H122 raise Card_Present and then Card_InUse.
                        ' PreviousState &H122 and CurrentState &H12 raise only Card_NotPresent,
                        ' because Exit For stops the scan at EMPTY.
                        For Each I As Integer In System.[Enum].GetValues(GetType(SCARD_STATE))
                            state_mask = I
                            If (RS.CurrentState And state_mask) <> (RS.PreviousState And state_mask) Then
                                Dim current_state As Integer = RS.CurrentState And state_mask
                                If current_state = clsPCSC.SCARD_STATE.SCARD_STATE_EMPTY Then
                                    Me.ProcessDelegate(Me.Card_NotPresentEvent, args)
                                    Debug.WriteLine("Card not present")
                                    Exit For
                                End If
                                If current_state = clsPCSC.SCARD_STATE.SCARD_STATE_PRESENT Then
                                    Me.ProcessDelegate(Me.Card_PresentEvent, args)
                                    Debug.WriteLine("Card present")

                                ElseIf current_state = clsPCSC.SCARD_STATE.SCARD_STATE_INUSE Then
                                    Me.ProcessDelegate(Me.Card_InUseEvent, args)
                                    Debug.WriteLine("Card inuse")

                                ElseIf current_state = clsPCSC.SCARD_STATE.SCARD_STATE_MUTE Then
                                    Me.ProcessDelegate(Me.Card_MuteEvent, args)
                                    Debug.WriteLine("Card mute")

                                ElseIf current_state = clsPCSC.SCARD_STATE.SCARD_STATE_UNPOWERED Then
                                    Me.ProcessDelegate(Me.Card_UnPoweredEvent, args)
                                    Debug.WriteLine("Card not powered")

                                End If
                            End If
                            Debug.WriteLine("End of state check")
                        Next

                    End If
                Next
                Debug.WriteLine("Status change thread runthread = " & Me.StatusThreadRunning.ToString)
            Loop

        Catch ex As PcScException
            Debug.WriteLine("Status change thread exception " & ex.ToString)
            SyncLock ThreadLock
                _StatusThreadRunning = False
            End SyncLock

        Finally
            Debug.WriteLine("Status change thread ended")
            winSCard.SCardReleaseContext(Me.hContext_thread)
        End Try

    End Sub
    ''' <summary>
    ''' Each handler is called separately. A target that implements ISynchronizeInvoke and needs
    ''' marshalling, such as a control created on another thread, is queued with BeginInvoke, so the
    ''' status thread never waits for it. A handler on a shared method (Target is Nothing) runs
    ''' directly on the status thread. For any other target, the late-bound assignment below fails
    ''' its cast before handled is set, and the Catch runs the handler directly instead. An
    ''' exception from a handler called inside the Try is swallowed, so later handlers still run. An
    ''' exception from the call in the Catch leaves this method.
    ''' </summary>
    Private Sub ProcessDelegate(ByVal ev As [Delegate], ByRef args() As Object)
        If ev Is Nothing = False Then
            Dim obj As [Delegate]
            For Each obj In ev.GetInvocationList
                Dim handled As Boolean = False
                Try
                    Dim sync As System.ComponentModel.ISynchronizeInvoke = obj.Target
                    If sync IsNot Nothing AndAlso sync.InvokeRequired Then
                        handled = True
                        sync.BeginInvoke(obj, args)
                    Else
                        handled = True
                        obj.DynamicInvoke(args)
                    End If
                Catch ex As Exception
                    If handled = False Then
                        obj.DynamicInvoke(args)
                    End If
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Calls every handler through InvokeDelegate and does nothing when del is Nothing.
    ''' </summary>
    Private Sub ProcessDelegate1(ByVal del As [Delegate], ByVal args() As Object)
        If del Is Nothing = True Then Return
        Dim obj As [Delegate]
        For Each obj In del.GetInvocationList
            InvokeDelegate(obj, args)

        Next
    End Sub
    ''' <summary>
    ''' Same routing as ProcessDelegate, but the target type is checked with TypeOf, so a target
    ''' that does not marshal runs directly without a cast failure.
    ''' </summary>
    Private Sub InvokeDelegate(ByVal del As [Delegate], ByVal args() As Object)
        If TypeOf del.Target Is ISynchronizeInvoke AndAlso DirectCast(del.Target, ISynchronizeInvoke).InvokeRequired Then

            Try
                DirectCast(del.Target, ISynchronizeInvoke).BeginInvoke(del, args)
            Catch ex As clsPCSC.PcScException

            End Try


        Else
            del.DynamicInvoke(args)

        End If
    End Sub
    <Description("Returns the current context with the winsCard PCSC dll")> _
    <DefaultValue(0)> _
    <Category("Properties - Winscard")> _
    Public ReadOnly Property Context() As Integer
        Get
            Return Me.hContext
        End Get
    End Property
    <Description("Returns the current handle being used on a card")> _
    <Category("Properties - Card")> _
    <DefaultValue(0)> _
    Public ReadOnly Property Cardhandle() As Integer
        Get
            Return Me.hCard
        End Get
    End Property
    <Description("Returns a Collection of strings - names of card readers")> _
    <Category("Properties - Reader")> _
    Public ReadOnly Property CardReaders() As Collections.Generic.List(Of String)
        Get
            If Me.DesignMode = True Then
                Return New Collections.Generic.List(Of String)
            Else
                Return Me.UpdateCardReaders()

            End If

        End Get
    End Property
    <Description("The current protocol being used to interface to a card")> _
    <Category("Properties - Card")> _
    <DefaultValue(0)> _
    Public ReadOnly Property CurrentProtocol() As Integer
        Get
            Return Me.crdProtocol
        End Get
    End Property
    <Description("Returns the current share level allowed to access a card that is being accessed")> _
    <Category("Properties - Card")> _
    <DefaultValue(0)> _
    Public ReadOnly Property CurrentShareLevel() As Integer
        Get
            Return Me.crdShare
        End Get
    End Property
    <Category("Properties - Reader")> _
    <DefaultValue("")> _
    <Description("Sets the card reader to access")> _
    Public Property Reader() As String
        Get

            If DesignMode = False Then
                Return Me.strCrdReader
            Else
                Return ""
            End If

        End Get
        Set(ByVal Value As String)
            ' At run time this stops the status thread and does not restart it; set Enabled again
            ' to watch the new reader. The name must be in the current reader list, otherwise
            ' PcScException is thrown.
            Dim args() As Object
            If DesignMode = True Then
                Me.strCrdReader = Value
            Else

                If Me.Enabled = True Then
                    Me.Enabled = False
                End If

                If Not Me.CardReaders.Contains(Value) Then
                    Throw New PcScException("Reader '" & Value & "'not found")
                End If
                ' Written under ThreadLock because the status thread reads Reader when it starts.
                SyncLock ThreadLock
                    Me.strCrdReader = Value
                End SyncLock
                ' Card_ReaderChanged carries the new name with both states UNAWARE.
                args = {Me, New PCSCEventArgs(Value, SCARD_STATE.SCARD_STATE_UNAWARE, SCARD_STATE.SCARD_STATE_UNAWARE)}
                Me.ProcessDelegate(Me.Card_ReaderChangedEvent, args)

            End If

        End Set
    End Property

#End Region
    '
#Region "Sub Functions"
    ''' <summary>
    ''' Both reserved arguments are passed as 0. In the designer no context is created and 0 is
    ''' returned; otherwise a failure throws with the PC/SC code.
    ''' </summary>
    Public Function CreateContext(ByVal scope As SCARD_SCOPE) As Integer
        Dim hContext As Integer
        Dim lngReturn As Integer
        Dim eMsg As clsErrorMessage
        If Me.DesignMode = False Then

            lngReturn = winSCard.SCardEstablishContext(scope, SCARD_S_SUCCESS, SCARD_S_SUCCESS, hContext)
            If lngReturn <> SCARD_S_SUCCESS Then
                eMsg = New clsErrorMessage(lngReturn)
                Debug.WriteLine("Error Connecting to reader" & eMsg.errMessage)
                Throw New PcScException(eMsg.errMessage, lngReturn)
            End If
            Debug.WriteLine("SCardEstablishContext OK")
            Return hContext
        Else
            Return 0
        End If
    End Function
    Private Function ReleaseContext() As Boolean
        Return Me.ReleaseContext(Me.hContext)
    End Function
    Private Function ReleaseContext(ByVal context As Integer) As Boolean
        Dim result As Integer
        result = winSCard.SCardReleaseContext(context)
        Return result = SCARD_S_SUCCESS

    End Function
    Public Function establishContext() As Boolean
        Return Me.establishContext(SCARD_SCOPE.SCARD_SCOPE_USER)
    End Function
    ''' <summary>
    ''' True when a non-zero context handle was stored.
    ''' </summary>
    Public Function establishContext(ByVal scope As SCARD_SCOPE) As Boolean
        Me.hContext = CreateContext(scope)
        Return Me.hContext <> Nothing

    End Function
    ''' <summary>
    ''' Each call opens and releases its own system-scope context, so CardReaders enumerates afresh
    ''' on every read and needs no prior establishContext.
    ''' </summary>
    Private Function UpdateCardReaders() As Collections.Generic.List(Of String)
        If Me.DesignMode = False Then
            Dim hConnectContext As Integer
            hConnectContext = Me.CreateContext(SCARD_SCOPE.SCARD_SCOPE_SYSTEM)
            Try
                UpdateCardReaders = Me.UpdateCardReaders(hConnectContext)
            Finally
                winSCard.SCardReleaseContext(hConnectContext)
            End Try
        Else

            UpdateCardReaders = New Collections.Generic.List(Of String)
        End If

    End Function
    ''' <summary>
    ''' The reader list comes back as names separated by NUL and ending in a double NUL, in a
    ''' 999-character buffer pre-filled with spaces. Splitting on NUL and dropping blank pieces
    ''' removes the terminators and the padding. Example: "R1" NUL "R2" NUL NUL followed by spaces
    ''' gives {"R1", "R2"}.
    ''' </summary>
    Private Function UpdateCardReaders(ByVal mycontext As Integer) As Collections.Generic.List(Of String)
        Dim rdrBuffer As String = New String(" "c, 999)
        Dim lenofbyte As Integer = 999
        Dim retval As Integer
        Dim rdrList As New Collections.Generic.List(Of String)
        Dim tempArray() As String
        Dim tempString As String
        retval = winSCard.SCardListReadersA(mycontext, Nothing, rdrBuffer, lenofbyte)
        Dim eMsg As clsErrorMessage
        If retval <> SCARD_S_SUCCESS Then
            eMsg = New clsErrorMessage(retval)
            If Me.DesignMode = False Then
                Throw New PcScException(eMsg.errMessage, retval)
            End If
        End If
        tempArray = rdrBuffer.Split(ControlChars.NullChar)
        rdrBuffer = Nothing
        rdrList.Clear()
        For Each tempString In tempArray
            If tempString.Trim.Length > 0 Then rdrList.Add(tempString)
        Next
        Return rdrList

    End Function

#Region "connection control"
    ''' <summary>
    ''' Connects to Reader, creating a user-scope context first if none exists. The active protocol
    ''' returned is stored for TransmitApdu and ReconnectToCard.
    ''' </summary>
    Public Sub connectToCard(ByVal share_type As SCARD_SHARE, ByVal ProtocolIn As SCARD_PROTOCOL)
        Dim ProtocolOut As Integer = 0
        Dim retval As Integer
        If Me.hContext = Nothing Then
            Me.establishContext()

        End If
        retval = winSCard.SCardConnectA(Me.hContext, Me.strCrdReader, share_type, ProtocolIn, Me.hCard, ProtocolOut)

        Dim eMsg As clsErrorMessage
        If retval <> SCARD_S_SUCCESS Then
            eMsg = New clsErrorMessage(retval)
            Throw New PcScException(eMsg.errMessage, retval)
        End If
        Me.crdProtocol = ProtocolOut
        Me.crdShare = share_type
        Debug.WriteLine("Connection OK")

    End Sub
    ''' <summary>
    ''' The parameterless and share-only overloads default to exclusive access; the protocol-only
    ''' overload uses shared access.
    ''' </summary>
    Public Sub connectToCard()
        'default Behavior
        connectToCard(SCARD_SHARE.SCARD_SHARE_EXCLUSIVE, SCARD_PROTOCOL.SCARD_PROTOCOL_DEFAULT)
    End Sub
    Public Sub connectToCard(ByVal share_type As SCARD_SHARE)
        connectToCard(share_type, SCARD_PROTOCOL.SCARD_PROTOCOL_DEFAULT)
    End Sub
    Public Sub connectToCard(ByVal ProtocolIn As SCARD_PROTOCOL)
        connectToCard(SCARD_SHARE.SCARD_SHARE_SHARED, ProtocolIn)
    End Sub
    ''' <summary>
    ''' Cold-resets the card on the existing handle, requesting the stored share mode and last
    ''' active protocol, then stores the protocol now active. Returns True or throws.
    ''' </summary>
    Public Function ReconnectToCard() As Boolean
        Dim ProtocolOut As Integer = 0
        Dim retval As Integer

        retval = winSCard.SCardReconnect(Me.hCard, Me.crdShare, Me.crdProtocol, SCARD_COLD_RESET, ProtocolOut)
        If retval <> Nothing Then
            Dim eMsg As New clsErrorMessage(retval)
            Throw New PcScException(eMsg.errMessage, retval)
        End If
        Me.crdProtocol = ProtocolOut


        Debug.WriteLine("Connection OK")
        Return True

    End Function

#End Region
    Private Function beginTransaction() As Boolean
        Dim retval As Integer = winSCard.SCardBeginTransaction(Me.hCard)
        If retval <> SCARD_S_SUCCESS Then
            Dim eMsg As New clsErrorMessage(retval)
            Throw New PcScException(eMsg.errMessage, retval)
        End If

        Debug.WriteLine("SCardBeginTransaction OK")
        Return True

    End Function
    ''' <summary>
    ''' Needs a connected card. ATRLength_ goes in as the buffer size and comes back as the ATR
    ''' length, and the array is trimmed to it.
    ''' </summary>
    Public Function getStatus() As Scard_Status

        Dim ATR_ As Scard_Status

        Dim retval As Integer = Nothing
        ATR_.ATR = New Byte(SCARD_ATR_LENGTH) {}
        Dim ATRLength_ As Integer = SCARD_ATR_LENGTH
        retval = winSCard.SCardState(Me.hCard, ATR_.State, ATR_.Protocol, ATR_.ATR(0), ATRLength_)
        Dim eMsg As clsErrorMessage
        If retval <> SCARD_S_SUCCESS Then
            eMsg = New clsErrorMessage(retval)
            Throw New PcScException(eMsg.errMessage, retval)
        End If
        ReDim Preserve ATR_.ATR(ATRLength_ - 1)
        Debug.WriteLine("SCardState OK")
        Dim displayATR As New Text.StringBuilder
        Dim BufferByte As Byte

        For Each BufferByte In ATR_.ATR
            displayATR.Append(BufferByte.ToString("X2", CultureInfo.CurrentCulture))
            displayATR.Append(" ")
        Next
        Debug.WriteLine("ATR : " & displayATR.ToString)
        Debug.WriteLine("ATR Length : " & ATRLength_.ToString(CultureInfo.CurrentCulture))
        Return ATR_

    End Function


    Public Function GetAtr() As Byte()
        GetAtr = New Byte() {}
        GetReaderCapabilities(SCardReaderCapability.ATRString, GetAtr)

    End Function


    Public Function GetVendorIFDVersion() As Byte()
        Return GetVendorIFDVersion(Me.hCard)

    End Function

    Private Function GetVendorIFDVersion(ByVal hcard As Integer) As Byte()
        Dim Bytesreturn(7) As Byte
        If GetReaderCapabilities(hcard, SCardReaderCapability.VendorIFDVersion, Bytesreturn) = True Then
            GetVendorIFDVersion = Bytesreturn
        Else
            Return New Byte() {0, 0, 0, 0, 0, 0, 0, 0}
        End If
    End Function
    Public Function GetVendorIFDSerial() As Byte()
        GetVendorIFDSerial = New Byte() {}
        If GetReaderCapabilities(SCardReaderCapability.VendorIFDSerialNo, GetVendorIFDSerial) = True Then
        Else
            Return New Byte() {}
        End If
    End Function
    Private Function GetVendorIFDSerial(ByVal hcard As Integer) As Byte()
        GetVendorIFDSerial = New Byte() {}
        If GetReaderCapabilities(hcard, SCardReaderCapability.VendorIFDSerialNo, GetVendorIFDSerial) = True Then
        Else
            Return New Byte() {}
        End If
    End Function

    Public Function GetVendorName() As String
        Dim strVendor As String
        Dim attrBytes(-1) As Byte
        If GetReaderCapabilities(SCardReaderCapability.VendorName, attrBytes) = True Then
            strVendor = Text.Encoding.ASCII.GetString(attrBytes)
            Return strVendor
        Else
            Return "Invalid Return"
        End If
    End Function
    Public Function GetVendorIFDType() As String
        Dim strVendor As String
        Dim attrBytes(-1) As Byte
        If GetReaderCapabilities(SCardReaderCapability.VendorIFDType, attrBytes) = True Then
            strVendor = Text.Encoding.ASCII.GetString(attrBytes)
            Return strVendor
        Else
            Return "Invalid Return"
        End If
    End Function
    Public Function GetDeviceUnit() As Integer
        ' returns the device number within the reader - probably always a one for contact smart card readers

        Dim intUnit(-1) As Byte

        If GetReaderCapabilities(SCardReaderCapability.DeviceUnit, intUnit) = True Then
            ' The attribute is a DWORD. ToInt32 reads the first four bytes little-endian, so {1,
            ' 0, 0, 0} gives 1.
            Return System.BitConverter.ToInt32(intUnit, 0)
        Else
            Return Nothing
        End If

    End Function
    Public Function GetDeviceFriendlyName() As String
        Dim attrBytes(-1) As Byte

        If GetReaderCapabilities(SCardReaderCapability.DeviceFriendlyName, attrBytes) = True Then
            Return Text.Encoding.ASCII.GetString(attrBytes)
        Else
            Return "Invalid Return"
        End If


    End Function
    Public Function GetDeviceSystemName() As String
        Dim attrBytes(-1) As Byte

        If GetReaderCapabilities(SCardReaderCapability.DeviceSystemName, attrBytes) = True Then
            Return Text.Encoding.ASCII.GetString(attrBytes)
        Else
            Return "Invalid Return"
        End If
    End Function

    Public Function TransmitApdu(ByRef apduCommand As APDURec) As Byte()
        Return Me.TransmitApdu(apduCommand.ToByteArray)
    End Function
    ''' <summary>
    ''' The command is copied into a working buffer and trimmed to its own length, so
    ''' apduCommandArray is left unchanged. A command over 601 bytes makes Array.Copy throw. Nothing
    ''' or an empty array throws before any PC/SC call. Both PCI headers use the protocol stored by
    ''' the last connect, so connectToCard or ReconnectToCard must have run. ResponseLength goes in
    ''' as 600 and comes back as the bytes received, and the reply is trimmed to it with the status
    ''' word included (see APDUT1Response).
    ''' </summary>
    Public Function TransmitApdu(ByRef apduCommandArray() As Byte) As Byte()
        Dim ResponseAPDU() As Byte
        Dim result As Integer
        Dim io_send_request As SCARD_IO_REQUEST
        Dim io_recv_request As SCARD_IO_REQUEST
        Dim APDUCommand() As Byte
        Dim commandsize As Integer = 0
        Dim apduerror As clsErrorMessage

        ReDim APDUCommand(600)
        ReDim ResponseAPDU(600)

        Dim ResponseLength As Integer = 600
        If apduCommandArray Is Nothing = False Then
            commandsize = apduCommandArray.Length
            Array.Copy(apduCommandArray, APDUCommand, apduCommandArray.Length)
            ReDim Preserve APDUCommand(commandsize - 1)
        End If


        If commandsize > 0 Then
            io_send_request.dwProtocol = Me.CurrentProtocol
            ' cbPciLength is the size of SCARD_IO_REQUEST, two Integers, 8 bytes.
            io_send_request.cbPciLength = Len(io_send_request)

            io_recv_request.dwProtocol = Me.CurrentProtocol
            io_recv_request.cbPciLength = Len(io_recv_request)
            result = winSCard.SCardTransmit(Me.hCard, io_send_request, APDUCommand(0), commandsize, io_recv_request, ResponseAPDU(0), ResponseLength)
        Else
            Throw New PcScException("No Data in APDU to transmit")
        End If

        If result <> 0 Then
            apduerror = New clsErrorMessage(result)
            Throw New PcScException(apduerror.errMessage, result)

        End If
        ReDim Preserve ResponseAPDU(ResponseLength - 1)
        Return ResponseAPDU

    End Function

    Public Sub establishSession()
        Me.connectToCard()
    End Sub
    ''' <summary>
    ''' Return codes are ignored, so this runs even without an open transaction. The card is powered
    ''' down on disconnect, and hCard is cleared so Dispose does not disconnect again.
    ''' </summary>
    Public Sub endSession()
        'end the transaction
        winSCard.SCardEndTransaction(Me.hCard, SCARD_OnClose.SCARD_LEAVE_CARD)
        winSCard.SCardDisconnect(Me.hCard, SCARD_OnClose.SCARD_UNPOWER_CARD)
        Me.hCard = 0

    End Sub
    ''' <summary>
    ''' ControlCommand and ControlOut must each hold at least one element, since element 0 is passed
    ''' as the buffer start. ControlOut.Length is the output capacity. On success ControlOut is
    ''' replaced by an array of exactly the returned bytes, empty when none. Returns 0 on success;
    ''' failures throw.
    ''' </summary>
    Public Function SCard_Control(ByVal ControlCode As Integer, ByVal ControlCommand() As Byte, ByRef ControlOut() As Byte) As Integer
        ' had to make ControlCommand As Null terminated String but that prevented sending binary inputs like 00
        ' So had to use a byte array, so that send variable would not be Null Terminated
        Dim BytesOut As Integer = 255
        Dim LenOfCommand As Integer
        Dim lenOutput As Integer
        LenOfCommand = ControlCommand.Length
        lenOutput = ControlOut.Length
        Dim temp As Integer = 0

        temp = winSCard.SCardControl(Me.hCard, ControlCode, ControlCommand(0), LenOfCommand, ControlOut(0), lenOutput, BytesOut)

        If temp <> 0 Then
            Dim eMsg As New clsErrorMessage(temp)
            Throw New PcScException(eMsg.errMessage, temp)

        Else
            Debug.WriteLine("SCard_Control OK")
            If BytesOut > 0 Then
                ReDim Preserve ControlOut(BytesOut - 1)
            End If
            If BytesOut = 0 Then
                ControlOut = New Byte() {}
            End If
            Return temp
        End If

    End Function

    Public Function GetReaderCapabilities(ByVal nTag As SCardReaderCapability, ByRef vbValue() As Byte) As Boolean
        Return GetReaderCapabilities(Me.hCard, nTag, vbValue)

    End Function

    ''' <summary>
    ''' Works on the card handle, so a card must be connected. The attribute is read into a
    ''' 1001-byte buffer, and length goes in as that size and comes back as the bytes written.
    ''' vbValue is replaced by the trimmed copy. Returns True or throws; it never returns False.
    ''' </summary>
    Private Function GetReaderCapabilities(ByVal hcard As Integer, ByVal nTag As SCardReaderCapability, ByRef vbValue() As Byte) As Boolean
        Dim byteCodeData(1000) As Byte
        Dim length As Integer
        length = byteCodeData.Length
        Dim temp As Integer
        temp = winSCard.SCardGetAttrib(hcard, nTag, byteCodeData(0), length)
        If temp = 0 Then
            'Values were returned
            ReDim Preserve byteCodeData(length - 1)
            vbValue = byteCodeData
            Return True
        Else
            Dim eMsg As New clsErrorMessage(temp)
            Throw New PcScException(eMsg.errMessage, temp)
        End If

    End Function
    ''' <summary>
    ''' vbValue must hold at least one element, and its full length is sent. Returns True or throws.
    ''' </summary>
    Public Function SetReaderCapabilities(ByVal nTag As SCardReaderCapability, ByRef vbValue() As Byte) As Boolean
        Dim StrLength As Integer = vbValue.Length
        Dim dwResult As Integer
        dwResult = winSCard.SCardSetAttrib(Me.hCard, nTag, vbValue(0), StrLength)
        If dwResult = SCARD_S_SUCCESS Then
            ReDim Preserve vbValue(StrLength - 1)
            Return True
        Else
            Dim eMsg As New clsErrorMessage(dwResult)
            Throw New PcScException(eMsg.errMessage, dwResult)
        End If
    End Function
    Public Function Cancel() As Boolean
        Return Me.Cancel(Me.hContext)

    End Function
    ''' <summary>
    ''' Makes a blocking SCardGetStatusChange on that context return SCARD_E_CANCELED. Failures
    ''' throw, and success leaves the result at the Boolean default False.
    ''' </summary>
    Private Function Cancel(ByVal hCancelContext As Integer) As Boolean
        Dim intReturn As Integer = 0
        intReturn = winSCard.SCardCancel(hCancelContext)
        If intReturn <> 0 Then
            Dim eMsg As New clsErrorMessage(intReturn)
            Throw New PcScException(eMsg.errMessage, intReturn)
        End If

    End Function
    Public Function GetStatusChangeDefaultValue() As ReaderState()
        Return Me.GetStatusChangeDefaultValue("")
    End Function
    ''' <summary>
    ''' An empty Reader gives one entry per attached reader, otherwise a single entry for Reader.
    ''' All start UNAWARE, so the first wait returns at once with the real state.
    ''' </summary>
    Public Function GetStatusChangeDefaultValue(ByVal Reader As String) As ReaderState()
        Dim cardreaders As Generic.List(Of String) = Me.CardReaders
        Dim Count As Integer = CInt(IIf(Reader = "", cardreaders.Count, 1))
        Dim tempstates(Count - 1) As ReaderState
        Dim index As Integer
        For index = 0 To Count - 1
            tempstates(index).name = CStr(IIf(Reader = "", cardreaders.Item(index), Reader))
            tempstates(index).CurrentState = SCARD_STATE.SCARD_STATE_UNAWARE
            tempstates(index).PreviousState = SCARD_STATE.SCARD_STATE_UNAWARE
            tempstates(index).ATR = Nothing
        Next
        Return tempstates


    End Function
    Public Function Scard_State_BitSet(ByVal reader_state As Integer, ByVal state As SCARD_STATE) As Boolean
        Return (reader_state And CInt(state)) = CInt(state)

    End Function
    ''' <summary>
    ''' Uses hContext, so establishContext or Enabled must have created it first.
    ''' </summary>
    Public Function GetStatusChange(ByVal nTimeout As Integer, ByVal states() As ReaderState) As ReaderState()
        Return Me.GetStatusChange(Me.hContext, nTimeout, states)
    End Function
    ''' <summary>
    ''' Each entry's CurrentState is passed as dwCurrentState, and the call returns when any
    ''' reader's actual state differs from it or nTimeout milliseconds pass. In the result,
    ''' CurrentState is the new dwEventState and PreviousState is the CurrentState passed in, so
    ''' callers can compare bit by bit. Cancel and timeout return Nothing, so callers must check
    ''' before use. Other failures throw a PcScException whose ErrorCode is 0.
    ''' </summary>
    Private Function GetStatusChange(ByVal hContext As Integer, ByVal nTimeout As Integer, ByVal states() As ReaderState) As ReaderState()
        Debug.WriteLine("GetStatusChange Start")
        Dim vbReturn As Integer
        Dim cReaders As Integer
        Dim states_in_use() As SCARD_READERSTATE
        Dim newstates() As ReaderState


        ReDim newstates(states.GetUpperBound(0))
        ReDim states_in_use(states.GetUpperBound(0))
        Dim index As Integer
        For index = states.GetLowerBound(0) To states.GetUpperBound(0)
            states_in_use(index).szReader = states(index).name
            states_in_use(index).dwCurrentState = states(index).CurrentState
            states_in_use(index).cbAtr = 0
            states_in_use(index).rgbAtr = Nothing
            states_in_use(index).dwEventState = 0
            states_in_use(index).pvUserData = 0
        Next
        cReaders = states_in_use.Length
        vbReturn = winSCard.SCardGetStatusChange(hContext, nTimeout, states_in_use, cReaders)
        If vbReturn = SCARD_S_SUCCESS Then
            For index = states.GetLowerBound(0) To states.GetUpperBound(0)
                newstates(index).name = states_in_use(index).szReader
                newstates(index).CurrentState = states_in_use(index).dwEventState
                ' ATR is copied only when the marshaller handed back an array; otherwise it
                ' becomes an empty array, never Nothing.
                If states_in_use(index).cbAtr > 0 AndAlso states_in_use(index).rgbAtr Is Nothing = False Then
                    ReDim newstates(index).ATR(states_in_use(index).cbAtr - 1)
                    Buffer.BlockCopy(states_in_use(index).rgbAtr, 0, newstates(index).ATR, 0, states_in_use(index).cbAtr)

                Else
                    ReDim newstates(index).ATR(-1)
                End If
                newstates(index).PreviousState = states(index).CurrentState

            Next
            Return newstates
        ElseIf (vbReturn And &HFFFFFFFFL) = SCardReaderErrorCode.SCARD_E_CANCELED OrElse _
            (vbReturn And &HFFFFFFFFL) = SCardReaderErrorCode.SCARD_E_TIMEOUT Then

            'Cancelled or Timeout
            Return Nothing
        Else
            Throw New PcScException((New clsErrorMessage(vbReturn)).errMessage)

        End If

    End Function
    ''' <summary>
    ''' Looks the code up in the system message table with insert sequences ignored:
    ''' FORMAT_MESSAGE_ALL = &amp;H200 + &amp;H1000 = &amp;H1200. The text is read into a
    ''' 999-character buffer and trimmed.
    ''' </summary>
    Public Class clsErrorMessage
        Private errorMsg As String

        Private Declare Function formatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByRef lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As Integer) As Integer

        ReadOnly Property errMessage() As String
            Get
                Return errorMsg

            End Get
        End Property


        Public Sub New(ByVal errorCode As Integer)
            Me.errorMsg = Me.errormsgStr(errorCode)


        End Sub

        Private Function errormsgStr(ByVal errorCode As Integer) As String
            Dim sBuffer As String = New String(" "c, 999)
            Const FORMAT_MESSAGE_ALL As Integer = eFORMAT_MESSAGE.FORMAT_MESSAGE_IGNORE_INSERTS + eFORMAT_MESSAGE.FORMAT_MESSAGE_FROM_SYSTEM

            formatMessage(FORMAT_MESSAGE_ALL, 0, errorCode, 0, sBuffer, 999, 0)
            errormsgStr = sBuffer.Trim()


        End Function

        Public Enum eFORMAT_MESSAGE As Integer
            FORMAT_MESSAGE_NONE = &H0 '  //No flags for this API. 
            FORMAT_MESSAGE_ALLOCATE_BUFFER = &H100 '    //Allocate Buffer mode is needed when passing pointer to the variable as the Buffer argument
            FORMAT_MESSAGE_IGNORE_INSERTS = &H200 ' //Insert sequences are ignored, format spec is fully formatted already
            FORMAT_MESSAGE_FROM_STRING = &H400 '       //May get unexpected result if this flag and the others are off. Or if more flags are specified but does not understand. 
            ' //This flag tells me that the lpSource argument is a formatted string.
            FORMAT_MESSAGE_FROM_HMODULE = &H800 '  //My message source strings/codes are stored in a resource
            FORMAT_MESSAGE_FROM_SYSTEM = &H1000 '  //Message source strings/code are in the system error codes, ask API for this particular string ID
            FORMAT_MESSAGE_ARGUMENT_ARRAY = &H2000 '    //Insert sequences are replace by values in Arguments array which is probably from a va_list structure.
            FORMAT_MESSAGE_MAX_WIDTH_MASK = &HFF '      //FormatMessage ignores line breaks when it carries out the wrapping
            FORMAT_MESSAGE_ALL = &H1200
        End Enum

    End Class
    Public Class PcScException
        Inherits Exception
        Private _errorcode As Integer

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' ErrorCode stays 0 for exceptions built from a message only.
        ''' </summary>
        Public Sub New(ByVal errmessage As String)
            MyBase.New(errmessage)
            Me._errorcode = Nothing
        End Sub
        Public Sub New(ByVal errmessage As String, ByVal errcode As Integer)
            MyBase.New(errmessage)
            Me._errorcode = errcode
        End Sub
        Public ReadOnly Property ErrorCode() As Integer
            Get
                Return Me._errorcode
            End Get
        End Property
    End Class
#End Region
    Public Enum SCardReaderCapability As UInteger
        ' Attribute ID                    Type           Meaning
        ATRString = &H90303         ' byte()      A byte string containing
        ' the card's ATR - see note
        ChannelID = &H20110
        ' DWORD         Two bytes.
        ' The Class of communication (byte 1) and the card reader index (byte 2)
        Characteristics = &H60150
        ' DWORD         The card reader's characteristics.
        ' Any combination of:
        '              SCARD_CHARACTERISTICS_NPS
        '              SCARD_CHARACTERISTICS_HSP
        CurrentBWT = &H80209 ' DWORD         The current block waiting time
        CurrentCLK = &H80202 ' DWORD         The current clock rate in KHz
        CurrentCWT = &H8020A ' DWORD         The current character waiting time
        CurrentD = &H80204   ' DWORD         The current "D"
        ' The multiplier on the clock rate to
        ' obtain the communication speed
        CurrentEBCEncoding = &H8020B
        ' DWORD         Any one of:
        '              SCARD_EBC_ENCODING_CHARACTER_WISE
        '              SCARD_EBC_ENCODING_BLOCK_WISE
        CurrentF = &H80203   ' DWORD         The current "F"
        ' The divider of the clock rate to
        ' obtain the communication speed
        CurrentIFSC = &H80207
        ' DWORD         Current IFS (Information Field Size)
        CurrentIFSD = &H80208
        ' DWORD         Current IFS (Information Field Size)
        CurrentIOState = &H90302
        ' DWORD         The combination of the following bits:
        '              SCARD_STATE_ATRMATCH
        '              SCARD_STATE_EXCLUSIVE
        '              SCARD_STATE_INUSE
        '              SCARD_STATE_MUTE
        '              SCARD_STATE_UNPOWERED   
        CurrentN = &H80205
        ' DWORD         The current number of etu (extra-time units)
        ' to add to the guard time between the end of
        ' a character and the beginning of the next
        CurrentProtocolType = &H80201
        ' DWORD         The active smart card protocol.  If the card is
        ' multi-protocol and no protocol currently active,
        ' it returns SCARD_UNDEFINED
        CurrentW = &H80206   ' DWORD         The current "W", the 'waiting time' between
        ' transmissions from the smart card
        ' This value is the time in ETU
        DeviceFriendlyName = &H7FFF0003
        ' char()        Friendly name for the smart card reader device.
        ' If there is no friendly name, this property does not exist.
        DeviceInUse = &H7FFF0002
        ' DWORD         This property is not supported on this platform.
        DeviceSystemName = &H7FFF0004
        ' char()        System name for the smart card reader device.  This
        ' property is not obtainable when retrieved in Unicode
        ' from a Win16 application; it returns an empty string
        DeviceUnit = &H7FFF0001 ' DWORD         Instance of the smart card reader device
        ' This value can be used to differentiate between
        ' two readers with the same friendly name
        EscAuthRequest = &H7A005
        'DWORD         (Smart card accessibility device library only)
        '          Returns SCARD_S_SUCCESS if the caller has permission
        '          to perform smart card access
        EscCancel = &H7A003
        'DWORD         (Smart card accessibility device library only)
        '          Returns SCARD_S_SUCCESS after canceling any
        '          operations in progress
        EscReset = &H7A000 ' DWORD         (Smart card accessibility device library only)
        '          Returns SCARD_S_SUCCESS if the smart card accessible
        '          device was successfully reset
        ExtendedBWT = &H8020C
        ' DWORD         Extended block waiting time
        ICCInterfaceStatus = &H90301
        ' DWORD         Zero if the interface to the smart card is working and
        ' powered.  Non-zero if there is a problem connecting to the smart
        ' card.  Usually this means the card is incorrectly inserted into
        ' the reader.
        ICCPresence = &H90300
        ' DWORD         Zero if there is not a smart card in the reader.
        ' Non-zero if there is a smart card in the reader
        ICCTypePerATR = &H90304
        ' byte()        A byte string containing five bytes describing the ICC
        ' inside the ATR's historical bytes.
        MaxInput = &H7A007 ' DWORD         Maximum number of bytes that can be sent to
        '          the smart card and received in a single
        '          transaction
        PerfBytesTransmitted = &H7FFE0002
        'DWORD         Total bytes sent and received by the card reader.
        'Smart card resource managers and card reader device drivers
        'may or may not keep this statistic.  This value is an
        'optional return value depending on the RM or device driver'
        ' implementation.
        '
        PerfNumTransmissions = &H7FFE0001
        'DWORD         Total number of transmissions by the card reader.
        'Smart card resource managers and card reader device drivers
        'may or may not keep this statistic.   This value is an
        'optional return value depending on the RM or device driver'
        ' implementation.
        '
        PerfTransmissionTime = &H7FFE0003
        'DWORD         Total number of milliseconds of the reader in use.
        'NB: May not be a fully accurate value;
        ' some resource managers or devices may not track it, so
        ' when queried, some platforms will return 0.
        PowerMgmtSupport = &H40131
        'DWORD         Values: 0 - Device automatically provides power to the
        '                          smart card.
        '               1 - Device allows the reader to programatically
        '                   control power to the smart card.
        '
        ' BUG WARNING:  Some device drivers incorrectly return the opposite of
        ' the correct value.
        ProtocolDefaultCLK = &H30121
        'DWORD         Default ICC clock rate in KHz.
        ProtocolDefaultDataRate = &H30123
        'DWORD         Default device data rate in BPS.
        ProtocolMaxCLK = &H30122
        'DWORD         Maximum ICC clock rate in KHz.
        ProtocolMaxDataRate = &H30124
        'DWORD         Maximum device data rate in BPS.
        ProtocolMaxIFSD = &H30125
        'DWORD         Maximum IFSD
        ProtocolTypes = &H30120 ' DWORD         A bitwise OR combination of:
        '              SCARD_PROTOCOL_RAW  (0x00010000)
        '              SCARD_PROTOCOL_T0   (0x00000001)
        '              SCARD_PROTOCOL_T1   (0x00000002)
        SuppressT1IFSRequest = &H7FFF0007
        'DWORD         Indicates whether an IFS request (the sending of the host's
        'IFSD) shall take place.  Non-zero (TRUE) indicates a request will
        'not occur.  Zero (FALSE) indicates a request will occur.
        UserAuthInputDevice = &H50142
        'DWORD         Input device's user authentication type.  Either
        ' SCARD_AUTH_ESCAPE if authentication is controlled from
        ' one or more of this device's escape commands,
        ' SCARD_AUTH_SEND if the card reader must initiate the
        ' sending of the authentication data, or
        ' SCARD_AUTH_NONE if the device supports neither of the two options
        UserToCardAuthDevice = &H50140
        'DWORD         User to card authentication device.  Any combination of:
        '                SCARD_AUTH_ESCAPE
        '                SCARD_AUTH_CCID
        VendorIFDSerialNo = &H10103
        ' char()        The IFD Serial Number (a static, unique string)
        VendorIFDType = &H10101
        ' char()        The manufacturer name of this IFD (Any string, subject to
        ' change with each revision, firmware update, etc...)
        VendorIFDVersion = &H10102
        ' DWORD         The version number of this IFD.
        VendorName = &H10100    ' char()        The manufacturer name of this IFD
    End Enum

    ''' <summary>
    ''' Waits at most 1000 ms on hContext.
    ''' </summary>
    Public Function GetStatusChange(ByVal states() As ReaderState) As ReaderState()
        Return Me.GetStatusChange(1000, states)
    End Function

    <Category("Events"), Description("Raised when a card is inserted.")> _
    Public Event Card_Present As EventHandler(Of PCSCEventArgs)
    <Category("Events"), Description("Raised when no card is removed.")> _
    Public Event Card_NotPresent As EventHandler(Of PCSCEventArgs)
    <Category("Events"), Description("Raised when the card is being used.")> _
    Public Event Card_InUse As EventHandler(Of PCSCEventArgs)
    <Description("Raised when the card is mute / not responding."), Category("Events")> _
    Public Event Card_Mute As EventHandler(Of PCSCEventArgs)
    <Description("Raised when the card is powered off."), Category("Events")> _
    Public Event Card_UnPowered As EventHandler(Of PCSCEventArgs)
    <Description("Raised each time the Readers State changes."), Category("Events")> _
    Public Event Card_StateChange As EventHandler(Of PCSCEventArgs)
    <Category("Events"), Description("Raised each time the Reader is changed.")> _
    Public Event Card_ReaderChanged As EventHandler(Of PCSCEventArgs)
End Class
