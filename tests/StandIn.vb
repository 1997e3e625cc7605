Imports System.IO

' The tests share one process-wide PCSC_STUB_DIR, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh stand-in folder for one test: PCSC_STUB_DIR points at it, each reader is a subfolder
''' and the file "card" in it is the card (see stubs/winscard).
''' </summary>
Friend Class StandIn
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "pcsc-tests")
    Public ReadOnly Folder As String = Path.Combine(Root, Guid.NewGuid().ToString("N"))

    ' The folders of the last run go when the next run begins.
    Shared Sub New()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub

    Public Sub New(ParamArray readers() As String)
        Directory.CreateDirectory(Folder)
        For Each name As String In readers
            Directory.CreateDirectory(Path.Combine(Folder, name))
        Next
        Environment.SetEnvironmentVariable("PCSC_STUB_DIR", Folder)
    End Sub

    Public Function CardFile(ByVal reader As String) As String
        Return Path.Combine(Folder, reader, "card")
    End Function

    Public Sub Insert(ByVal reader As String, ByVal image() As Byte)
        File.WriteAllBytes(CardFile(reader), image)
    End Sub

    ''' <summary>
    ''' Makes the reader one of the older kind, whose commands have class FC.
    ''' </summary>
    Public Sub MakeOlder(ByVal reader As String)
        File.WriteAllText(Path.Combine(Folder, reader, "ifd-version"), "0x06010000")
    End Sub

    ''' <summary>
    ''' A Mifare Classic image as it leaves the factory: UID 11 22 33 44 in block 0, zero data and
    ''' every trailer FFFFFFFFFFFF FF078069 FFFFFFFFFFFF.
    ''' </summary>
    Public Shared Function Mifare(ByVal size As Integer) As Byte()
        Dim image(size - 1) As Byte
        Dim trailer() As Byte = {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &H7, &H80, &H69, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
        image(0) = &H11 : image(1) = &H22 : image(2) = &H33 : image(3) = &H44
        For block As Integer = 0 To size \ 16 - 1
            If If(block < 128, block Mod 4 = 3, (block - 128) Mod 16 = 15) Then trailer.CopyTo(image, block * 16)
        Next
        Return image
    End Function

    ''' <summary>
    ''' A reader with a card in it, connected the way the program connects (clsFENLARIA.connectToCard
    ''' reads the reader version that picks the command set).
    ''' </summary>
    Public Shared Function Connected(ByVal image() As Byte, ByVal older As Boolean) As clsFENLARIA
        Dim folder As New StandIn("R1")
        If older Then folder.MakeOlder("R1")
        folder.Insert("R1", image)
        Dim reader As New clsFENLARIA
        reader.Reader = "R1"
        reader.connectToCard(clsPCSC.SCARD_SHARE.SCARD_SHARE_SHARED, clsPCSC.SCARD_PROTOCOL.SCARD_PROTOCOL_DEFAULT)
        Return reader
    End Function

    ''' <summary>
    ''' Waits up to five seconds for something the status thread does.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until condition()
            Assert.True(clock.ElapsedMilliseconds < 5000, "timed out")
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' The bytes of a command as "FF-B0-00-04-00".
    ''' </summary>
    Public Shared Function Bytes(ByVal apdu As clsPCSC.APDURec) As String
        Return BitConverter.ToString(apdu.ToByteArray())
    End Function
End Class
