' RealTime keeps its state in Shared fields, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test calls ResetDecoder first because the Decoder fields hold over between calls and
''' between tests, and the expected lists and coordinates assume a fresh start.
''' </summary>
Public Class RealTimeTests

    ''' <summary>
    ''' Clears the counters, flags, station name and coordinates that the assertions read, so one
    ''' test's partial message cannot leak into the next.
    ''' </summary>
    Private Shared Sub ResetDecoder()
        Decoder.RTCM_Cnt = 0
        Decoder.RTCM_CtMes = 0
        Decoder.RTCM_InizioRTCM = False
        Decoder.RTCM_P30 = 0
        Decoder.RTCM_StExist = False
        Decoder.RTCM_NomeSt = Nothing
        Decoder.RTCM_Gx = 0 : Decoder.RTCM_Gy = 0 : Decoder.RTCM_Gz = 0
    End Sub

    ' Appends the low Count bits of Value, most significant first.
    Private Shared Sub AddBits(Bits As List(Of Integer), Value As Long, Count As Integer)
        ' For example, Value 5 with Count 3 adds 1, 0, 1; a negative Long contributes its low
        ' two's-complement bits.
        For i As Integer = Count - 1 To 0 Step -1
            Bits.Add(CInt((Value >> i) And 1L))
        Next
    End Sub

    ' RTCM 2: 30-bit words as 5 bytes of 6 bits, bit 0 first, bit 6 set; parity bytes are 0x40
    ' so no word is inverted.
    Private Shared Function Rtcm2(TypeM As Integer, Station As Integer, Words() As Integer) As Byte()
        ' The header is two 24-bit words: 8 bits 0x66, 6-bit type and 10-bit station, then 16 zero
        ' bits, 5-bit word count and 3 zero bits.
        Dim bits As New List(Of Integer)
        AddBits(bits, &H66, 8) : AddBits(bits, TypeM, 6) : AddBits(bits, Station, 10)
        AddBits(bits, 0, 16) : AddBits(bits, Words.Length, 5) : AddBits(bits, 0, 3)
        For Each w As Integer In Words
            AddBits(bits, w, 24)
        Next
        Dim bytes As New List(Of Byte)
        ' Each 24-bit word becomes four 6-bit bytes plus one parity byte, so n data words give (2
        ' + n) * 5 bytes; type 3 with four words gives 30 bytes.
        For word As Integer = 0 To bits.Count \ 24 - 1
            For b As Integer = 0 To 3
                Dim v As Integer = &H40
                For i As Integer = 0 To 5
                    v = v Or (bits(word * 24 + b * 6 + i) << i)
                Next
                bytes.Add(CByte(v))
            Next
            bytes.Add(&H40)
        Next
        Return bytes.ToArray()
    End Function

    ' Type 3: X, Y and Z in 0.01 m, 32 bits each over four data words.
    Private Shared Function Rtcm2Type3(Station As Integer, X As Integer, Y As Integer, Z As Integer) As Byte()
        Dim bits As New List(Of Integer)
        AddBits(bits, X, 32) : AddBits(bits, Y, 32) : AddBits(bits, Z, 32)
        ' The 96 bits of X, Y and Z are cut into four 24-bit words, most significant bit first, so
        ' Y starts partway through the second word.
        Dim words(3) As Integer
        For w As Integer = 0 To 3
            For i As Integer = 0 To 23
                words(w) = (words(w) << 1) Or bits(w * 24 + i)
            Next
        Next
        Return Rtcm2(3, Station, words)
    End Function

    Private Shared Function Pack(Bits As List(Of Integer)) As List(Of Byte)
        Dim bytes As New List(Of Byte)
        ' Bits are packed most significant first, and a last partial byte is padded with zeros on
        ' the right; 10 bits give 2 bytes.
        For i As Integer = 0 To Bits.Count - 1 Step 8
            Dim v As Integer = 0
            For j As Integer = 0 To 7
                v = (v << 1) Or If(i + j < Bits.Count, Bits(i + j), 0)
            Next
            bytes.Add(CByte(v))
        Next
        Return bytes
    End Function

    ' RTCM 3 frame: 211, 6 reserved bits, 10-bit length, payload, 3 CRC bytes (not checked).
    Private Shared Function Rtcm3Frame1005(Station As Integer, X As Long, Y As Long, Z As Long) As Byte()
        Dim bits As New List(Of Integer)
        ' 12 + 12 + 10 + 38 + 2 + 38 + 2 + 38 is 152 bits, exactly 19 payload bytes, so Pack adds
        ' no padding.
        AddBits(bits, 1005, 12) : AddBits(bits, Station, 12) : AddBits(bits, 0, 10)
        AddBits(bits, X, 38) : AddBits(bits, 0, 2) : AddBits(bits, Y, 38) : AddBits(bits, 0, 2) : AddBits(bits, Z, 38)
        Dim payload As List(Of Byte) = Pack(bits)
        ' A length of 19 fits in the third byte, so the second byte, which holds the reserved bits
        ' and the top length bits, stays 0.
        Dim frame As New List(Of Byte) From {211, 0, CByte(payload.Count)}
        frame.AddRange(payload)
        frame.AddRange({0, 0, 0})
        Return frame.ToArray()
    End Function

    <Fact>
    Public Sub Rtcm2Type3GivesStationAndCoordinates()
        ResetDecoder()
        ' 123456789 in 0.01 m is expected back as 1234567.89 m.
        Assert.True(Decoder.DiffCorrection(Rtcm2Type3(321, 123456789, -98765432, 55555555), 0))
        Assert.Contains("Type    3", Decoder.RTCM_ListInfo.Cast(Of String))
        Assert.Contains("Station 321", Decoder.RTCM_ListInfo.Cast(Of String))
        Assert.Equal(1234567.89, Decoder.RTCM_Gx, 6)
        Assert.Equal(-987654.32, Decoder.RTCM_Gy, 6)
        Assert.Equal(555555.55, Decoder.RTCM_Gz, 6)
    End Sub

    <Theory>
    <InlineData(0, 20)>
    <InlineData(1, 20)>
    <InlineData(12, 5)>
    Public Sub Rtcm2MessageSplitAcrossCallsDecodesOnTheSecond(Leading As Integer, Split As Integer)
        ResetDecoder()
        ' Leading zero bytes come before the message, and Split bytes of the message go into the
        ' first call; with 12 and 5, the first call ends after exactly one 5-byte word.
        Dim stream As New List(Of Byte)(New Byte(Leading - 1) {})
        stream.AddRange(Rtcm2Type3(321, 123456789, 1, 2))
        Dim first As Byte() = stream.Take(Leading + Split).ToArray()
        Assert.True(Decoder.DiffCorrection(first, 0))
        Assert.False(Decoder.RTCM_StExist)
        Assert.True(Decoder.DiffCorrection(stream.Skip(Leading + Split).ToArray(), 0))
        Assert.True(Decoder.RTCM_StExist)
        Assert.Contains("Type    3", Decoder.RTCM_ListInfo.Cast(Of String))
        Assert.Equal("321", Decoder.RTCM_NomeSt)
        Assert.Equal(1234567.89, Decoder.RTCM_Gx, 6)
    End Sub

    <Fact>
    Public Sub Rtcm2ListsOtherTypesAndKeepsDecodingAfterThem()
        ResetDecoder()
        ' A type 9 message with two data words precedes type 3; the expected list keeps arrival
        ' order, and Z of 300 is expected as 3.0.
        Dim stream As New List(Of Byte)(Rtcm2(9, 7, {1, 2}))
        stream.AddRange(Rtcm2Type3(8, 100, 200, 300))
        Assert.True(Decoder.DiffCorrection(stream.ToArray(), 0))
        Assert.Equal({"Type    9", "Type    3", "Station 8"}, Decoder.RTCM_ListInfo.Cast(Of String).ToArray())
        Assert.Equal(3.0, Decoder.RTCM_Gz, 6)
    End Sub

    <Fact>
    Public Sub Rtcm3Type1005GivesStationAndSignedCoordinates()
        ResetDecoder()
        ' Six zero bytes put 211 at index 6, so Take(7) ends on it; the next 9 bytes hold the
        ' length bytes and 7 payload bytes.
        Dim stream As Byte() = New Byte(5) {}.Concat(Rtcm3Frame1005(2003, -27000000000L, 123456789012L, -1L)).ToArray()
        ' Split across three calls: the first ends on the start byte, the second inside the frame;
        ' both only wait for more bytes.
        Assert.True(Decoder.DiffCorrection(stream.Take(7).ToArray(), 1))
        Assert.True(Decoder.DiffCorrection(stream.Skip(7).Take(9).ToArray(), 1))
        Assert.False(Decoder.RTCM_StExist)
        Assert.True(Decoder.DiffCorrection(stream.Skip(16).ToArray(), 1))
        Assert.Equal({"Type    1005", "Station 2003"}, Decoder.RTCM_ListInfo.Cast(Of String).ToArray())
        Assert.Equal(-2700000.0, Decoder.RTCM_Gx, 4)
        Assert.Equal(12345678.9012, Decoder.RTCM_Gy, 4)
        ' Z of -1 expected as -0.0001 m shows the 38-bit field is expected to be read as signed,
        ' in units of 0.0001 m.
        Assert.Equal(-0.0001, Decoder.RTCM_Gz, 6)
    End Sub

    ' The format starting with byte 2: 4 header bytes (2, health, IOD, length), payload, 2 bytes.
    Private Shared Function Format2(Kind As Integer, Payload As List(Of Byte)) As Byte()
        Dim frame As New List(Of Byte) From {2, 0, 0, CByte(Payload.Count)}
        ' The caller's list is changed in place: byte 1 gets Kind in its top three bits, so Kind 1
        ' gives 0x20 and Kind 2 gives 0x40.
        Payload(1) = CByte(Kind << 5)
        frame.AddRange(Payload)
        frame.AddRange({0, 0})
        Return frame.ToArray()
    End Function

    <Fact>
    Public Sub Format2Type1GivesCoordinatesAndType2TheStationName()
        ResetDecoder()
        Dim bits As New List(Of Integer)
        ' Six zero bytes come before the coordinates, and each coordinate is 34 bits plus 14 zero
        ' bits, so the payload is 24 bytes and the frame is 30.
        AddBits(bits, 0, 48)
        For Each v As Long In {6378137000L, 1234L, 17179869183L}
            AddBits(bits, v, 34) : AddBits(bits, 0, 14)
        Next
        Dim stream As New List(Of Byte)(New Byte(5) {})
        stream.AddRange(Format2(1, Pack(bits)))
        Dim name As New List(Of Byte)(New Byte(6) {})
        name.AddRange(Text.Encoding.ASCII.GetBytes("AB 1    "))
        name.Add(0)
        stream.AddRange(Format2(2, name))
        ' The first call ends just after the start byte.
        Assert.True(Decoder.DiffCorrection(stream.Take(8).ToArray(), 2))
        ' Bytes 8 to 45 finish the 30-byte type 1 frame, which ends at index 35, and include the
        ' first 10 bytes of the 22-byte name frame.
        Assert.True(Decoder.DiffCorrection(stream.Skip(8).Take(38).ToArray(), 2))
        Assert.Equal({"Type    1"}, Decoder.RTCM_ListInfo.Cast(Of String).ToArray())
        Assert.Equal(6378137.0, Decoder.RTCM_Gx, 3)
        Assert.Equal(1.234, Decoder.RTCM_Gy, 3)
        ' 17179869183 is the largest unsigned 34-bit value, expected as 17179869.183, so this
        ' field is expected to be read unsigned, in millimetres.
        Assert.Equal(17179869.183, Decoder.RTCM_Gz, 3)
        Assert.True(Decoder.DiffCorrection(stream.Skip(46).ToArray(), 2))
        ' The padded name "AB 1    " is expected back with its spaces removed.
        Assert.Equal({"Type    2", "Station AB1"}, Decoder.RTCM_ListInfo.Cast(Of String).ToArray())
    End Sub

    <Fact>
    Public Sub UnknownFormatAndNothingReturnFalse()
        ResetDecoder()
        ' Format 7 is none of 0, 1 or 2, so a valid RTCM 2 message is still expected to be
        ' rejected.
        Assert.False(Decoder.DiffCorrection(Rtcm2Type3(1, 2, 3, 4), 7))
        ResetDecoder()
        Assert.False(Decoder.DiffCorrection(Nothing, 0))
    End Sub
End Class
