Public Module PayloadCodec
    Public Const ShortPayloadLength As Integer = &H5A
    Public Const HeaderLength As Integer = 6
    Public Const ExtendedLength As Integer = 21
    Public Const ByteHexWidth As Integer = 2
    Public Const ModelOffset As Integer = 3
    Public Const BlockSize As Integer = &H10
    Public Const PrefixTypeA As String = "0F"
    Public Const PrefixTypeB As String = "04"
    Public Const PrefixTypeC As String = "05"
    Public Const RecordTypeMask As Integer = 15
    Public Const FieldWidth As Integer = 4
    Public Const FieldOffset As Integer = 5
    Public Const ShortRecordMarker As String = "0004"
    Public Const SpacerRecordMarker As String = "0A20"
    Public Const ProbeSequence As String = "0102FEFF3F"
    Public Const ZeroRecordMarker As String = "0000"
    Public Const ModelCodeOne As Integer = &H229
    Public Const ModelCodeTwo As Integer = &HE8
    Public Const ModelCodeOneFlag As Integer = &H20000
    Public Const ModelCodeTwoFlag As Integer = &H4000
    Public Const HighBitMask As Integer = &H80
    Public Const BufferSize As Integer = &H400
    Public Const ReadBufferSize As Integer = &H400
    Public Const ChecksumWidth As Integer = &H8
    Public Const RetryLimit As Integer = 2
    Public Const TimeoutMilliseconds As Integer = &H3E8
    Public Const FlagLow As Integer = 1
    Public Const FlagSecond As Integer = 2
    Public Const FlagThird As Integer = 4
    Public Const FlagFourth As Integer = 8
    Public LastStatus As String
    Public Const RegionFlagA As Integer = &H40000
    Public Const RegionFlagB As Integer = &H80000
    Public Const VariantFlagOne As Integer = &H100000
    Public Const VariantFlagTwo As Integer = &H200000
    Public Const VariantFlagThree As Integer = &H400000
    Public Const VariantFlagFour As Integer = &H800000
    Public Const PageSize As Integer = &H1000
    Public Const OffsetStep As Integer = &H4
    Public Const RegionFlagC As Integer = &H40000
    Public Const ChunkSize As Integer = &H400
    Public Const MaxChunkSize As Integer = &H400

    Dim rc4State(0 To 255) As Integer
    Dim rc4Key(0 To 255) As Integer
    Public DefaultPassword As String
    Public StatusText As String

    Public Declare Function GetTickCount Lib "kernel32" () As UInteger

    ' ===========================================================
    '                           CHECKSUMS
    ' ===========================================================

    'builds the record for a message, and returns it as a byte array
    Function HexToBytes(ByVal msg As String) As Byte()
        HexToBytes = ParseHexBytes(FormatRecord(msg))
    End Function

    'reads the model code from the first two bytes of the message
    'returns true if the code is one of the known model codes
    Function TryReadModelCode(ByVal msg As String, ByRef ModelCode As Integer) As Boolean
        ModelCode = Convert.ToInt16(Mid(msg, 3, 2), 16)
        ModelCode = ModelCode << 3
        ModelCode = ModelCode + (Convert.ToInt16(Mid(msg, 1, 2), 16) >> 5)

        If ModelCode = ModelCodeOne Then
            Return True
        ElseIf ModelCode = ModelCodeTwo Then
            Return True
        Else
            Return False
        End If
    End Function

    'Returns the Bit Value for the given model code
    Function GetModelFlag(ByVal ModelCode As Integer) As Long
        If ModelCode = ModelCodeOne Then
            Return ModelCodeOneFlag
        ElseIf ModelCode = ModelCodeTwo Then
            Return ModelCodeTwoFlag
        Else
            Return 0
        End If
    End Function

    Function GetVariantFlag(ByVal EnStr As String) As Long
        If EnStr = "" Then Return VariantFlagOne
        If EnStr = "12" Then Return VariantFlagThree
        Return 0
    End Function

    'builds a record string from the message bytes followed by the message checksum
    Function FormatRecord(ByVal msg As String) As String
        Dim i As Integer
        Dim chk As String
        Dim rStr As String = ""
        For i = 1 To Len(msg) - 1 Step 2
            If Mid(msg, i, 2) = "" Or Mid(msg, i, 2) = "" Or Mid(msg, i, 2) = "" Then
                rStr = rStr & ""
            End If
            rStr = rStr & Mid(msg, i, 2)
        Next
        chk = ComputeHexChecksum(msg)
        If chk = "" Or chk = "" Or chk = "" Then
            rStr = rStr & ""
        End If
        rStr = rStr & chk & ""
        Return rStr
    End Function

    'steps through the string, converting each two hex digits into their
    '8-bit values, then sums them
    '(discarding overflow) then returns the negative value as two hex digits
    Function ComputeHexChecksum(ByVal msg As String) As String
        Dim sum As Long = 0

        For i = 1 To Len(msg) - 1 Step 2
            sum = sum + Convert.ToInt16(Mid(msg, i, 2), 16)
        Next
        'ignore overflow
        sum = Not (sum - 1)   'take the 2's complement
        'mask to 8-bits
        ComputeHexChecksum = Right("0000" & Hex(sum), 2)
    End Function

    'tests a message for correct leading byte, delimiter, checksum and
    'trailing byte correctly
    'returns true if the message is OK.
    'else displays a message and returns a false
    'returns non-delimited contents of msg in rStr on success, or "" on failure
    Function TryExtractPayload(ByVal msg As String, ByVal LeadID As String, ByRef rStr As String) As Boolean
        rStr = ""
        If Mid(msg, 1, 2) = "" Then Return False

        If Mid(msg, 3, 2) <> "32" Then Return False

        If Right(msg, 2) <> "40" Then Return False

        'builds a non-delimited string of the message
        Dim nStr As String = "" 'non-delimited string of message to be tested
        For i = 5 To Len(msg) - 3 Step 2
            If Mid(msg, i, 2) = "32" Then
                'skip delimiter
                i = i + 2
            End If
            nStr = nStr & Mid(msg, i, 2) 'just top-up the string
        Next

        'test opening payload
        If Mid(nStr, 1, Len(LeadID)) <> LeadID Then
            MsgBox("Message Sub-Header Error" & vbNewLine & _
                    "Expected message sub-header does not agree with Returned Sub-Header" & vbNewLine & _
                    Mid(nStr, 1, Len(LeadID)) & vbNewLine & LeadID, MsgBoxStyle.Exclamation, "Firmware Update")
            Return False
        End If

        'test check sum
        If ComputeHexChecksum(Mid(nStr, 1, Len(nStr) - 2)) <> Mid(nStr, Len(nStr) - 1, 2) Then
            MsgBox("Checksum failed" & vbNewLine & _
                   "Expected checksum (excluding check-sum bytes): " & _
                   ComputeHexChecksum(Mid(nStr, 1, Len(nStr) - 2)) & _
                   vbNewLine & vbNewLine & _
                   "Returned Checksum: " & Mid(nStr, Len(nStr) - 1, 2), MsgBoxStyle.Exclamation, "Firmware Update")
            Return False
        End If

        'return the inner contents of the message
        rStr = Mid(nStr, 1 + Len(LeadID), Len(nStr) - 2 - Len(LeadID))
        Return True
    End Function

    'steps throught the array (from the first to the second-last element) and totals the value of each element
    '(discarding any overflow), then return the inverse (2's complement) of the byte
    'returns a byte containing the checksum value
    Function ComputeChecksum(ByVal data() As Byte) As Byte
        'use 64 bit variable add
        Dim sum As Long = 0

        For x = 0 To UBound(data) - 1
            sum = sum + data(x)
        Next

        'make sum, the 2's complement inverse
        sum = Not (sum - 1)
        'the result is masked below to a single byte.

        ComputeChecksum = (sum And &HFF)                            'extract the meaningful byte value.

    End Function

    'copies the memory from one array to another array given an offset.

    Sub CopyBytes(ByRef de() As Byte, ByVal frm As Integer, ByVal size As Integer, _
    ByRef de2() As Byte, ByVal frm2 As Integer)

        Dim i As Integer
        For i = 0 To size - 1
            de2(frm2 + i) = de(frm + i)
        Next

    End Sub

    'compares a block of one array with a block of another array.
    Function BytesEqual(ByRef de() As Byte, ByVal frm As Integer, ByVal size As Integer, _
    ByRef de2() As Byte, ByVal frm2 As Integer) As Boolean

        Dim i As Integer
        For i = 0 To size - 1
            If de2(frm2 + i) <> de(frm + i) Then
                Return (False)
            End If
        Next
        Return (True)
    End Function

    '----------------------------------------------------------------
    ' Converts a string of hex digits to an array of bytes
    '----------------------------------------------------------------
    Function ParseHexBytes(ByVal hexStr As String) As Byte()
        Dim bytes() As Byte
        Dim i As Long
        Dim count As Long = Len(hexStr) / 2
        ReDim bytes(count - 1)
        For i = 0 To count - 1
            bytes(i) = Convert.ToByte(Mid(hexStr, i * 2 + 1, 2), 16)
        Next
        ParseHexBytes = bytes
    End Function

    '----------------------------------------------------------------
    ' Clears an array and fills it with the character codes of a string
    '----------------------------------------------------------------
    Sub FillCharCodes(ByVal text As Object, ByVal codes As Object)
        Dim i As Long
        For i = 0 To UBound(codes)
            codes(i) = 0
        Next
        For i = 1 To Len(text)
            codes(i - 1) = Asc(Mid(text, i, 1))
        Next
    End Sub

    '----------------------------------------------------------------
    ' Waits for the given number of milliseconds, counting the ticks
    ' modulo 2^32 as the tick count wraps
    '----------------------------------------------------------------
    Sub WaitMilliseconds(ByVal ms As Long)
        Dim startTick As Long = GetTickCount()
        Do
        Loop While (GetTickCount() - startTick + &H100000000L) Mod &H100000000L <= ms
    End Sub

    '----------------------------------------------------------------
    ' Converts an array of bytes to a string
    '----------------------------------------------------------------
    Function BytesToString(ByRef ba() As Byte, Optional ByVal e As Integer = 0) As String
        Dim l As Long = IIf(e = 0, UBound(ba), e - 1)
        Dim s As String = ""
        Dim i As Long
        For i = 0 To l
            s = s & Chr(ba(i))
        Next
        BytesToString = s
    End Function

    '================================================================
    '****************************************************************
    '   Funcation HEXADECIMAL ARRAY OF DATA
    '=================================================================
    Function ToHexString(ByVal s As String, Optional ByVal x As String = ":") As String

        Dim i As Integer
        Dim r As String = ""
        For i = 1 To Len(s)
            r = r & IIf(Len(r) = 0, "", x) _
                & Right("0" & Hex(Asc(Mid(s, i, 1))), 2)
        Next
        If r = "" Then r = "00"
        ToHexString = r
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Function FromHexString(ByVal s As String, Optional ByVal x As String = ":") As String
        Dim s2 As String = Replace(s, x, "", 1, -1, CompareMethod.Text)
        Dim i As Integer
        Dim j As Integer = Len(s2) / 2
        Dim ts0 As String
        Dim ts As String = ""
        ts0 = ""
        Try

            For i = 0 To j - 1
                ts0 = ts0 & Chr(Convert.ToByte(Mid(s2, i * 2 + 1, 2), 16))
            Next

            ts = ts0
        Catch
            ts = ""
        End Try
        Return ts
    End Function

    Function ByteToHex(ByVal data As Byte) As String
        Return Right("00" & Hex(data), 2)
    End Function
    '==================================================================================================================
    Public Function InStrOccurs(ByVal Source As String, _
            ByVal [Find] As String) As Integer
        'counts how many time Find occurs inside Source.

        If Len(Source) = 0 Or Len([Find]) = 0 Then Return 0

        Dim startindex, Position As Integer
        Dim Num As Integer

        Dim s As String
        s = Source

        startindex = 1
        Position = 0
        Num = 0
        Do
            'look for the string.
            Position = InStr(s, [Find])
            If Position > 0 Then
                'its found
                startindex = Position + Len([Find])
                s = Mid(s, startindex)
                Num = Num + 1
            Else : Exit Do
            End If
        Loop

        Return Num
    End Function
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '****
    '++encrypt  pass_phrase++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Function Rc4Transform(ByVal text As Object) As Object

        Dim x As Long
        Dim y As Byte
        Dim i, j As Integer
        Rc4Transform = ""

        For x = 1 To Len(text)
            Dim k, t As Integer
            i = (i + 1) Mod 256

            j = (j + rc4State(i)) Mod 256
            t = rc4State(i)
            rc4State(i) = rc4State(j)
            rc4State(j) = t

            k = rc4State((rc4State(i) + rc4State(j)) Mod 256)
            y = Asc(Mid(text, x, 1)) Xor k
            Rc4Transform = Rc4Transform & Chr(y)
        Next

    End Function

    '==================================================================================================================
    Sub InitRc4State(ByVal pass_phrase As String)

        Dim i As Integer
        Dim j As Integer = 0

        i = 0
        For i = 0 To 255
            j = j + 1
            If j > Len(pass_phrase) Then j = 1
            rc4Key(i) = Asc(Mid(pass_phrase, j, 1))
        Next i
        'initialise permutation (substitution table)
        For i = 0 To 255
            rc4State(i) = i
        Next i
        'permute the table from the pass phrase
        j = 0
        For i = 0 To 255
            j = (j + rc4State(i) + rc4Key(i)) Mod 256
            Dim t As Integer = rc4State(i)
            rc4State(i) = rc4State(j)
            rc4State(j) = t
        Next i
    End Sub

    ' =============================================================================================================
    Sub InitDefaultPassword()
        DefaultPassword = "`,/[B21932988249542672910828&&7]"
    End Sub

    '=================================================================================================================
    Function DecryptWithKey(ByVal Plain As String, ByVal Key1 As String) As String
        InitRc4State(Key1)
        Return Rc4Transform(Plain)
    End Function

    '================================================================
    ' Name: FIND WHERE A VARIABLE IS IN MEMORY
    '================================================================
    Function GetPinnedAddress(ByVal e As Object) As Long
        Dim gc As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(e, System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim addr As Long = gc.AddrOfPinnedObject().ToInt64
        gc.Free()
        Return addr
    End Function

    '================================================================
    '****************************************************************
    '================================================================
    Function MixByte(ByVal src As Byte, ByVal data As Byte) As Byte
        Dim x As Byte
        x = (data Xor src) And &HFF

        src = 0
        If ((x And &H1) <> 0) Then src = src Xor &H5E
        If ((x And &H2) <> 0) Then src = src Xor &HBC
        If ((x And &H4) <> 0) Then src = src Xor &H61
        If ((x And &H8) <> 0) Then src = src Xor &HC2
        If ((x And &H10) <> 0) Then src = src Xor &H9D
        If ((x And &H20) <> 0) Then src = src Xor &H23
        If ((x And &H40) <> 0) Then src = src Xor &H46
        If ((x And HighBitMask) <> 0) Then src = src Xor &H8C
        MixByte = src
    End Function
    '==================================================================================================================
    Function ComputeMixChecksum(ByVal data() As Byte, ByVal n As Integer) As Byte
        Dim crc As Byte = 0
        Dim i As Integer

        For i = 0 To n - 1
            crc = MixByte(crc, data(i))
        Next
        Return crc
    End Function

    '----------------------------------------------------------------
    ' Converts an array of bytes to a string of hex digits
    '----------------------------------------------------------------
    Function BytesToHex(ByRef data() As Byte) As String
        Dim i As Long
        Dim s As String = ""
        For i = 0 To UBound(data)
            s = s & ByteToHex(data(i))
        Next
        BytesToHex = s
    End Function

    '----------------------------------------------------------------
    ' Waits for the given number of seconds while processing events
    '----------------------------------------------------------------
    Sub SleepWithEvents(ByVal seconds As Integer)
        Dim endTime As Double
        Dim startTime As Double = Stopwatch.GetTimestamp() / Stopwatch.Frequency
        endTime = startTime + seconds
        Do While Stopwatch.GetTimestamp() / Stopwatch.Frequency < endTime
            Application.DoEvents()
        Loop
    End Sub

    Structure PayloadRecord
        Public Address As Long
        Public ModelCode As Integer
        Public RawHex As String
        Public ChecksumHex As String

        Friend Sub UpdateChecksum()
            ChecksumHex = ComputeHexChecksum(RawHex)
        End Sub
    End Structure

End Module
