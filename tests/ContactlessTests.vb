Imports Reader = FENLARIA.clsFENLARIA

''' <summary>
''' clsFENLARIA on a Mifare card, with both command sets: an older reader (version
''' below 0x07000000, class FC) and a PC/SC 2 reader.
''' </summary>
Public Class ContactlessTests
    ''' <summary>
    ''' Sends the command and keeps only the status word from the last two reply bytes, so a reply
    ''' ending 90 00 gives 0x9000.
    ''' </summary>
    Private Shared Function Code(ByVal card As Reader, ByVal apdu As clsPCSC.APDURec) As Integer
        Return clsPCSC.APDUT1Response.Code(card.TransmitApdu(apdu))
    End Function

    <Theory, InlineData(True), InlineData(False)>
    Public Sub Keys_TheRightKeyAuthenticates_AndAWrongOneDoesNot(ByVal older As Boolean)
        ' Block 7 is sector 1's trailer, starting at byte 112. Key A occupies its bytes 0 to 5 and
        ' key B its bytes 10 to 15, so A0Keys and B0Keys are written there.
        Dim image() As Byte = StandIn.Mifare(1024)
        Reader.A0Keys.CopyTo(image, 7 * 16)
        Reader.B0Keys.CopyTo(image, 7 * 16 + 10)
        Using card = StandIn.Connected(image, older)
            ' Both ways of loading key A, the dedicated builder and the generic Validate_key, must
            ' let block 4 in sector 1 authenticate.
            For Each load In {card.Validate_KeyA(Reader.A0Keys), card.Validate_key(Reader.KeyType.KeyA, Reader.A0Keys)}
                Assert.Equal(&H9000, Code(card, load))
                Assert.Equal(&H9000, Code(card, card.Authenticate_Key(4, Reader.KeyType.KeyA, 0)))
            Next
            Assert.Equal(&H9000, Code(card, card.Validate_KeyB(Reader.B0Keys)))
            Assert.Equal(&H9000, Code(card, card.Authenticate_Key(4, Reader.KeyType.KeyB, 0)))
            ' A key's value authenticates only as the key type it is in the trailer.
            Assert.Equal(&H9000, Code(card, card.Validate_KeyA(Reader.B0Keys)))
            ' 0x6300 is the status the card gives when authentication is refused.
            Assert.Equal(&H6300, Code(card, card.Authenticate_Key(4, Reader.KeyType.KeyA, 0)))
            Assert.Equal(&H9000, Code(card, card.Validate_KeyB(Reader.A0Keys)))
            Assert.Equal(&H6300, Code(card, card.Authenticate_Key(4, Reader.KeyType.KeyB, 0)))
            Assert.Equal(&H9000, Code(card, card.Validate_KeyFF(Reader.FFKeys)))
            ' The key B slot still holds the A0 value loaded two lines above, so sector 1, whose
            ' key B is B0, refuses it. Block 8 is in sector 2, whose trailer was left alone, and
            ' accepts the FF key.
            Assert.Equal(&H6300, Code(card, card.Authenticate_Key(7, Reader.KeyType.KeyB, 0)))
            Assert.Equal(&H9000, Code(card, card.Authenticate_Key(8, Reader.KeyType.KeyFF, 0)))
            ' A key must be six bytes. Shorter arrays throw before any APDU is built.
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.Validate_KeyA({1, 2, 3}))
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.Validate_key(Reader.KeyType.KeyB, {1}))
        End Using
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub Blocks_AreReadWrittenAndCounted_InTheAuthenticatedSectorOnly(ByVal older As Boolean)
        Dim data() As Byte = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Using card = StandIn.Connected(StandIn.Mifare(1024), older)
            ' Before any authentication, block 5 cannot be read and the status is 0x6982.
            Assert.Equal(&H6982, Code(card, card.Read_Binary(5)))
            ' The fresh image keeps FF keys in every trailer, so FFKeys as key A opens sector 1,
            ' blocks 4 to 7.
            card.TransmitApdu(card.Validate_KeyA(Reader.FFKeys))
            Assert.Equal(&H9000, Code(card, card.Authenticate_Key(4, Reader.KeyType.KeyA, 0)))
            Assert.Equal(&H9000, Code(card, card.Write_Binary(5, data)))
            Assert.Equal(data.Concat({CByte(&H90), CByte(0)}), card.TransmitApdu(card.Read_Binary(5)))
            ' A block is 16 bytes. Write_Binary returns Nothing for 15 bytes instead of throwing.
            Assert.Null(card.Write_Binary(5, New Byte(14) {}))
            ' Block 6 is treated as a value block. After +10 and −3 its first four bytes read 07
            ' 00 00 00, which is 7 stored little-endian.
            Assert.Equal(&H9000, Code(card, card.ValueBlock(6, Reader.ValueChange.increment, 10)))
            Assert.Equal(&H9000, Code(card, card.ValueBlock(6, Reader.ValueChange.decrement, 3)))
            Assert.Equal({CByte(7), CByte(0), CByte(0), CByte(0)}, card.TransmitApdu(card.Read_Binary(6)).Take(4))
            ' Block 8 belongs to sector 2, which has not been authenticated, so it is refused like
            ' block 5 was.
            Assert.Equal(&H6982, Code(card, card.Read_Binary(8)))
        End Using
    End Sub

    <Fact>
    Public Sub CommandSets_PutKeyTypeAndBlockWhereEachReaderExpectsThem()
        Using older = StandIn.Connected(StandIn.Mifare(1024), True)
            ' The older set uses class FC with INS 20, puts the key type in P1 (60 for A, 61 for
            ' B, FF for KeyFF), then Lc 06 and the six key bytes.
            Assert.Equal("FC-20-60-00-06-A0-A1-A2-A3-A4-A5", StandIn.Bytes(older.Validate_KeyA(Reader.A0Keys)))
            Assert.Equal("FC-20-61-00-06-FF-FF-FF-FF-FF-FF", StandIn.Bytes(older.Validate_key(Reader.KeyType.KeyB, Reader.FFKeys)))
            Assert.Equal("FC-20-FF-00-06-FF-FF-FF-FF-FF-FF", StandIn.Bytes(older.Validate_KeyFF(Reader.FFKeys)))
            ' Even on the older reader, authentication uses class FF with INS 88, the block in P2,
            ' and the key type as the last byte.
            Assert.Equal("FF-88-00-09-60", StandIn.Bytes(older.Authenticate_Key(9, Reader.KeyType.KeyA, 0)))
            Assert.Equal("FC-B0-09-00-00", StandIn.Bytes(older.Read_Binary(9)))
            ' The older value command carries a single amount byte after the length 02 and the
            ' operation code C1 for decrement. Because the amount must fit in one byte, 256 raises
            ' OverflowException.
            Assert.Equal("FC-F0-09-C1-02-05-09", StandIn.Bytes(older.ValueBlock(9, Reader.ValueChange.decrement, 5)))
            Assert.Throws(Of OverflowException)(Function() older.ValueBlock(9, Reader.ValueChange.increment, 256))
        End Using
        Using pcsc2 = StandIn.Connected(StandIn.Mifare(1024), False)
            ' PC/SC 2 loads keys with FF 82, putting the key type in P2 instead of P1.
            Assert.Equal("FF-82-00-60-06-A0-A1-A2-A3-A4-A5", StandIn.Bytes(pcsc2.Validate_KeyA(Reader.A0Keys)))
            Assert.Equal("FF-82-00-61-06-B0-B1-B2-B3-B4-B5", StandIn.Bytes(pcsc2.Validate_KeyB(Reader.B0Keys)))
            ' General authenticate FF 86 sends five data bytes, with the block as two bytes 00 09
            ' and the key type 61 for key B.
            Assert.Equal("FF-86-00-00-05-01-00-09-61-01", StandIn.Bytes(pcsc2.Authenticate_Key(9, Reader.KeyType.KeyB, 0)))
            Assert.Equal("FF-B0-00-09-00", StandIn.Bytes(pcsc2.Read_Binary(9)))
            ' Update binary uses FF D6 with the block in P2 and Lc 0x10 for one 16-byte block.
            Assert.StartsWith("FF-D6-00-09-10-", StandIn.Bytes(pcsc2.Write_Binary(9, Reader.FFData)))
            ' PC/SC 2 value changes carry a four-byte big-endian amount, so 256 fits as 00 00 01
            ' 00. C0 marks increment.
            Assert.Equal("FF-F0-00-09-06-C0-09-00-01-00-00", StandIn.Bytes(pcsc2.ValueBlock(9, Reader.ValueChange.increment, 256)))
        End Using
    End Sub

    <Fact>
    Public Sub Identity_OlderReader_ReadsTheUidFromTheAtrOncePupiBytesAreOn()
        Using card = StandIn.Connected(StandIn.Mifare(4096), True)
            ' The escape with a 0 argument turns PUPI bytes off. The reconnect makes the card's
            ' ATR reflect that change.
            card.SendEscapeCommand({Reader.CCID_ESCAPE.READER_CNTLESS_PUPI, 0})
            card.ReconnectToCard()
            ' On the older reader, the UID comes from the ATR, so without PUPI bytes it throws.
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.Contactless_Card_UID())
            Assert.True(card.Enable_Pupi_bytes())
            Assert.Equal({CByte(&H11), CByte(&H22), CByte(&H33), CByte(&H44)}, card.Contactless_Card_UID())
            ' A 4096-byte image is identified as Mifare4k, and FindCardFunctions yields exactly
            ' that one type.
            Assert.Equal(Reader.CardType.Mifare4k, card.FindCardType)
            Assert.Equal(CObj(Reader.CardType.Mifare4k), Assert.Single(card.FindCardFunctions))
            Assert.Equal({CByte(1)}, card.Get_ats())
        End Using
    End Sub

    <Fact>
    Public Sub Identity_PcSc2Reader_ReadsTheUidByGetData_AndTellsAMemoryCardApart()
        Using card = StandIn.Connected(StandIn.Mifare(1024), False)
            ' On the PC/SC 2 reader the UID comes from GET DATA instead, the same FF CA command
            ' that TransmitApdu_SendsARecordOrBytes sends directly.
            Assert.True(card.Enable_Pupi_bytes())
            Assert.Equal({CByte(&H11), CByte(&H22), CByte(&H33), CByte(&H44)}, card.Contactless_Card_UID())
            Assert.Equal(Reader.CardType.Mifare1k, card.FindCardType)
            Assert.Equal(CObj(Reader.CardType.Mifare1k), Assert.Single(card.FindCardFunctions))
            Assert.Equal({CByte(1)}, card.Get_ats())
        End Using
        ' A 256-byte all-zero image is not recognised as Mifare, so both identification calls give
        ' Unknown.
        Using memory = StandIn.Connected(New Byte(255) {}, False)
            Assert.Equal(Reader.CardType.Unknown, memory.FindCardType)
            Assert.Equal(CObj(Reader.CardType.Unknown), Assert.Single(memory.FindCardFunctions))
        End Using
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub Settings_ReadBackWhatWasWritten(ByVal older As Boolean)
        Using card = StandIn.Connected(StandIn.Mifare(1024), older)
            ' Switching 848 kbps on or off also changes BaudRate, which returns to 106 kbps when
            ' it is off.
            card.Enable_848KBPS = True
            Assert.True(card.Enable_848KBPS)
            Assert.Equal(Reader.ContactlessBaudRate.baud848kbps, card.BaudRate)
            card.Enable_848KBPS = False
            Assert.False(card.Enable_848KBPS)
            Assert.Equal(Reader.ContactlessBaudRate.baud106kbps, card.BaudRate)
            card.Contactless_Retries = False
            Assert.False(card.Contactless_Retries)
            card.Contactless_Retries = True
            Assert.True(card.Contactless_Retries)
            ' EnableField switches the field, and FieldOn reads the current state back.
            card.EnableField(False)
            Assert.False(card.FieldOn)
            card.EnableField(True)
            Assert.True(card.FieldOn)
        End Using
    End Sub

    <Fact>
    Public Sub SendEscapeCommand_GoesByApduOrByControl_AndAnUnknownCommandFails()
        Using card = StandIn.Connected(StandIn.Mifare(1024), True)
            ' Raising the speed makes the baud-rate escape answer 0x33 instead of the default.
            card.Enable_848KBPS = True
            Dim reply() As Byte = New Byte(9) {}
            card.SendEscapeCommandsByApdu = True
            ' Whichever way the escape is sent, the call replaces the ten-byte buffer with one
            ' holding only the reply byte.
            Assert.True(card.SendEscapeCommand({Reader.CCID_ESCAPE.READER_CNTLESS_BAUDRATE}, reply))
            Assert.Equal({CByte(&H33)}, reply)
            reply = New Byte(9) {}
            card.SendEscapeCommandsByApdu = False
            Assert.True(card.SendEscapeCommand({Reader.CCID_ESCAPE.READER_CNTLESS_BAUDRATE}, reply))
            Assert.Equal({CByte(&H33)}, reply)
            ' An unknown or empty escape command returns False. With the third argument set to
            ' False, the same unknown command throws instead.
            Assert.False(card.SendEscapeCommand({&H42}))
            Assert.False(card.SendEscapeCommand(New Byte() {}))
            Assert.Throws(Of clsPCSC.PcScException)(Function() card.SendEscapeCommand({&H42}, reply, False))
            card.Enable_848KBPS = False
        End Using
    End Sub

    <Fact>
    Public Sub Layout_MapsSectorsAndBlocksAcrossThe4kBoundary()
        Using card As New Reader
            ' Sector_Config joins key A, the four access bytes and key B into one 16-byte trailer.
            Assert.Equal("FF-FF-FF-FF-FF-FF-FF-07-80-69-FF-FF-FF-FF-FF-FF", BitConverter.ToString(card.Sector_Config(Reader.FFKeys, Reader.StandardConfig, Reader.FFKeys)))
            Assert.Equal("A0-A1-A2-A3-A4-A5-7F-07-88-00-B0-B1-B2-B3-B4-B5", BitConverter.ToString(card.Sector_Config(Reader.A0Keys, Reader.ABConfig, Reader.B0Keys)))
            ' OpenConfig differs from StandardConfig only in its last byte, 00 instead of 69.
            Assert.Equal({CByte(&HFF), CByte(7), CByte(&H80), CByte(0)}, Reader.OpenConfig)
            Assert.Equal(New Byte(15) {}, Reader.ZeroData)
            ' Sectors 0 to 31 hold 4 blocks, so sector 5 block 3 is 5*4+3, which is 23. Sectors
            ' from 32 hold 16 blocks from block 128, so sector 39 block 15 is 128+7*16+15, which
            ' is 255.
            Assert.Equal(23, card.SectorToBlock(5, 3))
            Assert.Equal(127, card.SectorToBlock(31, 3))
            Assert.Equal(128, card.SectorToBlock(32))
            Assert.Equal(255, card.SectorToBlock(39, 15))
            ' The inverse mapping divides by 4 below block 128 and by 16 above it: block 255 gives
            ' 32+127\16, which is 39.
            Assert.Equal(31, card.BlockToSector(127))
            Assert.Equal(32, card.BlockToSector(128))
            Assert.Equal(39, card.BlockToSector(255))
            Assert.Equal(3, card.BlockSectorOffset(127))
            ' Block 143 is (143−128) mod 16, which is 15, the last block of sector 32.
            Assert.Equal(15, card.BlockSectorOffset(143))
            Assert.Equal(4, card.BlocksPerSector(31))
            Assert.Equal(16, card.BlocksPerSector(32))
            ' An offset past the sector's block count, sector 40, block 256 and a negative block
            ' are all refused.
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.SectorToBlock(5, 4))
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.SectorToBlock(32, 16))
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.SectorToBlock(40))
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.BlockToSector(256))
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.BlockSectorOffset(-1))
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.BlocksPerSector(40))
            ' The middle argument must be four access bytes, so six bytes are refused, and a
            ' missing key is refused too.
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.Sector_Config(Reader.FFKeys, Reader.FFKeys, Reader.FFKeys))
            Assert.Throws(Of Reader.FENLARIAException)(Function() card.Sector_Config(Nothing, Reader.StandardConfig, Reader.FFKeys))
        End Using
    End Sub
End Class
