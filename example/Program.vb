Module Program

    'frames the hex message given on the command line as a record
    'and says whether its first two bytes hold a known model code
    Sub Main(ByVal args() As String)
        Dim code As Integer
        Console.WriteLine("Record: " & FormatRecord(args(0)))
        If TryReadModelCode(args(0), code) Then
            Console.WriteLine("Known model code " & Hex(code) & ", flag " & Hex(GetModelFlag(code)))
        Else
            Console.WriteLine("Unknown model code " & Hex(code))
        End If
    End Sub

End Module
