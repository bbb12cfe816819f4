''' <summary>
''' Checks the Intel HEX decoder on good and damaged records, and the DFU reader on a hand-built
''' header. Each good-input check runs twice, once from a file in the temp folder and once from the
''' same bytes in memory, so both input forms must give the same result.
''' </summary>
Public Class FirmwareFileTests
    Inherits TempFolderTest

    Private Const HexText As String = ":020000040800F2" & vbCrLf & ":0300300002337A1E" & vbCrLf & ":00000001FF" & vbCrLf

    <Fact>
    Public Sub DecodesIntelHex()
        Dim decoder As New IntelHexFileDecoder
        Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(HexText)
        ' The same decoder reads both forms, and the count must stay 3 on the second pass, so
        ' records from the first load must not remain.
        For Each source As Object In {WriteBytes("app.hex", bytes), bytes}
            Assert.True(decoder.LoadFile(source))
            Assert.True(decoder.Valid)
            Dim records As List(Of IntelHexRecord) = decoder.HexRecords
            Assert.Equal(3, records.Count)
            Assert.Equal(IntelHexRecord.RecordType.ExtendedSegmentAddress_32bit, records(0).Type)
            Assert.Equal(&H800US, records(0).Value16)
            Assert.Equal(IntelHexRecord.RecordType.Data, records(1).Type)
            Assert.Equal(&H30US, records(1).Offset)
            Assert.Equal(New Byte() {&H2, &H33, &H7A}, records(1).Content)
            Assert.Equal(IntelHexRecord.RecordType.EndOfFile, records(2).Type)
        Next
    End Sub

    <Fact>
    Public Sub ReportsBadIntelHex()
        Dim decoder As New IntelHexFileDecoder
        ' Only the last checksum digit of the second record differs from HexText, so the test
        ' expects the bad record at index 1.
        decoder.LoadFile(Text.Encoding.ASCII.GetBytes(":020000040800F2" & vbCrLf & ":0300300002337A1F" & vbCrLf))
        Assert.False(decoder.Valid)
        Assert.Equal(1, decoder.BadRecordLine)
        ' Without the leading colon the first record is rejected, giving index 0.
        decoder.LoadFile(Text.Encoding.ASCII.GetBytes("0300300002337A1E" & vbCrLf))
        Assert.False(decoder.Valid)
        Assert.Equal(0, decoder.BadRecordLine)
        Assert.False(decoder.LoadFile(Path.Combine(Folder, "none.hex")))
    End Sub

    <Fact>
    Public Sub ReadsDfuHeader()
        Dim description As String = "Rendalor test image".PadRight(64)
        Dim header As New MemoryStream
        Dim writer As New BinaryWriter(header)
        writer.Write(Text.Encoding.ASCII.GetBytes("DFUFILE1"))
        writer.Write(2US)      ' version
        writer.Write(120UI)    ' len
        writer.Write(100US)    ' hdr_len
        writer.Write(Text.Encoding.ASCII.GetBytes(description))
        ' The header so far is 8 + 2 + 4 + 2 + 64 = 80 bytes, and these 50 make 130, ten more than
        ' the declared len of 120.
        writer.Write(Counting(50))
        Dim bytes As Byte() = header.ToArray()
        For Each dfu As DFUFile In {New DFUFile(WriteBytes("app.dfu", bytes)), New DFUFile(bytes)}
            Assert.Equal("DFUFILE1", dfu.file_id)
            Assert.Equal(description, dfu.file_desc)
            ' VendorSpecific is expected to be the first len bytes of the whole file, header
            ' included, with the ten trailing bytes cut off.
            Assert.Equal(bytes.Take(120), dfu.VendorSpecific)
        Next
        Assert.Throws(Of FileNotFoundException)(Function() New DFUFile(Path.Combine(Folder, "none.dfu")))
    End Sub
End Class
