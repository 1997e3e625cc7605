Imports Mifare_Cleaner

''' <summary>
''' MifareCleaner's Main cleans the card in the first reader, sector by sector.
''' </summary>
Public Class MifareCleanerTests
    <Fact>
    Public Sub Main_ResetsEverySectorWhoseKeyAuthenticates_AndLeavesTheOthers()
        Dim folder As New StandIn("R1")
        Dim image() As Byte = StandIn.Mifare(1024)
        ' Sets the three data blocks of every 64-byte sector to 0x5A from block 1 on, leaving
        ' block 0 and all trailers at their starting values.
        For i As Integer = 16 To image.Length - 1
            If i Mod 64 < 48 Then image(i) = &H5A
        Next
        clsFENLARIA.A0Keys.CopyTo(image, 7 * 16)
        ' Sector 2's trailer at block 11 gets B0 on both key positions and different access bytes.
        ' No key passed to Main matches, so the whole sector must survive.
        Dim locked() As Byte = {&HB0, &HB1, &HB2, &HB3, &HB4, &HB5, &H78, &H77, &H88, 0, &HB0, &HB1, &HB2, &HB3, &HB4, &HB5}
        locked.CopyTo(image, 11 * 16)
        ' Sector 3's key A is changed and its key B left at FF: FF must not pass as key A.
        Dim changedKeyA() As Byte = {1, 2, 3, 4, 5, 6}
        changedKeyA.CopyTo(image, 15 * 16)
        Dim output As New IO.StringWriter
        Console.SetOut(output)
        ' Block 0 is changed so that the test can check Main does not overwrite it.
        image(0) = &H99
        folder.Insert("R1", image)
        ' The keys are tried for each sector. The exit code is 1 here, where sectors 2 and 3 stay
        ' locked, 0 when everything is cleaned, and 2 when there is no reader, no card or no
        ' Mifare card.
        Assert.Equal(1, Module1.Main({"FFFFFFFFFFFF", "A0A1A2A3A4A5", "FFFFFFFFFFFF"}))
        Assert.Contains("Sector 3: key FFFFFFFFFFFF was refused", output.ToString())
        Dim cleaned() As Byte = IO.File.ReadAllBytes(folder.CardFile("R1"))
        Dim factory() As Byte = StandIn.Mifare(1024)
        ' Block 0 and blocks 8 to 15 (sectors 2 and 3, bytes 128 to 255) must be unchanged. Every
        ' other block must match a fresh image.
        Assert.Equal(image.Take(16), cleaned.Take(16))
        Assert.Equal(image.Skip(128).Take(128), cleaned.Skip(128).Take(128))
        For block As Integer = 1 To 63
            If block < 8 OrElse block > 15 Then Assert.Equal(factory.Skip(block * 16).Take(16), cleaned.Skip(block * 16).Take(16))
        Next
    End Sub

    <Fact>
    Public Sub Main_ReportsNoReaderNoCardAndACardThatIsNotMifare()
        Dim folder As New StandIn()
        Assert.Equal(2, Module1.Main({}))
        folder = New StandIn("R1")
        Assert.Equal(2, Module1.Main({}))
        folder.Insert("R1", New Byte(255) {})
        Assert.Equal(2, Module1.Main({}))
        ' The Mifare flag follows the last card Main looked at: False for the 256-byte image, True
        ' for the 4K one.
        Assert.False(Module1.Mifare)
        folder.Insert("R1", StandIn.Mifare(4096))
        Assert.Equal(0, Module1.Main({}))
        Assert.True(Module1.Mifare)
    End Sub

    <Fact>
    Public Sub Helpers_FollowTheMifareLayoutAndHexDigits()
        ' HexDec returns a Double and accepts both upper and lower case digits.
        Assert.Equal(31.0, Module1.HexDec("1F"))
        Assert.Equal(171.0, Module1.HexDec("ab"))
        Assert.Equal({CByte(&HA0), CByte(&HA1), CByte(&HA2), CByte(&HA3), CByte(&HA4), CByte(&HFF)}, Module1.HexStrtoByt("A0A1A2A3A4FF"))
        Assert.Equal(31, Module1.CalcSector(127))
        Assert.Equal(32, Module1.CalcSector(128))
        ' Blocks from 128 use 16-block sectors, so 200 gives 32+(200−128)\16, which is 36.
        Assert.Equal(36, Module1.CalcSector(200))
        Assert.Equal(23, Module1.CalcKeyBlock(5))
        Assert.Equal(127, Module1.CalcKeyBlock(31))
        ' Sector 32's trailer is the last of its 16 blocks, 128+15, which is 143. Block 142 inside
        ' it is not a trailer.
        Assert.Equal(143, Module1.CalcKeyBlock(32))
        Assert.Equal(255, Module1.CalcKeyBlock(39))
        Assert.True(Module1.isKeyBlock(127))
        Assert.False(Module1.isKeyBlock(128))
        Assert.False(Module1.isKeyBlock(142))
        Assert.True(Module1.isKeyBlock(143))
        ' For all 40 sectors, the trailer computed by CalcKeyBlock is recognised by isKeyBlock and
        ' maps back to the same sector.
        For sector As Integer = 0 To 39
            Assert.True(Module1.isKeyBlock(Module1.CalcKeyBlock(sector)))
            Assert.Equal(sector, Module1.CalcSector(Module1.CalcKeyBlock(sector)))
        Next
    End Sub
End Class
