''' <summary>
''' Parses differential-correction byte streams in one of three framings chosen by TipoRTK, and for
''' each whole frame records its message type and, for station messages, a station id or name and
''' X/Y/Z values. The caller hands each received chunk to DiffCorrection. It joins the chunk to
''' bytes carried over from the previous call and looks for a start byte once. It then walks the
''' buffer frame by frame, saving any incomplete tail in RTCM_bb for the next call. For TipoRTK 0,
''' each 5-byte word is unpacked by Legge5Byte and the data words by AnalisiDataRTCM2, and RTCM_P30
''' links consecutive words, so words must be decoded strictly in stream order. All state is Shared,
''' so only one stream can be parsed at a time. Results are read from RTCM_ListInfo, which each call
''' clears, and from RTCM_Gx/Gy/Gz, RTCM_NomeSt and RTCM_StExist, which keep their last values.
''' </summary>
Public Class RealTime
    ''' <summary>
    ''' Working buffer for the current call: carried bytes followed by the new chunk. In case 0 it
    ''' is replaced by its unparsed tail after each frame.
    ''' </summary>
    Public Shared RTCM_Bytes() As Byte
    ''' <summary>
    ''' Carry buffer holding the unparsed tail. When a call returns with a carry, its length equals
    ''' RTCM_CtMes and RTCM_Cnt.
    ''' </summary>
    Public Shared RTCM_bb() As Byte
    ''' <summary>
    ''' Scratch bits for the field being decoded. Legge5Byte fills 0..23, case 1 up to 39, and case
    ''' 2 up to 47. The lowest index holds the most significant bit of each field.
    ''' </summary>
    Public Shared RTCM_Bit(47) As Integer
    ''' <summary>
    ''' Bit 5 of the fifth byte of the last word Legge5Byte read. When it is 1, the next word's data
    ''' bits are complemented. It persists across calls.
    ''' </summary>
    Public Shared RTCM_P30 As Integer
    ''' <summary>
    ''' Length field of the current frame: the number of 5-byte data words in case 0, or the number
    ''' of payload bytes in cases 1 and 2.
    ''' </summary>
    Public Shared RTCM_LenDataMes As Integer
    ''' <summary>
    ''' Number of carried bytes. Zero means the next call starts from the new chunk alone.
    ''' </summary>
    Public Shared RTCM_Cnt As Integer
    ''' <summary>
    ''' Length of RTCM_Bytes while a call runs, and of RTCM_bb between calls. The next call relies
    ''' on the latter when it prepends the carry.
    ''' </summary>
    Public Shared RTCM_CtMes As Integer
    ''' <summary>
    ''' Decimal station id in cases 0 and 1, or a text name in case 2.
    ''' </summary>
    Public Shared RTCM_NomeSt As String
    ''' <summary>
    ''' "Type" and "Station" lines for the frames parsed in the latest call, in stream order.
    ''' </summary>
    Public Shared RTCM_ListInfo As ArrayList = New ArrayList
    Public Shared RTCM_TypeM As Integer
    ''' <summary>
    ''' Last decoded coordinates. The scale is 0.01 in case 0, 0.0001 in case 1 and 0.001 in case 2.
    ''' They are kept until another station message overwrites them.
    ''' </summary>
    Public Shared RTCM_Gx As Double
    Public Shared RTCM_Gy As Double
    Public Shared RTCM_Gz As Double
    ''' <summary>
    ''' Set True when a station message is decoded. This class never sets it back to False.
    ''' </summary>
    Public Shared RTCM_StExist As Boolean
    ''' <summary>
    ''' Sync flag, set when a start byte is found. This class only ever sets it True, so later calls
    ''' treat byte 0 of their buffer as a frame start without searching.
    ''' </summary>
    Public Shared RTCM_InizioRTCM As Boolean
    ''' <summary>
    ''' RTCM_P30 as it was before the current header was read. It is restored when the frame is
    ''' carried, so that re-reading the frame next call applies the same inversion.
    ''' </summary>
    Public Shared RTCM_P30start As Integer

    ''' <summary>
    ''' Unpacks one 5-byte word at Start into RTCM_Bit(0..23), six bits per byte, least significant
    ''' bit first. Bits 6 and 7 of each byte are ignored. Start+4 must lie inside RTCM_Bytes, or the
    ''' index exception goes to the caller's Catch.
    ''' </summary>
    Public Shared Sub Legge5Byte(Start As Integer)
        Dim i As Integer

        ' Example: a first byte whose low six bits are 000001 gives RTCM_Bit(0)=1 and
        ' RTCM_Bit(1..5)=0 when RTCM_P30 is 0, and the reverse when it is 1.
        If RTCM_P30 = 0 Then
            For i = 0 To 5
                RTCM_Bit(i) = (RTCM_Bytes(Start) >> (i And 7) And 1)
            Next i
            For i = 0 To 5
                RTCM_Bit(i + 6) = (RTCM_Bytes(Start + 1) >> (i And 7) And 1)
            Next i
            For i = 0 To 5
                RTCM_Bit(i + 12) = (RTCM_Bytes(Start + 2) >> (i And 7) And 1)
            Next i
            For i = 0 To 5
                RTCM_Bit(i + 18) = (RTCM_Bytes(Start + 3) >> (i And 7) And 1)
            Next i
        Else
            For i = 0 To 5
                RTCM_Bit(i) = 1 - ((RTCM_Bytes(Start) >> (i And 7)) And 1)
            Next i
            For i = 0 To 5
                RTCM_Bit(i + 6) = 1 - ((RTCM_Bytes(Start + 1) >> (i And 7)) And 1)
            Next i
            For i = 0 To 5
                RTCM_Bit(i + 12) = 1 - ((RTCM_Bytes(Start + 2) >> (i And 7)) And 1)
            Next i
            For i = 0 To 5
                RTCM_Bit(i + 18) = 1 - ((RTCM_Bytes(Start + 3) >> (i And 7)) And 1)
            Next i
        End If

        ' Only bit 5 of the fifth byte is kept, and it becomes the inversion flag for the next
        ' word, so calls must follow word order.
        RTCM_P30 = (RTCM_Bytes(Start + 4) >> (5 And 7) And 1)
    End Sub

    ''' <summary>
    ''' Decodes the data words of a case-0 frame whose header words start at Dstart. DiffCorrection
    ''' calls it right after reading the second header word, so RTCM_P30 already holds that word's
    ''' last bit. Type 3 yields coordinates; every other type only advances RTCM_P30 past its data
    ''' words.
    ''' </summary>
    Public Shared Sub AnalisiDataRTCM2(Dstart As Integer, TypeM As Integer)
        Dim Bytes() As Integer
        Dim nPosBytes As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim xx, yy, zz As Integer
        Dim Start As Integer

        ' Any exception, such as a frame with fewer than four data words, is swallowed.
        ' RTCM_Gx/Gy/Gz, the list lines and RTCM_StExist are then left as they were.
        If TypeM = 3 Then
            Try
                Bytes = Nothing
                nPosBytes = -1
                ' The loop adds 5 before each read, so the first data word is read at Dstart+10,
                ' just after the two header words.
                Start = Dstart + 5
                For k = 1 To RTCM_LenDataMes
                    Start = Start + 5
                    Legge5Byte(Start)
                    For i = 0 To 23
                        nPosBytes = nPosBytes + 1
                        ' Bytes collects the data bits, 24 per word. Four words give indices
                        ' 0..95, enough for the three 32-bit values below.
                        ReDim Preserve Bytes(nPosBytes)
                        Bytes(nPosBytes) = RTCM_Bit(i)
                    Next i
                Next k
                xx = 0
                For j = 0 To 31
                    ' Bits 0..31 are assembled most significant first. Index 31 becomes bit 0, and
                    ' index 0 lands in the sign bit, so a 1 there makes xx negative in two's
                    ' complement. Example: only Bytes(31)=1 gives xx=1, and Gx=0.01.
                    xx = xx Or (Bytes(31 - j) << j)
                Next j
                yy = 0
                For j = 0 To 31
                    yy = yy Or (Bytes(63 - j) << j)
                Next j
                zz = 0
                For j = 0 To 31
                    zz = zz Or (Bytes(95 - j) << j)
                Next j
                ' Each value is scaled by 0.01. Example: yy=123456 gives RTCM_Gy=1234.56.
                RTCM_Gx = xx * 0.01
                RTCM_Gy = yy * 0.01
                RTCM_Gz = zz * 0.01
                ' For type 3 the "Type" line is written here rather than by the caller, and only
                ' after all three values have been decoded.
                RTCM_ListInfo.Add("Type    " + TypeM.ToString)
                RTCM_ListInfo.Add("Station " + RTCM_NomeSt)
                RTCM_StExist = True
            Catch ex As Exception
            End Try
        Else
            Try
                ' Start begins at Dstart+9 and is moved 5 before each read. Each read therefore
                ' hits the fifth byte of a data word (Dstart+14, +19, ...), and after the loop
                ' RTCM_P30 matches the last data word, ready for the next frame's header.
                Start = Dstart + 9
                For k = 1 To RTCM_LenDataMes
                    Start = Start + 5
                    RTCM_P30 = (RTCM_Bytes(Start) >> 5) And 1
                Next k
            Catch ex As Exception
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Feeds one chunk into the parser for framing TipoRTK and walks every whole frame it can. It
    ''' returns False when nothing can be parsed yet or an error occurs. It returns True when frames
    ''' were walked or a partial frame was carried in RTCM_bb for the next call.
    ''' </summary>
    Public Shared Function DiffCorrection(StringaRTCM() As Byte, TipoRTK As Integer) As Boolean
        Dim PosInizio As Integer
        Dim PosInizioPrec As Integer
        Dim j As Integer
        Dim i As Integer
        Dim nPosBytes As Integer
        Dim ProgBit As Integer
        Dim Addr As Integer
        Dim ParitySum As Integer
        Dim ParityCheck30 As Integer
        Dim SumPrec As Long
        Dim Sum2Prec As Long
        Dim Sum3Prec As Long
        Dim BitPrec As Long
        Dim TypeM As Integer
        Dim SatHeal As Integer
        Dim IOD As Integer
        Dim b As Integer
        Dim LenPiccoliNmes As Integer
        Dim GpsData As Integer
        Dim EtaAggiornamento As Integer
        Dim qq As Integer
        Dim Ctr As Integer
        Dim DataType As Integer
        Dim idBaseStation As Integer

        PosInizio = 0
        ' Cleared first so the list reflects only this call. On an early return it may stay empty.
        RTCM_ListInfo.Clear()

        ' The carry is prepended only when RTCM_Cnt is non-zero and sync has been found. Otherwise
        ' the chunk replaces the buffer and any carried bytes are discarded. A null chunk raises
        ' inside the Try and returns False.
        If RTCM_Cnt = 0 Or RTCM_InizioRTCM = False Then
            Try
                RTCM_CtMes = StringaRTCM.Length
                ReDim RTCM_Bytes(RTCM_CtMes - 1)
                Array.Copy(StringaRTCM, RTCM_Bytes, RTCM_CtMes)
            Catch ex As Exception
                DiffCorrection = False
                Exit Function
            End Try
        Else
            Try
                LenPiccoliNmes = StringaRTCM.Length
                ReDim RTCM_Bytes(RTCM_CtMes + LenPiccoliNmes - 1)
                ' Copies RTCM_CtMes bytes from RTCM_bb. This relies on RTCM_CtMes still holding
                ' the carry length stored by the previous call.
                Array.Copy(RTCM_bb, 0, RTCM_Bytes, 0, RTCM_CtMes)
                Array.Copy(StringaRTCM, 0, RTCM_Bytes, RTCM_CtMes, LenPiccoliNmes)
            Catch ex As Exception
                RTCM_Cnt = 0
                DiffCorrection = False
                Exit Function
            End Try
        End If

        RTCM_CtMes = RTCM_Bytes.Length

        ' A TipoRTK other than 0, 1 or 2 matches no Case, so the call returns False with the
        ' buffer assembled and RTCM_Cnt unchanged.
        Select Case TipoRTK

            Case 0

                ' Fewer than 10 bytes cannot hold the two 5-byte header words, so the whole buffer
                ' is stored as carry and False is returned.
                If RTCM_CtMes < 10 Then
                    RTCM_Cnt = RTCM_CtMes
                    ReDim RTCM_bb(RTCM_CtMes - 1)
                    Array.Copy(RTCM_Bytes, 0, RTCM_bb, 0, RTCM_CtMes)
                    DiffCorrection = False
                    Exit Function
                End If

                ' The start byte is searched only before sync. After sync, PosInizio stays 0 and
                ' the buffer is assumed to start on a frame.
                If RTCM_InizioRTCM = False Then
                    Try
                        ' The first byte equal to 102 is taken as the frame start, and the bytes
                        ' before it are dropped.
                        PosInizio = -1
                        For i = 0 To RTCM_CtMes - 1
                            If RTCM_Bytes(i) = 102 Then
                                PosInizio = i
                                RTCM_InizioRTCM = True
                                Exit For
                            End If
                        Next i
                        'Se non trovo l Otto exit
                        If PosInizio = -1 Then
                            DiffCorrection = False
                            Exit Function
                        End If
                        ' A start byte in the last ten bytes is carried until its header words are whole.
                        If RTCM_CtMes - PosInizio < 10 Then
                            RTCM_CtMes = RTCM_CtMes - PosInizio
                            RTCM_Cnt = RTCM_CtMes
                            ReDim RTCM_bb(RTCM_CtMes - 1)
                            Array.Copy(RTCM_Bytes, PosInizio, RTCM_bb, 0, RTCM_CtMes)
                            DiffCorrection = True
                            Exit Function
                        End If
                    Catch ex As Exception
                        RTCM_Cnt = 0
                        DiffCorrection = False
                        Exit Function
                    End Try
                End If

                ' Each pass decodes the frame at PosInizio. Any exception, such as an index past
                ' the buffer end, clears the carry and returns False.
                Try
                    Do
                        ' Saved before Legge5Byte overwrites RTCM_P30, so the state can be rewound
                        ' if this frame has to be carried.
                        RTCM_P30start = RTCM_P30
                        Legge5Byte(PosInizio)
                        LenPiccoliNmes = 0
                        nPosBytes = 0
                        'Preamble
                        For i = 0 To 7
                            ' Every field is built with index (last - i) placed at bit i, so the
                            ' lowest RTCM_Bit index is the most significant. Here bits 0..7 of the
                            ' first word form LenPiccoliNmes.
                            LenPiccoliNmes = LenPiccoliNmes Or (RTCM_Bit(7 - i) << i)
                        Next i
                        'TypeM
                        RTCM_TypeM = 0
                        nPosBytes = 0
                        For i = 0 To 5
                            ' The type is taken from bits 8..13. Example: bits 8..13 = 000011 give
                            ' RTCM_TypeM = 3.
                            RTCM_TypeM = RTCM_TypeM Or (RTCM_Bit(13 - i) << i)
                        Next i
                        'StationId
                        ProgBit = 0
                        idBaseStation = 0
                        For i = 0 To 9
                            ' The station number is taken from bits 14..23, ten bits, so it ranges
                            ' from 0 to 1023.
                            idBaseStation = idBaseStation Or (RTCM_Bit(23 - i) << i)
                        Next i

                        RTCM_NomeSt = idBaseStation.ToString


                        ' Second header word at PosInizio+5. Bits 0..12 go to GpsData, 13..15 to
                        ' EtaAggiornamento, 16..20 to RTCM_LenDataMes (0..31 data words) and
                        ' 21..23 to DataType.
                        Legge5Byte(PosInizio + 5)

                        'Training Bit
                        GpsData = 0
                        nPosBytes = 0
                        For i = 0 To 12
                            GpsData = GpsData Or (RTCM_Bit(12 - i) << i)
                        Next i
                        ProgBit = 0
                        EtaAggiornamento = 0
                        For i = 0 To 2
                            EtaAggiornamento = EtaAggiornamento Or (RTCM_Bit(15 - i) << i)
                        Next i
                        ProgBit = 0
                        RTCM_LenDataMes = 0
                        For i = 0 To 4
                            RTCM_LenDataMes = RTCM_LenDataMes Or (RTCM_Bit(20 - i) << i)
                        Next i
                        ProgBit = 0
                        DataType = 0
                        For i = 0 To 2
                            DataType = DataType Or (RTCM_Bit(23 - i) << i)
                        Next i
                        ' A frame takes (RTCM_LenDataMes + 2) words of 5 bytes each. Example:
                        ' RTCM_LenDataMes=4 needs 30 bytes, so with 25 bytes from PosInizio onward
                        ' those 25 are carried and re-read next call.
                        If ((RTCM_LenDataMes + 2) * 5) > (RTCM_CtMes - PosInizio) Then
                            'Esco e attendo altri bytes
                            RTCM_CtMes = RTCM_CtMes - PosInizio
                            RTCM_Cnt = RTCM_CtMes
                            ReDim RTCM_bb(RTCM_CtMes - 1)
                            Array.Copy(RTCM_Bytes, PosInizio, RTCM_bb, 0, RTCM_CtMes)
                            ' Rewinds the inversion flag so the carried header, read again from
                            ' byte 0 next call, decodes exactly as it did now.
                            RTCM_P30 = RTCM_P30start
                            DiffCorrection = True
                            Exit Function
                        End If

                        ' Type 3 gets its "Type" line from AnalisiDataRTCM2, and only when that
                        ' decode succeeds.
                        If RTCM_TypeM <> 3 Then RTCM_ListInfo.Add("Type    " + RTCM_TypeM.ToString)


                        ' Besides decoding type 3, this call advances RTCM_P30 through the data
                        ' words. The next header in the buffer depends on that.
                        AnalisiDataRTCM2(PosInizio, RTCM_TypeM)


                        ' Example: 47 bytes with RTCM_LenDataMes=5 make a 35-byte frame and leave
                        ' 12 bytes, which are parsed as the next frame. With RTCM_LenDataMes=6 the
                        ' frame is 40 bytes, and the 7 leftover bytes are carried.
                        If (((RTCM_LenDataMes + 2) * 5)) < RTCM_CtMes - PosInizio Then
                            'C e qualcosa da analizzare nel messaggio ancora
                            PosInizioPrec = PosInizio
                            ' EtaAggiornamento is reused here as the byte length of the frame just
                            ' parsed.
                            EtaAggiornamento = (RTCM_LenDataMes + 2) * 5
                            LenPiccoliNmes = RTCM_CtMes - PosInizio - EtaAggiornamento
                            'Rimuovo i byte analizzati nel blocco corrente
                            If LenPiccoliNmes < 10 Then
                                'Esco e attendo altri bytes
                                RTCM_CtMes = LenPiccoliNmes
                                RTCM_Cnt = RTCM_CtMes
                                ReDim RTCM_bb(RTCM_CtMes - 1)
                                Array.Copy(RTCM_Bytes, EtaAggiornamento + PosInizio, RTCM_bb, 0, RTCM_CtMes)
                                ' No rewind is needed here: RTCM_P30 already comes from the last
                                ' data word, which is what the carried frame's first word needs.
                                DiffCorrection = True
                                Exit Function
                            End If
                            ' The tail is copied through RTCM_bb into a fresh RTCM_Bytes, so the
                            ' next frame starts at index 0 and PosInizio can be reset.
                            ReDim RTCM_bb(LenPiccoliNmes - 1)
                            Array.Copy(RTCM_Bytes, EtaAggiornamento + PosInizio, RTCM_bb, 0, LenPiccoliNmes)
                            ReDim RTCM_Bytes(LenPiccoliNmes - 1)
                            Array.Copy(RTCM_bb, 0, RTCM_Bytes, 0, LenPiccoliNmes)
                            RTCM_CtMes = LenPiccoliNmes
                            PosInizio = 0
                        Else
                            ' The frame ended exactly at the buffer end, so nothing is carried.
                            RTCM_Cnt = 0
                            DiffCorrection = True
                            Exit Function
                        End If
                    Loop
                Catch ex As Exception
                    RTCM_Cnt = 0
                    DiffCorrection = False
                    Exit Function
                End Try

            Case 1
                ' Fewer than 6 bytes cannot hold the 3-byte header and the 3 bytes that follow it,
                ' so everything is carried and False is returned.
                If RTCM_CtMes < 6 Then
                    RTCM_Cnt = RTCM_CtMes
                    ReDim RTCM_bb(RTCM_CtMes - 1)
                    Array.Copy(RTCM_Bytes, 0, RTCM_bb, 0, RTCM_CtMes)
                    DiffCorrection = False
                    Exit Function
                End If
                If RTCM_InizioRTCM = False Then
                    'Search for beginning of RTCM
                    Try
                        PosInizio = -1
                        For i = 0 To RTCM_CtMes - 1
                            ' The first byte equal to 211 marks the frame start. Exceptions in
                            ' this search are swallowed and parsing goes on from PosInizio.
                            If RTCM_Bytes(i) = 211 Then
                                PosInizio = i
                                RTCM_InizioRTCM = True
                                Exit For
                            End If
                        Next i
                        'Se non trovo l'211 exit and wait
                        If PosInizio = -1 Then
                            DiffCorrection = False
                            Exit Function
                        End If
                        ' A start byte in the last five bytes is carried until its header is whole.
                        If RTCM_CtMes - PosInizio < 6 Then
                            RTCM_CtMes = RTCM_CtMes - PosInizio
                            RTCM_Cnt = RTCM_CtMes
                            ReDim RTCM_bb(RTCM_CtMes - 1)
                            Array.Copy(RTCM_Bytes, PosInizio, RTCM_bb, 0, RTCM_CtMes)
                            DiffCorrection = True
                            Exit Function
                        End If
                    Catch ex As Exception
                    End Try
                End If

                Try
                    Do
                        ' Loads the 3 header bytes into bits 0..23 most significant bit first,
                        ' using all eight bits of each byte and no inversion, unlike Legge5Byte.
                        ProgBit = 0
                        For i = 0 To 2
                            Addr = 0
                            For j = 0 To 7
                                RTCM_Bit(Addr + ProgBit) = ((RTCM_Bytes(PosInizio + i) >> ((7 - Addr) And 7)) And 1)
                                Addr = Addr + 1
                            Next j
                            ProgBit = ProgBit + 8
                        Next i

                        'Preamble
                        LenPiccoliNmes = 0
                        For i = 0 To 7
                            LenPiccoliNmes = LenPiccoliNmes Or (RTCM_Bit(7 - i) << i)
                        Next i

                        'Len
                        RTCM_LenDataMes = 0
                        ' The payload length is taken from bits 14..23, ten bits, so at most 1023.
                        ' Bits 8..13 are not read.
                        For i = 0 To 9
                            RTCM_LenDataMes = RTCM_LenDataMes Or (RTCM_Bit(23 - i) << i)
                        Next i

                        ' A whole frame is the 3 header bytes, the payload and 3 trailing bytes.
                        ' Example: a length of 19 needs 25 bytes from PosInizio onward.
                        If RTCM_LenDataMes + 3 + 1 + 2 > RTCM_CtMes - PosInizio Then
                            'Esco e attendo altri bytes
                            RTCM_CtMes = RTCM_CtMes - PosInizio
                            RTCM_Cnt = RTCM_CtMes
                            ReDim RTCM_bb(RTCM_CtMes - 1)
                            Array.Copy(RTCM_Bytes, PosInizio, RTCM_bb, 0, RTCM_CtMes)
                            DiffCorrection = True
                            Exit Function
                        End If

                        nPosBytes = PosInizio + 3
                        ProgBit = 0
                        For i = 0 To 2
                            Addr = 0
                            For j = 0 To 7
                                RTCM_Bit(Addr + ProgBit) = ((RTCM_Bytes(nPosBytes + i) >> ((7 - Addr) And 7)) And 1)
                                Addr = Addr + 1
                            Next j
                            ProgBit = ProgBit + 8
                        Next i

                        RTCM_TypeM = 0
                        For i = 0 To 11
                            ' The type is the first 12 payload bits. Example: payload bytes 0x3E,
                            ' 0xD0 begin 0011 1110 1101, which gives 1005.
                            RTCM_TypeM = RTCM_TypeM Or (RTCM_Bit(11 - i) << i)
                        Next i
                        RTCM_ListInfo.Add("Type    " + RTCM_TypeM.ToString)

                        If RTCM_TypeM = 1005 Or RTCM_TypeM = 1006 Then
                            ProgBit = 0
                            idBaseStation = 0
                            ' The station id is taken from bits 12..23 of the same three payload
                            ' bytes, twelve bits.
                            For i = 0 To 11
                                idBaseStation = idBaseStation Or (RTCM_Bit(23 - i) << i)
                            Next i
                            RTCM_NomeSt = idBaseStation.ToString

                            ' X is read from bytes PosInizio+7..+11, Y from +12..+16 and Z from
                            ' +17..+21. Each uses bits 2..39 of its 40-bit span, so the first two
                            ' bits are skipped.
                            nPosBytes = nPosBytes + 4
                            ProgBit = 0
                            For i = 0 To 4
                                Addr = 0
                                For j = 0 To 7
                                    RTCM_Bit(Addr + ProgBit) = ((RTCM_Bytes(nPosBytes + i) >> ((7 - Addr) And 7)) And 1)
                                    Addr = Addr + 1
                                Next j
                                ProgBit = ProgBit + 8
                            Next i
                            SumPrec = 0
                            ' With i=0, bit 39 becomes bit 0; with i=37, bit 2 becomes bit 37.
                            ' This gives a 38-bit unsigned value before sign extension.
                            For i = 0 To 37
                                Sum2Prec = RTCM_Bit(39 - i)
                                SumPrec = SumPrec Or (Sum2Prec << i)
                            Next i
                            ' X is a signed 38-bit field: shifting it to the top and back extends the sign.
                            SumPrec = (SumPrec << 26) >> 26

                            nPosBytes = nPosBytes + 5
                            ProgBit = 0
                            For i = 0 To 4
                                Addr = 0
                                For j = 0 To 7
                                    RTCM_Bit(Addr + ProgBit) = ((RTCM_Bytes(nPosBytes + i) >> ((7 - Addr) And 7)) And 1)
                                    Addr = Addr + 1
                                Next j
                                ProgBit = ProgBit + 8
                            Next i
                            Sum2Prec = 0
                            For i = 0 To 37
                                Sum3Prec = RTCM_Bit(39 - i)
                                Sum2Prec = Sum2Prec Or (Sum3Prec << i)
                            Next i
                            Sum2Prec = (Sum2Prec << 26) >> 26

                            nPosBytes = nPosBytes + 5
                            ProgBit = 0
                            For i = 0 To 4
                                Addr = 0
                                For j = 0 To 7
                                    RTCM_Bit(Addr + ProgBit) = ((RTCM_Bytes(nPosBytes + i) >> ((7 - Addr) And 7)) And 1)
                                    Addr = Addr + 1
                                Next j
                                ProgBit = ProgBit + 8
                            Next i
                            Sum3Prec = 0
                            For i = 0 To 37
                                BitPrec = RTCM_Bit(39 - i)
                                Sum3Prec = Sum3Prec Or (BitPrec << i)
                            Next i
                            Sum3Prec = (Sum3Prec << 26) >> 26

                            ' Scaled by 0.0001. Example: SumPrec=123456789 gives 12345.6789, and
                            ' all 38 bits set gives -1, which scales to -0.0001.
                            RTCM_Gx = SumPrec * 0.0001
                            RTCM_Gy = Sum2Prec * 0.0001
                            RTCM_Gz = Sum3Prec * 0.0001

                            RTCM_ListInfo.Add("Station " + RTCM_NomeSt)
                            RTCM_StExist = True
                        End If

                        'Next Msg
                        PosInizio = PosInizio + (RTCM_LenDataMes + 3 + 1 + 2)
                        ' PosInizio has moved past the whole frame (length + 6). Landing exactly
                        ' on the end means there is no carry.
                        If PosInizio = RTCM_CtMes Then
                            'Fine msg
                            RTCM_Cnt = 0
                            DiffCorrection = True
                            Exit Function
                        End If
                        ' Fewer than 6 remaining bytes are carried. Six or more that still fall
                        ' short of a full frame loop back and are carried by the length check
                        ' above.
                        If (RTCM_CtMes - PosInizio) < 6 Then
                            'Aspetto altri caratteri
                            RTCM_CtMes = RTCM_CtMes - PosInizio
                            RTCM_Cnt = RTCM_CtMes
                            ReDim RTCM_bb(RTCM_CtMes - 1)
                            Array.Copy(RTCM_Bytes, PosInizio, RTCM_bb, 0, RTCM_CtMes)
                            DiffCorrection = True
                            Exit Function
                        End If
                    Loop
                Catch ex As Exception
                    RTCM_Cnt = 0
                    DiffCorrection = False
                    Exit Function
                End Try

            Case 2

                ' Fewer than 6 bytes cannot hold the six header bytes read below, so everything is
                ' carried and False is returned.
                If RTCM_CtMes < 6 Then
                    RTCM_Cnt = RTCM_CtMes
                    ReDim RTCM_bb(RTCM_CtMes - 1)
                    Array.Copy(RTCM_Bytes, 0, RTCM_bb, 0, RTCM_CtMes)
                    DiffCorrection = False
                    Exit Function
                End If
                If RTCM_InizioRTCM = False Then
                    'Search for beginning of RTCM
                    Try
                        PosInizio = -1
                        For i = 0 To RTCM_CtMes - 1
                            ' The first byte equal to 2 marks the frame start. As in case 1,
                            ' exceptions in this search are swallowed.
                            If RTCM_Bytes(i) = 2 Then
                                PosInizio = i
                                RTCM_InizioRTCM = True
                                Exit For
                            End If
                        Next i
                        'Se non trovo lo 02 exit and wait
                        If PosInizio = -1 Then
                            DiffCorrection = False
                            Exit Function
                        End If
                        ' A start byte in the last five bytes is carried until its header is whole.
                        If RTCM_CtMes - PosInizio < 6 Then
                            RTCM_CtMes = RTCM_CtMes - PosInizio
                            RTCM_Cnt = RTCM_CtMes
                            ReDim RTCM_bb(RTCM_CtMes - 1)
                            Array.Copy(RTCM_Bytes, PosInizio, RTCM_bb, 0, RTCM_CtMes)
                            DiffCorrection = True
                            Exit Function
                        End If
                    Catch ex As Exception
                    End Try
                End If
                ' On any exception the call returns False and clears the carry.
                Try
                    Do
                        ' Byte 3 of the header is the payload length. A frame is 4 header bytes,
                        ' the payload and 2 more bytes. Example: a length of 20 needs 26 bytes.
                        b = RTCM_Bytes(PosInizio)
                        SatHeal = RTCM_Bytes(PosInizio + 1)
                        IOD = RTCM_Bytes(PosInizio + 2)
                        RTCM_LenDataMes = RTCM_Bytes(PosInizio + 3)
                        If (RTCM_LenDataMes + 4 + 2) > (RTCM_CtMes - PosInizio) Then
                            'Esco e attendo altri bytes
                            RTCM_CtMes = RTCM_CtMes - PosInizio
                            RTCM_Cnt = RTCM_CtMes
                            ReDim RTCM_bb(RTCM_CtMes - 1)
                            Array.Copy(RTCM_Bytes, PosInizio, RTCM_bb, 0, RTCM_CtMes)
                            DiffCorrection = True
                            Exit Function
                        End If
                        ParitySum = RTCM_Bytes(PosInizio + 4)
                        ParityCheck30 = RTCM_Bytes(PosInizio + 5)
                        ' Bytes 4 and 5 are loaded into bits 0..15, most significant first.
                        For qq = 0 To 7
                            RTCM_Bit(qq) = (ParitySum >> ((7 - qq) And 7)) And 1
                        Next qq
                        For qq = 0 To 7
                            RTCM_Bit(qq + 8) = (ParityCheck30 >> ((7 - qq) And 7)) And 1
                        Next qq

                        'TypeM
                        TypeM = 0
                        ' TypeM comes from bits 2..7, the low six bits of byte 4. The value
                        ' reported and tested below is RTCM_TypeM: bits 8..10, the top three bits
                        ' of byte 5. Example: byte 5 = 0x20 gives 1, and 0x40 gives 2.
                        For i = 0 To 5
                            TypeM = TypeM Or (RTCM_Bit(7 - i) << i)
                        Next i
                        'SatHealth
                        RTCM_TypeM = 0
                        For i = 0 To 2
                            RTCM_TypeM = RTCM_TypeM Or (RTCM_Bit(10 - i) << i)
                        Next i
                        RTCM_ListInfo.Add("Type    " + RTCM_TypeM.ToString)

                        If RTCM_TypeM = 1 Then
                            'B=0001 Pseudo Range + RR Corrections
                            '5 Byte Used equivalent to 40 bits length = 8 bit N.Sat + (12 bit Modified z count 0.6 sec Unit) + (5 bit seq_Number + 5 bit Number of Word in Msg + 1 bit GNSS Scale Factor + 2 bit GNSS Delta PR Scale Factor + 3 bit reserve +  3 bit GNSS UDRE )  (+ 4 for each Corrected Satellite) @ End 24 bit GNSS Station Health Indicator
                            SumPrec = 0
                            ' X comes from bytes PosInizio+10..+15, Y from +16..+21 and Z from
                            ' +22..+27. A read beyond the end of RTCM_Bytes raises into the Catch.
                            nPosBytes = PosInizio + 9
                            ProgBit = 0
                            For j = 0 To 5
                                nPosBytes = nPosBytes + 1
                                b = RTCM_Bytes(nPosBytes)
                                For qq = 0 To 7
                                    RTCM_Bit(qq + ProgBit) = (b >> ((7 - qq) And 7)) And 1
                                Next qq
                                ProgBit = ProgBit + 8
                            Next j
                            'Puts together the number from the low order part of bufr.
                            Sum2Prec = 0
                            ' Takes the first 34 of the 48 bits as an unsigned value; bit 33
                            ' becomes bit 0. Example: only bit 33 set gives 1, so RTCM_Gx=0.001.
                            For i = 0 To 33
                                Sum3Prec = RTCM_Bit(33 - i)
                                Sum2Prec = Sum2Prec Or (Sum3Prec << i)
                            Next i
                            RTCM_Gx = Sum2Prec * 0.001

                            SumPrec = 0
                            ProgBit = 0
                            For j = 0 To 5
                                nPosBytes = nPosBytes + 1
                                b = RTCM_Bytes(nPosBytes)
                                For qq = 0 To 7
                                    RTCM_Bit(qq + ProgBit) = (b >> ((7 - qq) And 7)) And 1
                                Next qq
                                ProgBit = ProgBit + 8
                            Next j
                            'Puts together the number from the low order part of bufr.
                            Sum2Prec = 0
                            For i = 0 To 33
                                Sum3Prec = RTCM_Bit(33 - i)
                                Sum2Prec = Sum2Prec Or (Sum3Prec << i)
                            Next i
                            RTCM_Gy = Sum2Prec * 0.001

                            SumPrec = 0
                            ProgBit = 0
                            For j = 0 To 5
                                nPosBytes = nPosBytes + 1
                                b = RTCM_Bytes(nPosBytes)
                                For qq = 0 To 7
                                    RTCM_Bit(qq + ProgBit) = (b >> ((7 - qq) And 7)) And 1
                                Next qq
                                ProgBit = ProgBit + 8
                            Next j
                            'Puts together the number from the low order part of bufr.
                            Sum2Prec = 0
                            For i = 0 To 33
                                Sum3Prec = RTCM_Bit(33 - i)
                                Sum2Prec = Sum2Prec Or (Sum3Prec << i)
                            Next i
                            RTCM_Gz = Sum2Prec * 0.001
                        End If
                        If RTCM_TypeM = 2 Then
                            'B=0010 Station ID + C/No + Pseudo Range stat
                            Ctr = 0
                            ' The name is read from the eight bytes PosInizio+11..+18, after the
                            ' byte at +10 has been read into b.
                            nPosBytes = PosInizio + 10
                            b = RTCM_Bytes(nPosBytes)
                            RTCM_NomeSt = ""
                            For qq = 1 To 8
                                nPosBytes = nPosBytes + 1
                                Dim d As Byte
                                d = RTCM_Bytes(nPosBytes)
                                ' Spaces are turned into zero, so both spaces and zeros are
                                ' dropped, including inside the name. Example: "AB CD" becomes
                                ' "ABCD".
                                If d = 32 Then d = 0
                                If d <> 0 Then RTCM_NomeSt = RTCM_NomeSt + Chr(d)
                                'Le opzioni a seguire saranno saltate
                            Next qq
                            RTCM_StExist = True

                            RTCM_ListInfo.Add("Station " + RTCM_NomeSt)
                        End If

                        'Next Msg
                        PosInizio = PosInizio + (4 + RTCM_LenDataMes + 2)
                        ' PosInizio has moved past the frame (4 + length + 2). Landing exactly on
                        ' the end means there is no carry.
                        If PosInizio = RTCM_CtMes Then
                            'Fine msg
                            RTCM_Cnt = 0
                            DiffCorrection = True
                            Exit Function
                        End If
                        ' Fewer than 6 remaining bytes cannot hold the next header, so they are
                        ' carried to the next call.
                        If (RTCM_CtMes - PosInizio) < 6 Then
                            'Aspetto altri caratteri
                            RTCM_CtMes = RTCM_CtMes - PosInizio
                            RTCM_Cnt = RTCM_CtMes
                            ReDim RTCM_bb(RTCM_CtMes - 1)
                            Array.Copy(RTCM_Bytes, PosInizio, RTCM_bb, 0, RTCM_CtMes)
                            DiffCorrection = True
                            Exit Function
                        End If

                    Loop
                Catch ex As Exception
                    ' RTCM_InizioRTCM stays True, so the next call treats its first byte as a
                    ' frame start.
                    RTCM_Cnt = 0
                End Try
        End Select

    End Function
End Class
