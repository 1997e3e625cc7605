Imports System.Collections.Concurrent

''' <summary>
''' clsPCSC against the reader stand-in.
''' </summary>
Public Class PcscTests
    ''' <summary>
    ''' PC/SC's SCARD_E_NO_SMARTCARD code, expected when a connection is attempted on an empty
    ''' reader.
    ''' </summary>
    Private Const NoSmartcard As Integer = &H8010000C

    <Fact>
    Public Sub CardReaders_ListsTheAttachedReaders_AndNoneThrowsTheStandInsError()
        Dim folder As New StandIn("Reader B", "Reader A")
        Using pcsc As New clsPCSC
            ' Readers are listed in name order, not in the order they were created.
            Assert.Equal({"Reader A", "Reader B"}, pcsc.CardReaders.ToArray())
            ' Deleting the folder removes every reader. The listing then throws with
            ' SCARD_E_NO_READERS_AVAILABLE, and the exception's message is the one clsErrorMessage
            ' gives for that code.
            IO.Directory.Delete(folder.Folder, True)
            Dim ex = Assert.Throws(Of clsPCSC.PcScException)(Function() pcsc.CardReaders)
            Assert.Equal(&H8010002E, ex.ErrorCode)
            Assert.Equal(New clsPCSC.clsErrorMessage(&H8010002E).errMessage, ex.Message)
            Assert.Contains("no reader", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub Reader_RaisesReaderChanged_AndRefusesAReaderThatIsNotAttached()
        Dim folder As New StandIn("R1")
        Using pcsc As New clsPCSC
            Dim changed As String = Nothing
            ' The event argument carries the name of the reader that was selected.
            AddHandler pcsc.Card_ReaderChanged, Sub(sender, e) changed = e.Reader
            pcsc.Reader = "R1"
            Assert.Equal("R1", changed)
            ' Choosing a reader that is not attached throws and leaves the previous reader
            ' selected.
            Assert.Throws(Of clsPCSC.PcScException)(Sub() pcsc.Reader = "R2")
            Assert.Equal("R1", pcsc.Reader)
        End Using
    End Sub

    <Fact>
    Public Sub Enabled_RaisesAnEventForEachChangeOfTheCard_AndStopsPromptly()
        Dim folder As New StandIn("R1")
        Dim seen As New ConcurrentQueue(Of String)
        Using pcsc As New clsPCSC
            pcsc.Reader = "R1"
            AddHandler pcsc.Card_StateChange, Sub(sender, e) seen.Enqueue("change")
            AddHandler pcsc.Card_NotPresent, Sub(sender, e) seen.Enqueue("not present")
            AddHandler pcsc.Card_Present, Sub(sender, e) seen.Enqueue("present")
            AddHandler pcsc.Card_InUse, Sub(sender, e) seen.Enqueue("in use")
            AddHandler pcsc.Card_UnPowered, Sub(sender, e) seen.Enqueue("unpowered")
            AddHandler pcsc.Card_Mute, Sub(sender, e) seen.Enqueue("mute")
            ' Enabling starts a status thread that raises one specific event per card state next
            ' to the generic change event. Each WaitFor below waits for the event caused by the
            ' step before it.
            pcsc.Enabled = True
            Assert.True(pcsc.Enabled)
            StandIn.WaitFor(Function() seen.Contains("not present"))
            folder.Insert("R1", StandIn.Mifare(1024))
            StandIn.WaitFor(Function() seen.Contains("present"))
            pcsc.connectToCard()
            StandIn.WaitFor(Function() seen.Contains("in use"))
            ' Ending the session leaves the card inserted but without power, which is reported as
            ' unpowered.
            pcsc.endSession()
            StandIn.WaitFor(Function() seen.Contains("unpowered"))
            IO.File.Delete(folder.CardFile("R1"))
            StandIn.WaitFor(Function() seen.ToArray().Count(Function(name) name = "not present") = 2)
            ' An empty image is a card that gives no answer, reported as mute.
            folder.Insert("R1", {})
            StandIn.WaitFor(Function() seen.Contains("mute"))
            ' Every specific event above is also accompanied by a generic change event, so at
            ' least six are expected.
            Assert.True(seen.ToArray().Count(Function(name) name = "change") >= 6)
            Dim clock = Diagnostics.Stopwatch.StartNew()
            ' Disabling must return within a second, so the thread's blocking wait has to be
            ' interrupted and not left to run out.
            pcsc.Enabled = False
            Assert.InRange(clock.ElapsedMilliseconds, 0, 1000)
            Assert.False(pcsc.Enabled)
            Assert.False(pcsc.StatusThreadRunning)
            ' Disabling a second time must not throw.
            pcsc.Enabled = False
        End Using
    End Sub

    <Fact>
    Public Sub Enabled_KeepsOneStatusThread_AndStopsOneThatHasJustStarted()
        Dim folder As New StandIn("R1")
        Dim absent As Integer = 0
        ' No Using block here, because disposal happens at the end inside a task with a time limit
        ' so that a hang fails the test instead of blocking it.
        Dim pcsc As New clsPCSC
        pcsc.Reader = "R1"
        AddHandler pcsc.Card_NotPresent, Sub(sender, e) Threading.Interlocked.Increment(absent)
        pcsc.Enabled = True
        ' A second True must not start another thread. After 200 ms only one NotPresent event may
        ' have been raised.
        pcsc.Enabled = True
        StandIn.WaitFor(Function() absent > 0)
        Threading.Thread.Sleep(200)
        Assert.Equal(1, absent)
        ' Enabled = False right after True can come before the thread has its own context.
        Dim restarts As Task = Task.Run(Sub()
                                            ' Three hundred quick stop and start rounds. The
                                            ' ten-second Wait turns a deadlock into a test
                                            ' failure.
                                            For round As Integer = 1 To 300
                                                pcsc.Enabled = False
                                                pcsc.Enabled = True
                                            Next
                                        End Sub)
        Assert.True(restarts.Wait(10000), "Enabled = False hung")
        Assert.True(Task.Run(Sub() pcsc.Dispose()).Wait(5000), "Dispose hung")
    End Sub

    <Fact>
    Public Sub GetStatusChange_ReportsEachReader_TimesOutWhenNothingChanges_AndCancels()
        Dim folder As New StandIn("R1", "R2")
        folder.Insert("R2", StandIn.Mifare(1024))
        Using pcsc As New clsPCSC
            ' The default states hold one record per attached reader in name order, or only the
            ' named reader when one is given.
            Dim states = pcsc.GetStatusChangeDefaultValue()
            Assert.Equal({"R1", "R2"}, states.Select(Function(s) s.name))
            Assert.Single(pcsc.GetStatusChangeDefaultValue("R2"))
            ' GetStatusChange needs a context, so it throws until establishContext has run.
            Assert.Throws(Of clsPCSC.PcScException)(Function() pcsc.GetStatusChange(100, states))
            pcsc.establishContext()
            states = pcsc.GetStatusChange(100, states)
            ' On the first call R1 reports empty together with the changed flag, and R2 reports
            ' present with a 20-byte ATR.
            Assert.True(pcsc.Scard_State_BitSet(states(0).CurrentState, clsPCSC.SCARD_STATE.SCARD_STATE_EMPTY Or clsPCSC.SCARD_STATE.SCARD_STATE_CHANGED))
            Assert.True(pcsc.Scard_State_BitSet(states(1).CurrentState, clsPCSC.SCARD_STATE.SCARD_STATE_PRESENT))
            Assert.False(pcsc.Scard_State_BitSet(states(1).CurrentState, clsPCSC.SCARD_STATE.SCARD_STATE_EMPTY))
            Assert.Equal(20, states(1).ATR.Length)
            Assert.Empty(states(0).ATR)
            ' When the returned states are passed back, nothing changes within 100 ms, and the
            ' call returns Nothing.
            Assert.Null(pcsc.GetStatusChange(100, states))
            Dim waiting = Task.Run(Function() pcsc.GetStatusChange(30000, states))
            Threading.Thread.Sleep(100)
            ' Cancel from another thread ends a 30-second wait early, with the same Nothing result
            ' as a timeout.
            pcsc.Cancel()
            Assert.True(waiting.Wait(2000))
            Assert.Null(waiting.Result)
        End Using
    End Sub

    <Fact>
    Public Sub Session_ConnectsByEachOverload_Reconnects_AndNeedsACard()
        Dim folder As New StandIn("R1")
        Using pcsc As New clsPCSC
            pcsc.Reader = "R1"
            Dim ex = Assert.Throws(Of clsPCSC.PcScException)(Sub() pcsc.connectToCard())
            Assert.Equal(NoSmartcard, ex.ErrorCode)
            folder.Insert("R1", StandIn.Mifare(1024))
            Dim connects As Action() = {
                Sub() pcsc.connectToCard(),
                Sub() pcsc.connectToCard(clsPCSC.SCARD_SHARE.SCARD_SHARE_SHARED),
                Sub() pcsc.connectToCard(clsPCSC.SCARD_PROTOCOL.SCARD_PROTOCOL_T1),
                Sub() pcsc.connectToCard(clsPCSC.SCARD_SHARE.SCARD_SHARE_EXCLUSIVE, clsPCSC.SCARD_PROTOCOL.SCARD_PROTOCOL_T0),
                Sub() pcsc.establishSession()}
            ' Every connect overload must yield a nonzero handle and allow a reconnect. endSession
            ' then sets the handle back to 0.
            For Each connect In connects
                connect()
                Assert.NotEqual(0, pcsc.Cardhandle)
                Assert.True(pcsc.ReconnectToCard())
                pcsc.endSession()
                Assert.Equal(0, pcsc.Cardhandle)
            Next
            ' endSession clears the handle but leaves CurrentShareLevel and CurrentProtocol set to
            ' values from the connects.
            Assert.Equal(clsPCSC.SCARD_SHARE.SCARD_SHARE_EXCLUSIVE, CType(pcsc.CurrentShareLevel, clsPCSC.SCARD_SHARE))
            Assert.Equal(clsPCSC.SCARD_PROTOCOL.SCARD_PROTOCOL_T1, CType(pcsc.CurrentProtocol, clsPCSC.SCARD_PROTOCOL))
            ' With no open session, ReconnectToCard throws rather than returning False.
            Assert.Throws(Of clsPCSC.PcScException)(Function() pcsc.ReconnectToCard())
        End Using
    End Sub

    <Fact>
    Public Sub GetStatus_GivesStateProtocolAndTheAtrThatGetAtrReads()
        Dim folder As New StandIn("R1")
        folder.Insert("R1", StandIn.Mifare(4096))
        Using pcsc As New clsPCSC
            pcsc.Reader = "R1"
            ' getStatus needs a connected card and throws before one exists.
            Assert.Throws(Of clsPCSC.PcScException)(Function() pcsc.getStatus())
            pcsc.connectToCard(clsPCSC.SCARD_PROTOCOL.SCARD_PROTOCOL_T0)
            Dim status = pcsc.getStatus()
            Assert.Equal(clsPCSC.SCardReaderState.SCARD_SPECIFIC, CType(status.State, clsPCSC.SCardReaderState))
            Assert.Equal(clsPCSC.SCARD_PROTOCOL.SCARD_PROTOCOL_T0, CType(status.Protocol, clsPCSC.SCARD_PROTOCOL))
            ' The ATR returned in the status record matches the one GetAtr reads separately.
            Assert.Equal(pcsc.GetAtr(), status.ATR)
            Assert.Equal({CByte(0), CByte(2)}, status.ATR.Skip(13).Take(2))
        End Using
    End Sub

    <Fact>
    Public Sub ReaderAttributes_AreRead_AndASetValueIsReadBack()
        Dim folder As New StandIn("R0", "R1")
        folder.Insert("R1", StandIn.Mifare(1024))
        Using pcsc As New clsPCSC
            pcsc.Reader = "R1"
            ' Attribute reads also need a connection and throw before one exists.
            Assert.Throws(Of clsPCSC.PcScException)(Function() pcsc.GetVendorName())
            pcsc.connectToCard()
            Assert.Equal("PCSC stand-in", pcsc.GetVendorName())
            Assert.Equal("Folder reader", pcsc.GetVendorIFDType())
            Assert.Equal({CByte(0), CByte(0), CByte(0), CByte(7)}, pcsc.GetVendorIFDVersion())
            Assert.Equal("SN-R1", Text.Encoding.ASCII.GetString(pcsc.GetVendorIFDSerial()))
            ' R1 is listed after R0 and is expected to report device unit 1.
            Assert.Equal(1, pcsc.GetDeviceUnit())
            Assert.Equal("R1", pcsc.GetDeviceFriendlyName())
            Assert.Equal("R1", pcsc.GetDeviceSystemName())
            Dim value() As Byte = Text.Encoding.ASCII.GetBytes("Renamed")
            ' A written friendly name is read back by the next GetDeviceFriendlyName.
            Assert.True(pcsc.SetReaderCapabilities(clsPCSC.SCardReaderCapability.DeviceFriendlyName, value))
            Assert.Equal("Renamed", pcsc.GetDeviceFriendlyName())
            Dim unknown() As Byte = {}
            ' An attribute the reader does not support throws instead of returning an empty value.
            Assert.Throws(Of clsPCSC.PcScException)(Function() pcsc.GetReaderCapabilities(clsPCSC.SCardReaderCapability.CurrentCLK, unknown))
        End Using
    End Sub

    <Fact>
    Public Sub TransmitApdu_SendsARecordOrBytes_AndRefusesAnEmptyCommand()
        Using pcsc As clsPCSC = StandIn.Connected(StandIn.Mifare(1024), False)
            ' GET DATA with P1 and P2 left at 0 and Le 0 returns the four UID bytes followed by 90
            ' 00.
            Dim getUid As New clsPCSC.APDURec With {.bCLa = &HFF, .bINS = &HCA, .bLe = 0}
            Dim reply = pcsc.TransmitApdu(getUid)
            Assert.Equal(&H9000, clsPCSC.APDUT1Response.Code(reply))
            Assert.Equal({&H11, &H22, &H33, &H44}, clsPCSC.APDUT1Response.Data(reply).Select(Function(b) CInt(b)))
            Dim command() As Byte = {&HFF, &HCA, 1, 0, 0}
            ' P1 = 1 is answered with status 6A81 in the reply, not with an exception. Only an
            ' empty command throws.
            Assert.Equal(&H6A81, clsPCSC.APDUT1Response.Code(pcsc.TransmitApdu(command)))
            Assert.Throws(Of clsPCSC.PcScException)(Function() pcsc.TransmitApdu(New Byte() {}))
        End Using
    End Sub

    <Fact>
    Public Sub APDURec_ToByteArray_WritesLcAndLeOnlyWhenSet()
        Dim apdu As New clsPCSC.APDURec With {.bCLa = 1, .bINS = 2, .bP1 = 3, .bP2 = 4}
        ' Lc and Le are written only once they have been set. Le 0 adds a single 00 byte.
        Assert.Equal({CByte(1), CByte(2), CByte(3), CByte(4)}, apdu.ToByteArray())
        apdu.bLe = 0
        Assert.Equal({CByte(1), CByte(2), CByte(3), CByte(4), CByte(0)}, apdu.ToByteArray())
        apdu.bLc = 2
        apdu.Data = {&HA0, &H1}
        ' The byte order is CLA, INS, P1, P2, Lc, data, Le.
        Assert.Equal({CByte(1), CByte(2), CByte(3), CByte(4), CByte(2), CByte(&HA0), CByte(1), CByte(0)}, apdu.ToByteArray())
        ' Reset zeroes the header and unsets Lc, Data and Le, so after setting Lc to 0 only a
        ' single 00 follows the header.
        apdu.Reset()
        apdu.bLc = 0
        Assert.Equal({CByte(0), CByte(0), CByte(0), CByte(0), CByte(0)}, apdu.ToByteArray())
        apdu.bLc = 3
        apdu.Data = {1, 2}
        ' Lc must equal the data length, so 3 with two data bytes throws. Data longer than 255
        ' bytes is refused at assignment.
        Assert.Throws(Of clsPCSC.PcScException)(Function() apdu.ToByteArray())
        Assert.Throws(Of clsPCSC.PcScException)(Sub() apdu.Data = New Byte(255) {})
    End Sub

    <Fact>
    Public Sub APDUT1Response_SplitsTheStatusWordFromTheData()
        Dim reply() As Byte = {7, 8, 9, &H12, &H34}
        ' Code reads the last two bytes big-endian, so 12 34 gives 0x1234, and Data is everything
        ' before them.
        Assert.Equal(CUShort(&H1234), clsPCSC.APDUT1Response.Code(reply))
        Assert.Equal({CByte(7), CByte(8), CByte(9)}, clsPCSC.APDUT1Response.Data(reply))
        Dim bare() As Byte = {&H90, 0}
        ' A reply of just a status word has empty data. Fewer than two bytes throws in both
        ' methods.
        Assert.Empty(clsPCSC.APDUT1Response.Data(bare))
        Dim tooShort() As Byte = {&H90}
        Assert.Throws(Of clsPCSC.PcScException)(Function() clsPCSC.APDUT1Response.Code(tooShort))
        Assert.Throws(Of clsPCSC.PcScException)(Function() clsPCSC.APDUT1Response.Data(tooShort))
    End Sub

    <Fact>
    Public Sub SCard_Control_ReturnsTheReadersReply_AndAnUnknownCodeThrows()
        Using pcsc As clsPCSC = StandIn.Connected(StandIn.Mifare(1024), False)
            Dim reply() As Byte = New Byte(9) {}
            ' SCard_Control returns 0 on success and replaces the buffer with the reader's
            ' two-byte reply. An unsupported control code throws.
            Assert.Equal(0, pcsc.SCard_Control(clsPCSC.IOCTL.IOCTL_SMARTCARD_SET_CARD_TYPE, {1}, reply))
            Assert.Equal({CByte(&H90), CByte(0)}, reply)
            Assert.Throws(Of clsPCSC.PcScException)(Function() pcsc.SCard_Control(clsPCSC.IOCTL.IOCTL_SMARTCARD_EJECT, {1}, reply))
        End Using
    End Sub

    <Fact>
    Public Sub ErrorMessage_IsTheSystemTextThatPcScExceptionCarries()
        Dim folder As New StandIn("R1")
        Using pcsc As New clsPCSC
            pcsc.Reader = "R1"
            Dim ex = Assert.Throws(Of clsPCSC.PcScException)(Sub() pcsc.connectToCard())
            ' The error text includes the code in hex, and a PcScException raised by a call
            ' carries exactly that text and code.
            Assert.StartsWith("PC/SC stand-in: there is no card in the reader (0x8010000C)", New clsPCSC.clsErrorMessage(NoSmartcard).errMessage)
            Assert.Equal(New clsPCSC.clsErrorMessage(NoSmartcard).errMessage, ex.Message)
            Assert.Equal(NoSmartcard, ex.ErrorCode)
            ' An exception built from a message alone has ErrorCode 0.
            Assert.Equal(0, New clsPCSC.PcScException("plain").ErrorCode)
        End Using
    End Sub
End Class
