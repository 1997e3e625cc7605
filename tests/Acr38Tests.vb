Imports Card = FENLARIA.clsACR38_Synchronous

''' <summary>
''' clsACR38_Synchronous, its card type and its memory-card commands.
''' </summary>
Public Class Acr38Tests
    ''' <summary>
    ''' Puts a 256-byte all-zero image in reader R1 before connecting, because connectToCard needs a
    ''' card present. The caller owns the returned object and disposes it with Using.
    ''' </summary>
    Private Shared Function Connected(ByVal folder As StandIn) As Card
        folder.Insert("R1", New Byte(255) {})
        Dim acr As New Card
        acr.Reader = "R1"
        acr.connectToCard()
        Return acr
    End Function

    <Fact>
    Public Sub SetMemoryCardType_IsTrueWhenTheReaderAnswers9000_AndNeedsAConnectedCard()
        Dim folder As New StandIn("R1")
        Using acr As New Card
            ' A new object has no card handle, so SetMemoryCardType is expected to throw the PC/SC
            ' exception rather than return False.
            Assert.Throws(Of clsPCSC.PcScException)(Function() acr.SetMemoryCardType(Card.CardType.sle4442))
        End Using
        Using acr = Connected(folder)
            Assert.True(acr.SetMemoryCardType(Card.CardType.sle4442))
            ' A successful call also records the type in ACSCardType, and the PIN builders below
            ' choose their rules from that property.
            Assert.Equal(Card.CardType.sle4442, acr.ACSCardType)
        End Using
    End Sub

    <Fact>
    Public Sub MemoryCard_WhatIsWrittenIsReadBack()
        Dim folder As New StandIn("R1")
        Using acr = Connected(folder)
            acr.SetMemoryCardType(Card.CardType.sle4442)
            ' Write_SLE44x2 only builds the APDU and TransmitApdu sends it. Address 0x20 with
            ' three bytes should land at offsets 0x20 to 0x22 of the card's image file.
            Dim written = acr.TransmitApdu(acr.Write_SLE44x2(&H20, {1, 2, 3}))
            Assert.Equal(&H9000, clsPCSC.APDUT1Response.Code(written))
            Assert.Equal({CByte(1), CByte(2), CByte(3)}, IO.File.ReadAllBytes(folder.CardFile("R1")).Skip(&H20).Take(3))
            ' Reading four bytes from 0x1F also takes in the untouched byte before the write, so
            ' the reply is 00 01 02 03 followed by status 90 00.
            Dim read = acr.TransmitApdu(acr.Read_SLE44x2(&H1F, 4))
            Assert.Equal({CByte(0), CByte(1), CByte(2), CByte(3), CByte(&H90), CByte(0)}, read)
            ' The PIN is three bytes, which is the length the sle4442 type accepts in
            ' PinCommands_FollowTheCardType.
            Assert.Equal(&H9000, clsPCSC.APDUT1Response.Code(acr.TransmitApdu(acr.Verify_PIN({&HFF, &HFF, &HFF}))))
        End Using
    End Sub

    <Fact>
    Public Sub Builders_PutTheAddressZoneAndLengthWhereTheCardExpectsThem()
        Using acr As New Card
            Assert.Equal("FF-01-00-00-01-05", StandIn.Bytes(acr.Set_I2C_Pagesize(Card.I2C_Pagesize.k32bytes)))
            ' The 17-bit I2C address is split: bit 16 goes into the low bit of the instruction and
            ' the low 16 bits fill P1 and P2. So 0x12345 gives B0 plus 1, which is B1, then 23 45,
            ' then length 0x10.
            Assert.Equal("FF-B1-23-45-10", StandIn.Bytes(acr.Read_I2C_Card(&H12345, 16)))
            ' The same split applies to writes. 0x10005 turns D0 into D1 with P1-P2 00 05,
            ' followed by Lc 02 and the data.
            Assert.Equal("FF-D1-00-05-02-01-02", StandIn.Bytes(acr.Write_I2C_Card(&H10005, {1, 2})))
            ' For AT88SC153 the zone number is added to the instruction and the address goes in
            ' P2. Zone 2 gives B0 plus 2, which is B2, and a write to zone 4 gives D4.
            Assert.Equal("FF-B2-00-05-08", StandIn.Bytes(acr.Read_AT88SC153(2, 5, 8)))
            Assert.Equal("FF-D4-00-03-01-09", StandIn.Bytes(acr.Write_AT88SC153(4, 3, {9})))
            ' The password index goes in P2, then Lc 03 and the three password bytes.
            Assert.Equal("FF-20-00-01-03-41-42-43", StandIn.Bytes(acr.Verify_Password_AT88SC153(1, {&H41, &H42, &H43})))
            ' The authentication builders take exactly eight bytes and differ only in instruction,
            ' 84 for initialize and 82 for verify.
            Assert.Equal("FF-84-00-00-08-00-00-00-00-00-00-00-00", StandIn.Bytes(acr.Initialize_Authentication_AT88SC153(New Byte(7) {})))
            Assert.Equal("FF-82-00-00-08-00-00-00-00-00-00-00-00", StandIn.Bytes(acr.Verify_Authentication_AT88SC153(New Byte(7) {})))
            ' SLE44X8 addresses are 10 bits: the top two bits go in P1 and the low eight in P2, so
            ' 0x123 gives 01 23. The True flag switches reads from B0 to B2 and writes from D0 to
            ' D1.
            Assert.Equal("FF-B0-01-23-04", StandIn.Bytes(acr.Read_SLE44X8(&H123, 4)))
            Assert.Equal("FF-B2-01-23-04", StandIn.Bytes(acr.Read_SLE44X8(&H123, 4, True)))
            Assert.Equal("FF-D0-03-FF-01-09", StandIn.Bytes(acr.Write_SLE44X8(&H3FF, {9})))
            Assert.Equal("FF-D1-03-FF-01-09", StandIn.Bytes(acr.Write_SLE44X8(&H3FF, {9}, True)))
            ' Protection memory is addressed by a single byte in P2, so 31 gives 00 1F with
            ' instruction D1.
            Assert.Equal("FF-D1-00-1F-01-01", StandIn.Bytes(acr.Write_protection_memory_SLE44x2(31, {1})))
        End Using
    End Sub

    <Fact>
    Public Sub Builders_RefuseWhatTheCardCannotHold()
        Using acr As New Card
            ' Zone 5 is refused for reads and writes while zone 4 is accepted above. A 256-byte
            ' write is refused.
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Read_AT88SC153(5, 0, 1))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Write_AT88SC153(5, 0, {1}))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Write_AT88SC153(0, 0, New Byte(255) {}))
            ' Password index 4 and a two-byte password are refused, while index 1 with three bytes
            ' is accepted above.
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Verify_Password_AT88SC153(4, {1, 2, 3}))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Verify_Password_AT88SC153(0, {1, 2}))
            ' Seven or nine bytes are refused, because authentication data must be exactly eight
            ' bytes.
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Initialize_Authentication_AT88SC153(New Byte(6) {}))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Verify_Authentication_AT88SC153(New Byte(8) {}))
            ' 0x400 lies outside the 10-bit address range. A read length of 0xED and a 256-byte
            ' write are also refused.
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Read_SLE44X8(&H400, 1))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Read_SLE44X8(0, &HED))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Write_SLE44X8(&H400, {1}))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Write_SLE44X8(0, New Byte(255) {}))
            ' Protection memory covers addresses 0 to 31, so 32 is refused.
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Write_protection_memory_SLE44x2(32, {1}))
        End Using
    End Sub

    <Fact>
    Public Sub PinCommands_FollowTheCardType()
        Using acr As New Card
            ' With no card type set, Verify_PIN ends in the PC/SC exception while
            ' Read_Pin_Error_Count throws the ACR38 exception, so the two methods check for a
            ' missing type differently.
            Assert.Throws(Of clsPCSC.PcScException)(Function() acr.Verify_PIN({1, 2}))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Read_Pin_Error_Count())
            acr.ACSCardType = Card.CardType.sle4428
            ' Under sle4428 the PIN is two bytes, so three bytes are refused, Change_PIN is
            ' refused, and the error-count read FF B1 00 00 00 is built.
            Assert.Equal("FF-20-00-00-02-01-02", StandIn.Bytes(acr.Verify_PIN({1, 2})))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Verify_PIN({1, 2, 3}))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Change_PIN({1, 2}))
            Assert.Equal("FF-B1-00-00-00", StandIn.Bytes(acr.Read_Pin_Error_Count()))
            acr.ACSCardType = Card.CardType.sle4442
            ' Under sle4442 the PIN is three bytes for both verify and change, and four bytes are
            ' refused. Change uses instruction D2.
            Assert.Equal("FF-20-00-00-03-01-02-03", StandIn.Bytes(acr.Verify_PIN({1, 2, 3})))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Verify_PIN({1, 2, 3, 4}))
            Assert.Equal("FF-D2-00-01-03-01-02-03", StandIn.Bytes(acr.Change_PIN({1, 2, 3})))
            Assert.Throws(Of Card.ACR38Exception)(Function() acr.Change_PIN({1, 2, 3, 4}))
        End Using
    End Sub
End Class
