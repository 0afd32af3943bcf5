' Reads a file of correction bytes and feeds it to DiffCorrection in chunks of 16 bytes.
' Usage: RealTimeExample.exe FILE TIPORTK   (0 = RTCM 2, 1 = RTCM 3, 2 = the format starting with byte 2)
Module Program
    Sub Main(args As String())
        Dim bytes As Byte() = IO.File.ReadAllBytes(args(0))
        Dim tipo As Integer = Integer.Parse(args(1))
        For start As Integer = 0 To bytes.Length - 1 Step 16
            Dim chunk As Byte() = bytes.Skip(start).Take(16).ToArray()
            Decoder.DiffCorrection(chunk, tipo)
            For Each line As String In Decoder.RTCM_ListInfo
                Console.WriteLine(line)
            Next
        Next
        If Decoder.RTCM_StExist Then
            Console.WriteLine("Station {0}: X {1} Y {2} Z {3}", Decoder.RTCM_NomeSt, Decoder.RTCM_Gx, Decoder.RTCM_Gy, Decoder.RTCM_Gz)
        Else
            Console.WriteLine("No station position decoded.")
        End If
    End Sub
End Module
