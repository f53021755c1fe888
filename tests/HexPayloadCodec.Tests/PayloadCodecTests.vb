Public Class PayloadCodecTests

    Private boxShown As Boolean

    'runs TryExtractPayload for the sub-header AB while a timer closes, and notes, any message box
    Private Function Extract(ByVal msg As String, ByRef payload As String) As Boolean
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, AddressOf CloseBoxes
        boxShown = False
        closer.Start()
        Try
            Return TryExtractPayload(msg, "AB", payload)
        Finally
            closer.Dispose()
        End Try
    End Function

    'closes the forms that are open
    Private Sub CloseBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            boxShown = True
            box.Close()
        Next
    End Sub

    'job 1: a record is the message followed by its two's-complement checksum
    <Fact>
    Public Sub FramesRecord()
        Assert.Equal("FD", ComputeHexChecksum("0102"))
        Assert.Equal("0102FD", FormatRecord("0102"))
        Assert.Equal(New Byte() {1, 2, &HFD}, HexToBytes("0102"))
    End Sub

    'job 2: a framed reply unwraps, with an escaped delimiter in its data
    <Fact>
    Public Sub UnwrapsReply()
        Dim payload As String = Nothing
        Assert.True(Extract("AA32AB01025240", payload))
        Assert.Equal("0102", payload)
        Assert.True(Extract("5532AB3232071C40", payload))
        Assert.Equal("3207", payload)
        Assert.False(boxShown)
    End Sub

    'a missing leading byte, a wrong delimiter or trailing byte are refused quietly
    <Fact>
    Public Sub RefusesBadFrame()
        Dim payload As String = Nothing
        For Each msg As String In {"", "AA33AB01025240", "AA32AB01025241"}
            Assert.False(Extract(msg, payload))
            Assert.Equal("", payload)
            Assert.False(boxShown)
        Next
    End Sub

    'a wrong sub-header or checksum is refused after the message box
    <Fact>
    Public Sub RefusesBadContents()
        Dim payload As String = Nothing
        For Each msg As String In {"AA32AC01025240", "AA32AB01025340"}
            Assert.False(Extract(msg, payload))
            Assert.Equal("", payload)
            Assert.True(boxShown)
        Next
    End Sub

    'job 3: both known model codes give their flags, an unknown one gives none
    <Fact>
    Public Sub ReadsModelCode()
        Dim code As Integer
        Assert.True(TryReadModelCode("2045", code))
        Assert.Equal(&H229, code)
        Assert.Equal(CLng(ModelCodeOneFlag), GetModelFlag(code))
        Assert.True(TryReadModelCode("001D", code))
        Assert.Equal(CLng(ModelCodeTwoFlag), GetModelFlag(code))
        Assert.False(TryReadModelCode("0000", code))
        Assert.Equal(0L, GetModelFlag(code))
        Assert.Equal(CLng(VariantFlagOne), GetVariantFlag(""))
        Assert.Equal(CLng(VariantFlagThree), GetVariantFlag("12"))
        Assert.Equal(0L, GetVariantFlag("34"))
    End Sub

    'job 4: the sum leaves out the last byte, the CRC-8 takes the first n bytes
    <Fact>
    Public Sub ComputesChecksums()
        Assert.Equal(CByte(&HFD), ComputeChecksum(New Byte() {1, 2, &HAA}))
        Dim data() As Byte = System.Text.Encoding.ASCII.GetBytes("1234567890")
        Assert.Equal(CByte(&HA1), ComputeMixChecksum(data, 9))
    End Sub

    'job 5: hex, bytes and text convert both ways, a bad digit gives ""
    <Fact>
    Public Sub ConvertsHexAndText()
        Dim data() As Byte = ParseHexBytes("00FF41")
        Assert.Equal(New Byte() {0, &HFF, &H41}, data)
        Assert.Equal("00FF41", BytesToHex(data))
        Assert.Equal("0A", ByteToHex(10))
        Assert.Equal("41:42", ToHexString("AB"))
        Assert.Equal("00", ToHexString(""))
        Assert.Equal("AB", FromHexString("41:42"))
        Assert.Equal("", FromHexString("4G"))
        Assert.Equal("AB", BytesToString(New Byte() {65, 66, 67}, 2))
        Assert.Equal("ABC", BytesToString(New Byte() {65, 66, 67}))
        Dim codes() As Integer = {9, 9, 9}
        FillCharCodes("AB", codes)
        Assert.Equal(New Integer() {65, 66, 0}, codes)
    End Sub

    'job 6: a block is copied at an offset and compared
    <Fact>
    Public Sub CopiesAndComparesBlocks()
        Dim src() As Byte = {1, 2, 3, 4}
        Dim dst(3) As Byte
        CopyBytes(src, 1, 2, dst, 2)
        Assert.Equal(New Byte() {0, 0, 2, 3}, dst)
        Assert.True(BytesEqual(src, 1, 2, dst, 2))
        Assert.False(BytesEqual(src, 0, 2, dst, 2))
    End Sub

    'job 7: occurrences are counted, an empty source or string to find has none
    <Fact>
    Public Sub CountsOccurrences()
        Assert.Equal(2, InStrOccurs("abcabc", "bc"))
        Assert.Equal(0, InStrOccurs("", "bc"))
        Assert.Equal(0, InStrOccurs("abc", ""))
    End Sub

    'job 8: RC4 under a key, and twice under the default pass phrase gives the text back
    <Fact>
    Public Sub RunsRc4()
        Assert.Equal("BB F3 16 E8 D9 40 AF 0A D3", ToHexString(DecryptWithKey("Plaintext", "Key"), " "))
        InitDefaultPassword()
        Dim secret As String = DecryptWithKey("Plaintext", DefaultPassword)
        Assert.NotEqual("Plaintext", secret)
        Assert.Equal("Plaintext", DecryptWithKey(secret, DefaultPassword))
    End Sub

    'job 9: each wait takes at least the time it is given
    <Fact>
    Public Sub Waits()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        WaitMilliseconds(300)
        Assert.True(watch.ElapsedMilliseconds >= 300)
        watch.Restart()
        SleepWithEvents(1)
        Assert.True(watch.ElapsedMilliseconds >= 1000)
    End Sub

    'job 10: the address is the whole address of the pinned array, above 4 GB too
    <Fact>
    Public Sub FindsPinnedAddress()
        Dim data(15) As Byte
        Dim pin As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(data, Runtime.InteropServices.GCHandleType.Pinned)
        Try
            Assert.Equal(pin.AddrOfPinnedObject().ToInt64(), GetPinnedAddress(data))
        Finally
            pin.Free()
        End Try
    End Sub

End Class
