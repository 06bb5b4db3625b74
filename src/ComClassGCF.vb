' Reads files made of 1024-byte blocks and exposes the readers through COM. Each block carries two
' base-36 identifiers, a time stored as a day count and seconds, a sample-rate code and
' difference-encoded samples. ReadGCF walks the blocks in order and decodes each header with the
' byte-swap and base-36 helpers. It keeps the blocks that fall inside a requested time window and
' rebuilds their samples as a running sum in one integer array, inserting placeholder values
' wherever consecutive blocks leave a time gap. TimeInSeconds and SecsToDate convert between
' calendar fields and an internal seconds count, and SecsToDate calls DTE to turn a day of year
' into month and day.
Imports System.IO

''' <summary>
''' The ComClass attribute makes the public members callable from COM clients under these three
''' GUIDs, so the GUID values must stay fixed once clients depend on them.
''' </summary>
<ComClass(ComClassGCF.ClassId, ComClassGCF.InterfaceId, ComClassGCF.EventsId)> _
Public Class ComClassGCF

#Region "COM GUIDs"
    Public Const ClassId As String = "fa21bfc5-8f54-4306-acb6-cd6e315ebe4d"
    Public Const InterfaceId As String = "0a4a25d7-0e03-4fb3-b5cd-14589f55ad70"
    Public Const EventsId As String = "c8923083-f7dd-4b68-9272-af6d71584f51"
#End Region

    ''' <summary>
    ''' COM clients can only create the class through a public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub ReadGCF(ByVal inFile As String, ByRef StartDateCode As String, ByRef DOY As Integer, _
           ByRef SPS As Single, ByRef system_id As String, ByRef stream_id As String, _
           ByRef dmyDat() As Int32, ByVal bDateIN As Date, ByVal DurationSEC As Int32, _
           ByRef stnArray() As String, ByRef stnNotFound As Boolean, ByVal useStnList As Boolean, _
           ByVal InfONLY As Boolean, ByRef hata As Boolean, Optional ByRef GapSMP As Integer = -1)

        ' swapBytes holds one byte at a time so the 16-bit header fields can be assembled in
        ' big-endian order by hand.
        Dim swapBytes(0 To 2) As Byte, docDate As Date
        ' The stream is opened before On Error is set, so a missing or locked file raises to the
        ' caller instead of setting hata.
        Dim fs As New FileStream(inFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim r As New BinaryReader(fs)
        Dim gcfDate As Date, i As Long, j As Long, MN As Integer, DY As Integer, HR As Integer, MI As Integer, SC As Single, YR As Integer, L1 As Integer, a As Integer, N32 As Integer, N8 As SByte, N16 As Short, D32 As Integer, FSMP As Integer, ijk2 As Long, flen As Long
        Dim Time1 As Double, DTSMP As Double, numRecords As Integer, Gap As Integer
        Dim dmyStr As String, sid As String

        hata = False
        stnNotFound = True
        ' From here any runtime error jumps to oops, which closes the file and returns with hata
        ' True and dmyDat unchanged.
        On Error GoTo oops         'error value return

        ' Scratch buffer for up to 50,000,001 samples; it is trimmed to sampleCount entries at the
        ' end.
        Dim datBuf(0 To 50000000) As Integer

        sid = ""
        dmyStr = ""
        ' GapSMP is reset to 0 whatever the caller passed, so the -1 default only lets the
        ' argument be omitted.
        GapSMP = 0
        Dim packs As Long = 0
        Dim segCount As Integer = 0, blkCount As Integer = 0
        Dim ijk As Long, fpts As Integer, gapsec As Integer, daySeconds As Integer, fpts2 As Integer, numSMP As Integer
        Dim sampleCount As Integer = 0

        flen = FileLen(inFile)
        ' Without a station list the file counts as matching from the start.
        If Not useStnList Then stnNotFound = False

        ' Steps through whole 1024-byte blocks only, so a trailing partial block is never read and
        ' a file shorter than 1024 bytes yields no samples.
        For ijk = 0 To flen - 1024 Step 1024

            fs.Seek(ijk, SeekOrigin.Begin)
            Dim system_idC As UInt32 = r.ReadUInt32
            Dim stream_idC As Int32 = r.ReadInt32
            ' Each id becomes text by reading its four bytes in big-endian order and writing the
            ' magnitude in base 36.
            system_id = get_36_stringU(system_idC)
            stream_id = get_36_string(stream_idC)

            ' The station test runs on the first block only. A name matches if it occurs, ignoring
            ' case, in the first four characters of stream_id or anywhere in system_id. With no
            ' match the scan stops and no samples are read.
            If ijk = 0 And useStnList = True Then
                For i = 0 To UBound(stnArray)
                    If InStr(Left(UCase$(stream_id), 4), UCase$(stnArray(i))) > 0 Or InStr(UCase$(system_id), UCase$(stnArray(i))) > 0 Then stnNotFound = False
                Next i
                If stnNotFound = True Then Exit For
            End If

            fs.Seek(ijk + 8, SeekOrigin.Begin)
            swapBytes(0) = r.ReadByte()
            fs.Seek(ijk + 9, SeekOrigin.Begin)
            swapBytes(1) = r.ReadByte()
            ' Bytes 8 and 9 form a big-endian 16-bit value whose upper 15 bits are the day count
            ' and whose lowest bit is the top bit of the seconds field.
            fpts = swapBytes(0) * 256 + swapBytes(1)

            fpts2 = fpts
            ' Assigning to an Integer rounds, and subtracting 0.1 makes every value round down, so
            ' fpts becomes fpts2 \ 2: 7 gives 3.4 and then 3, while 8 gives 3.9 and then 4.
            fpts = fpts / 2 - 0.1

            fs.Seek(ijk + 10, SeekOrigin.Begin)
            swapBytes(0) = r.ReadByte()
            fs.Seek(ijk + 11, SeekOrigin.Begin)
            swapBytes(1) = r.ReadByte()
            daySeconds = swapBytes(0) * 256 + swapBytes(1)


            ' a is the low bit that is left over, for example 7 - 3*2 = 1. It adds 65536, so the
            ' seconds of day can pass 65535: bytes 0x00 0x10 then give 65552.
            a = fpts2 - fpts * 2
            If a = 1 Then
                daySeconds = daySeconds + 65536
            End If

            ' Time1 starts at the format's epoch in the internal seconds count, then the days and
            ' seconds are added and SecsToDate turns the result back into calendar fields.
            TimeInSeconds(1989, 11, 17, 0, 0, 0, Time1)

            Time1 = Time1 + fpts * 24 * 3600.0 + daySeconds
            SecsToDate(Time1, YR, DOY, MN, DY, HR, MI, SC)
            docDate = YR & "." & MN & "." & DY & " " & HR & ":" & MI & ":" & Format(SC, "00")

            'validate date here
            If docDate <= gcfDate Then GoTo nextOne

            ' In info-only mode the first block supplies the rate and start time, and the scan
            ' ends without collecting samples.
            If ijk = 0 And InfONLY = True Then
                fs.Seek(ijk + 13, SeekOrigin.Begin)
                swapBytes(0) = r.ReadByte()
                SPS = swapBytes(0)
                ' Rate codes map to samples per second, and an unlisted code keeps its raw byte
                ' value as the rate.
                Select Case SPS
                    Case 171
                        SPS = 400
                    Case 174
                        SPS = 500
                    Case 176
                        SPS = 1000
                    Case 179
                        SPS = 2000
                    Case 181
                        SPS = 4000
                    Case 157
                        SPS = 0.1
                    Case 161
                        SPS = 0.125
                    Case 162
                        SPS = 0.2
                    Case 164
                        SPS = 0.25
                    Case 167
                        SPS = 0.5
                End Select
                StartDateCode = YR & Format(MN, "00") & Format(DY, "00") & Format(HR, "00") & Format(MI, "00") & Format(SC, "00.000")
                Exit For

            End If

            ' A block is kept when it starts no more than 3 seconds before bDateIN and less than
            ' DurationSEC seconds after it. Earlier blocks are passed over, and the first block
            ' beyond the window ends the scan.
            If (docDate >= DateAdd(DateInterval.Second, -3, bDateIN)) = True Then
                If DateDiff(DateInterval.Second, bDateIN, docDate) < DurationSEC Then
                    fs.Seek(ijk + 13, SeekOrigin.Begin)
                    swapBytes(0) = r.ReadByte()
                    SPS = swapBytes(0)
                    ' A zero rate code skips the block, which also keeps numSMP / SPS below from
                    ' dividing by zero.
                    If SPS = 0 Then GoTo nextOne
                    Select Case SPS
                        Case 171
                            SPS = 400
                        Case 174
                            SPS = 500
                        Case 176
                            SPS = 1000
                        Case 179
                            SPS = 2000
                        Case 181
                            SPS = 4000
                        Case 157
                            SPS = 0.1
                        Case 161
                            SPS = 0.125
                        Case 162
                            SPS = 0.2
                        Case 164
                            SPS = 0.25
                        Case 167
                            SPS = 0.5
                    End Select

                    fs.Seek(ijk + 14, SeekOrigin.Begin)
                    swapBytes(0) = r.ReadByte()
                    N32 = swapBytes(0)
                    'Get the packet usable length
                    fs.Seek(ijk + 15, SeekOrigin.Begin)
                    swapBytes(0) = r.ReadByte()


                    numRecords = swapBytes(0)
                    ' N32 is the number of samples per 4-byte record. For example, N32 = 2 and
                    ' numRecords = 250 give 500 samples. N32 values
                    ' other than 1, 2 or 4 store only FSMP.
                    numSMP = N32 * numRecords
                    ' Time1 is recomputed from the rounded calendar fields so that it uses the
                    ' same scale as DTSMP.
                    Call TimeInSeconds(YR, MN, DY, HR, MI, SC, Time1)

                    ' A change of both ids after the first block starts a new segment, and
                    ' resetting packs makes the start time be taken again.
                    If ijk > 0 And sid <> system_id And dmyStr <> stream_id Then
                        segCount = segCount + 1
                        blkCount = 0
                        packs = 0
                    End If

                    ' The first block of a segment sets StartDateCode to the year, then month,
                    ' day, hour and minute as two digits each, then seconds with three decimals.
                    ' It also records the ids for the change test.
                    If packs = 0 Then
                        StartDateCode = YR & Format(MN, "00") & Format(DY, "00") & Format(HR, "00") & Format(MI, "00") & Format(SC, "00.000")
                        If sampleCount > 0 Then
                            gapsec = sampleCount
                            StartDateCode = YR & Format(MN, "00") & Format(DY, "00") & Format(HR, "00") & Format(MI, "00") & Format(SC, "00.000")
                        End If
                        sid = system_id
                        dmyStr = stream_id
                    End If

                    packs = packs + 1

                    blkCount = blkCount + 1
                    ' DTSMP is the time at which the previous block's samples ran out, and a later
                    ' start pads with -2147483647 once for each missing sample. At 1000 samples
                    ' per second, a 1000-sample block starting at T gives DTSMP = T + 1, so a
                    ' block starting at T + 2 adds 1000 placeholders. An earlier start gives a
                    ' negative Gap, which adds nothing but lowers GapSMP.
                    If sampleCount > 0 And Time1 <> DTSMP Then
                        Gap = CInt(SPS * (Time1 - DTSMP))
                        GapSMP = GapSMP + Gap
                        For j = 1 To Gap
                            datBuf(sampleCount) = -2147483647
                            sampleCount = sampleCount + 1
                        Next j
                    End If
                    ' Bytes 16 to 19 hold the first sample as a full big-endian 32-bit value.
                    fs.Seek(ijk + 16, SeekOrigin.Begin)
                    FSMP = r.ReadInt32()
                    FSMP = swapArrayReverse32(FSMP)

                    ' L1 is the 32-bit value directly after the numRecords data records.
                    fs.Seek(ijk + numRecords * 4 + 20, SeekOrigin.Begin)
                    L1 = r.ReadInt32()
                    L1 = swapArrayReverse32(L1) 'springs back in 32 bit reversed order

                    datBuf(sampleCount) = FSMP
                    sampleCount = sampleCount + 1

                    ' Expected start of the next block, used by the gap test on the next pass.
                    DTSMP = Time1 + numSMP / SPS

                    ' Each later sample is the previous one plus a signed difference that is 4, 2
                    ' or 1 bytes wide for N32 of 1, 2 or 4. Reading starts one difference past
                    ' offset 20 and takes numSMP - 1 differences, so together with FSMP the block
                    ' adds numSMP samples. For example FSMP = 100 with differences 3 and -1 gives
                    ' 100, 103, 102.
                    Select Case N32
                        Case 1
                            For ijk2 = ijk + 24 To ijk + 24 + (numSMP - 2) * 4 Step 4

                                fs.Seek(ijk2, SeekOrigin.Begin)
                                D32 = r.ReadInt32()
                                D32 = swapArrayReverse32(D32)
                                datBuf(sampleCount) = datBuf(sampleCount - 1) + D32
                                sampleCount = sampleCount + 1
                            Next ijk2
                        Case 2
                            For ijk2 = ijk + 22 To ijk + 22 + (numSMP - 2) * 2 Step 2

                                fs.Seek(ijk2, SeekOrigin.Begin)
                                N16 = r.ReadInt16()
                                N16 = swapArrayReverse16(N16)
                                datBuf(sampleCount) = datBuf(sampleCount - 1) + N16
                                sampleCount = sampleCount + 1
                            Next ijk2
                        Case 4
                            For ijk2 = ijk + 21 To ijk + 21 + (numSMP - 2) Step 1
                                fs.Seek(ijk2, SeekOrigin.Begin)
                                N8 = r.ReadSByte()

                                datBuf(sampleCount) = datBuf(sampleCount - 1) + N8
                                sampleCount = sampleCount + 1
                            Next ijk2
                    End Select
                    ' Records this block's time so that repeated or older blocks later in the file
                    ' are skipped.
                    gcfDate = docDate
                Else
                    Exit For
                End If
            End If
nextOne:
        Next ijk
        r.Close()
        fs.Close()

        ' Trims the buffer to the samples collected, and with none collected the bounds 0 to -1
        ' give an empty array.
        ReDim Preserve datBuf(0 To sampleCount - 1)
        dmyDat = datBuf
        ' Adds the shortfall between the samples expected for DurationSEC at the last rate and
        ' those collected, placeholders included. For example, 60 seconds at 1000 per second with
        ' 59000 collected and 500 already counted gives 1500.
        If GapSMP <> -1 Then
            GapSMP = GapSMP + DurationSEC * SPS - sampleCount
        End If

        sampleCount = sampleCount - 1
        Exit Sub

oops:
        r.Close()
        fs.Close()

        hata = True 'Return error value.
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads only the first block's ids and rate code. A read failure closes the file and
    ''' reaches the caller.
    ''' </summary>
    Public Sub ReadGCFsysinfo(ByVal inFile As String, ByRef system_id As String, _
        ByRef stream_id As String, ByRef SPS As Single)

        Dim swapBytes(0 To 2) As Byte
        Dim fs As New FileStream(inFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim r As New BinaryReader(fs)

        Try
            fs.Seek(0, SeekOrigin.Begin)
            Dim system_idC As UInt32 = r.ReadUInt32
            Dim stream_idC As Int32 = r.ReadInt32
            system_id = get_36_stringU(system_idC)
            stream_id = get_36_string(stream_idC)
            ' Offset 13 holds the same rate code that ReadGCF maps, and an unlisted code is
            ' returned as its raw byte value.
            fs.Seek(13, SeekOrigin.Begin)
            swapBytes(0) = r.ReadByte()
            SPS = swapBytes(0)
            Select Case SPS
                Case 171
                    SPS = 400
                Case 174
                    SPS = 500
                Case 176
                    SPS = 1000
                Case 179
                    SPS = 2000
                Case 181
                    SPS = 4000
                Case 157
                    SPS = 0.1
                Case 161
                    SPS = 0.125
                Case 162
                    SPS = 0.2
                Case 164
                    SPS = 0.25
                Case 167
                    SPS = 0.5
            End Select
        Finally
            r.Close()
            fs.Close()
        End Try
    End Sub

    Private Function get_36_string(ByVal inVal As Int32)

        Dim base10val As Int32
        Dim Idstr As String

        Idstr = ""
        base10val = Swap4_one(inVal)
        Idstr = base36encode(base10val)
        Return Idstr

    End Function

    ''' <summary>
    ''' Works like get_36_string, but goes through Swap4_oneU.
    ''' </summary>
    Private Function get_36_stringU(ByVal inVal As UInt32)
        Dim base10val As Int32
        Dim Idstr As String
        Idstr = ""
        base10val = Swap4_oneU(inVal)
        Idstr = base36encode(base10val)
        Return Idstr
    End Function

    ''' <summary>
    ''' Reverses the bytes so the first byte read becomes the most significant, which on a
    ''' little-endian host gives the big-endian reading of the four file bytes. A leading byte above
    ''' 128 is first replaced by 1. A leading byte of exactly 128 takes the negative branch and
    ''' gives minus the lower 24 bits.
    ''' </summary>
    Private Function Swap4_oneU(ByVal inVal As UInt32) As Int32
        'Swap Byte Order 4 in 1
        Dim bArr() As Byte
        bArr = BitConverter.GetBytes(inVal)
        Array.Reverse(bArr)
        'for unsigned 32, just compute for negative or not
        If bArr(3) > 128 Then bArr(3) = 1

        If bArr(3) > 127 Then
            Swap4_oneU = -1 * (CLng(bArr(0)) + CLng(bArr(1)) * 256 + CLng(bArr(2)) * 65536 + (CLng(bArr(3)) - 128) * 16777216)
        Else
            Swap4_oneU = CLng(bArr(0)) + CLng(bArr(1)) * 256 + CLng(bArr(2)) * 65536 + CLng(bArr(3)) * 16777216
        End If

    End Function

    ''' <summary>
    ''' Gives the same big-endian reading, but a leading byte of 128 or more produces sign and
    ''' magnitude, not two's complement: bytes 80 00 00 05 yield -5.
    ''' </summary>
    Private Function Swap4_one(ByVal inVal As Int32) As Int32
        'Swap Byte Order 4 in 1
        Dim bArr() As Byte
        bArr = BitConverter.GetBytes(inVal)
        Array.Reverse(bArr)
        If bArr(3) > 127 Then
            Swap4_one = -1 * (CLng(bArr(0)) + CLng(bArr(1)) * 256 + CLng(bArr(2)) * 65536 + (CLng(bArr(3)) - 128) * 16777216)
        Else
            Swap4_one = CLng(bArr(0)) + CLng(bArr(1)) * 256 + CLng(bArr(2)) * 65536 + CLng(bArr(3)) * 16777216
        End If

    End Function

    ''' <summary>
    ''' File bytes 01 00, read as 1 on a little-endian host, come back as 256.
    ''' </summary>
    Private Function swapArrayReverse16(ByVal value As Short) As Short
        'SHORT swap
        Dim swapBytes() As Byte
        Dim value2 As Short

        swapBytes = BitConverter.GetBytes(value)
        Array.Reverse(swapBytes)
        value2 = BitConverter.ToInt16(swapBytes, 0)
        Return value2
    End Function

    ''' <summary>
    ''' File bytes 00 00 01 00, read as 65536, come back as 256.
    ''' </summary>
    Private Function swapArrayReverse32(ByVal value As Int32) As Int32
        'Long Int swap
        Dim swapBytes() As Byte
        Dim value2 As Int32

        swapBytes = BitConverter.GetBytes(value)
        Array.Reverse(swapBytes)
        value2 = BitConverter.ToInt32(swapBytes, 0)
        Return value2
    End Function

    ''' <summary>
    ''' Writes the magnitude with digits 0-9 then A-Z, most significant first, by recursing on the
    ''' quotient. For example 1000 is 27*36 + 28, which gives "RS".
    ''' </summary>
    Private Function base36encode(ByVal inputNumber As Int32) As String
        'A negative number should have an absolute value
        'in order to proceed with conversion
        Dim basechars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim lstChars() As Char = basechars.ToCharArray()
        inputNumber = Math.Abs(inputNumber)
        If (inputNumber < 36) Then
            Return lstChars(inputNumber).ToString
        Else
            Return base36encode(Int(inputNumber / 36)) & lstChars(inputNumber Mod 36).ToString
        End If
    End Function

    ''' <summary>
    ''' Sums whole days in the earlier years, counted from the year minus 1900 with every fourth
    ''' year except year 0 taken as 366 days, then adds day of year, hours, minutes and seconds. For
    ''' 1989 that is 89 earlier years, 22 of them leap, so 22*366 + 67*365 days. The day of year is
    ''' 1-based, so the first of January adds a full day.
    ''' </summary>
    Private Sub TimeInSeconds(ByRef YearX As Integer, ByRef MTH As Integer, ByRef DayX As Integer, _
        ByRef HR As Integer, ByRef MinX As Long, ByRef SECS As Single, ByRef MSECS As Double)
        'Compute time in Seconds...
        Dim YR1 As Integer, LEAP As Integer, DOYdmy As Integer
        Dim YearY As Integer
        YearY = YearX
        ' Years below 1900 are taken as already counted from 1900.
        If YearX >= 1900 Then YearY = YearX - 1900

        LEAP = 0
        If YearY Mod 4 = 0 Then LEAP = 1
        YR1 = Int(YearY / 4) - LEAP
        MSECS = YR1 * 366 + (YearY - YR1) * 365
        MSECS = MSECS * 60 * 60 * 24

        If MTH = 1 Then DOYdmy = DayX
        If MTH = 2 Then DOYdmy = DayX + 31
        ' The leap day is added only from March on.
        If MTH = 3 Then DOYdmy = DayX + LEAP + 31 + 28
        If MTH = 4 Then DOYdmy = DayX + LEAP + 31 + 28 + 31
        If MTH = 5 Then DOYdmy = DayX + LEAP + 31 + 28 + 31 + 30
        If MTH = 6 Then DOYdmy = DayX + LEAP + 31 + 28 + 31 + 30 + 31
        If MTH = 7 Then DOYdmy = DayX + LEAP + 31 + 28 + 31 + 30 + 31 + 30
        If MTH = 8 Then DOYdmy = DayX + LEAP + 31 + 28 + 31 + 30 + 31 + 30 + 31
        If MTH = 9 Then DOYdmy = DayX + LEAP + 31 + 28 + 31 + 30 + 31 + 30 + 31 + 31
        If MTH = 10 Then DOYdmy = DayX + LEAP + 31 + 28 + 31 + 30 + 31 + 30 + 31 + 31 + 30
        If MTH = 11 Then DOYdmy = DayX + LEAP + 31 + 28 + 31 + 30 + 31 + 30 + 31 + 31 + 30 + 31
        If MTH = 12 Then DOYdmy = DayX + LEAP + 31 + 28 + 31 + 30 + 31 + 30 + 31 + 31 + 30 + 31 + 30

        MSECS = MSECS + DOYdmy * 86400 + HR * 3600 + MinX * 60 + SECS

    End Sub

    ''' <summary>
    ''' Reverses TimeInSeconds by subtraction. It removes whole years, every fourth one as 366 days,
    ''' until the next would overshoot, then removes whole days, hours and minutes, and the rest
    ''' becomes SEC. dmYR keeps the leap flag of the last whole year removed, and when set it adds
    ''' one to the day of year. A day index of 0 moves back to the last day of the previous year.
    ''' </summary>
    Private Sub SecsToDate(ByRef MSECS As Double, ByRef YR As Integer, ByRef DOY As Integer, _
        ByRef MTH As Integer, ByRef DayX As Integer, ByRef HR As Integer, ByRef MinX As Integer, ByRef SEC As Single)
        'COMPUTE Hours Minutes, Seconds and Fraction of Seconds...

        Dim SEC86400 As Double, SEC365 As Double, LEAP As Single
        Dim i As Integer, TOT As Double, dmYR As Integer
        SEC86400 = 60 * 60 * 24 '86400
        SEC365 = 365 * SEC86400

        LEAP = 0
        TOT = 0
        For i = 1 To 200
            LEAP = 0
            If i Mod 4 = 0 Then LEAP = 1
            TOT = TOT + SEC365 + LEAP * SEC86400
            If TOT > MSECS Then Exit For
            dmYR = LEAP
        Next i

        YR = i - 1
        YR = YR + 1900

        ' TOT becomes the seconds elapsed within the year that was found.
        TOT = MSECS - (TOT - SEC365 - LEAP * SEC86400)

        For i = 1 To 366
            TOT = TOT - SEC86400
            If TOT < 0 Then Exit For
        Next i
        i = i - 1
        If dmYR > 0 Then i = i + 1
        If i = 0 Then
            YR = YR - 1
            i = 365
            If YR Mod 4 = 0 Then i = 366
        End If
        DOY = i
        DTE(i, DayX, MTH, YR)

        ' Undoes the last day subtraction so that TOT holds the seconds within the day.
        TOT = TOT + SEC86400

        For i = 1 To 24
            TOT = TOT - 3600
            If TOT < 0 Then Exit For
        Next i
        HR = i - 1

        TOT = TOT + 3600

        For i = 1 To 60
            TOT = TOT - 60
            If TOT < 0 Then Exit For
        Next i
        MinX = i - 1
        SEC = TOT + 60

    End Sub

    ''' <summary>
    ''' Finds the first month whose running day total reaches DOY, and the day is what remains after
    ''' the earlier months. DOY 45 in a non-leap year reaches a total of 59 after February, so kk =
    ''' -14, which gives month 2, day 14. A DOY beyond the year's total leaves MON and DayX
    ''' unchanged.
    ''' </summary>
    Private Sub DTE(ByRef DOY As Integer, ByRef DayX As Integer, ByRef MON As Integer, ByRef YR As Integer)
        'Compute day of Month...
        Dim ND(0 To 12) As Integer, i As Integer, TOT As Integer, kk As Integer

        For i = 1 To 7 Step 2
            ND(i) = 31
        Next i

        For i = 8 To 12 Step 2
            ND(i) = 31
        Next i

        ND(2) = 28
        ND(4) = 30
        ND(6) = 30
        ND(9) = 30
        ND(11) = 30

        ' Every year divisible by 4 gets a 29-day February.
        If YR Mod 4 = 0 Then
            ND(2) = 29
        End If

        TOT = 0
        For i = 1 To 12
            TOT = TOT + ND(i)
            kk = DOY - TOT
            If kk <= 0 Then
                MON = i
                DayX = kk + ND(i)
                Exit For
            End If
        Next i
    End Sub


End Class
