Imports System.IO
Imports Xunit

''' <summary>
''' Each test builds its input file with GcfBlockWriter, reads it back through ComClassGCF and
''' checks the values that come back through the ByRef arguments.
''' </summary>
Public Class ComClassGCFTests
    ''' <summary>
    ''' This is day 61 of 2020 (31 days of January plus the 29 days of the leap February, plus one),
    ''' which several tests assert as DOY.
    ''' </summary>
    Private Const T0 As Date = #3/1/2020 12:34:56 PM#

    ''' <summary>What ReadGCF hands back through its ByRef arguments.</summary>
    Private Class Reading
        Public StartDateCode As String, DOY As Integer, SPS As Single, SystemId As String, StreamId As String
        ''' <summary>
        ''' Samples starts as {7} so that a test can tell whether ReadGCF replaced the array or left
        ''' it alone.
        ''' </summary>
        Public Samples() As Integer = {7}, StnNotFound As Boolean, Hata As Boolean, GapSMP As Integer
    End Class

    Private Shared Function Read(ByVal path As String, ByVal start As Date, ByVal seconds As Integer, _
        Optional ByVal stations() As String = Nothing, Optional ByVal infOnly As Boolean = False) As Reading
        Dim x As New Reading
        ' The station filter is on only when a station list is given, so a call without stations
        ' reads every block.
        Call New ComClassGCF().ReadGCF(path, x.StartDateCode, x.DOY, x.SPS, x.SystemId, x.StreamId, x.Samples, _
            start, seconds, stations, x.StnNotFound, stations IsNot Nothing, infOnly, x.Hata, x.GapSMP)
        Return x
    End Function

    ''' <summary>A file of two blocks a second apart from start, each of ten samples at 10 sps.</summary>
    Private Shared Function TwoSecondFile(Optional ByVal start As Date = T0) As GcfBlockWriter
        Dim w As New GcfBlockWriter()
        ' Rate code 10 and compression 1 give ten samples per block, each stored as a four-byte
        ' difference.
        w.AddBlock("SYS1", "ANKAZ2", start, 10, 1, Enumerable.Range(0, 10).ToArray())
        w.AddBlock("SYS1", "ANKAZ2", start.AddSeconds(1), 10, 1, Enumerable.Range(10, 10).ToArray())
        Return w
    End Function

    <Fact>
    Public Sub SysinfoGivesFirstBlockIdsAndRate()
        Dim systemId As String = "", streamId As String = "", sps As Single
        Call New ComClassGCF().ReadGCFsysinfo(TwoSecondFile().Path, systemId, streamId, sps)
        Assert.Equal({"SYS1", "ANKAZ2"}, {systemId, streamId})
        Assert.Equal(10.0F, sps)
    End Sub

    ''' <summary>The second case is a leap day at 66000 s, past the 16 bits of the seconds field.</summary>
    <Theory>
    <InlineData(2020, 3, 1, 12, 34, 56, 61)>
    <InlineData(2020, 2, 29, 18, 20, 0, 60)>
    <InlineData(2020, 12, 31, 23, 0, 1, 366)>
    Public Sub InfoOnlyGivesFirstBlockStartAndDayOfYear(yr As Integer, mo As Integer, dy As Integer, hr As Integer, mi As Integer, sc As Integer, doy As Integer)
        Dim start As New Date(yr, mo, dy, hr, mi, sc)
        Dim w As New GcfBlockWriter()
        w.AddBlock("SYS1", "ANKAZ2", start, 100, 1, {1, 2, 3, 4})
        w.AddBlock("SYS1", "ANKAZ2", start.AddSeconds(1), 100, 1, {5, 6, 7, 8})
        ' The info-only call must fill the header fields but return an empty Samples array, even
        ' though the window covers both blocks.
        Dim x As Reading = Read(w.Path, start, 60, infOnly:=True)
        ' The start code is the block start as yyyyMMddHHmmss with ".000" appended, so 2020-02-29
        ' 18:20:00 becomes "20200229182000.000".
        Assert.Equal(start.ToString("yyyyMMddHHmmss") & ".000", x.StartDateCode)
        Assert.Equal(doy, x.DOY)
        Assert.Equal(100.0F, x.SPS)
        Assert.Empty(x.Samples)
    End Sub

    <Fact>
    Public Sub WindowGivesSamplesAcrossBlocks()
        Dim x As Reading = Read(TwoSecondFile().Path, T0, 2)
        Assert.Equal(Enumerable.Range(0, 20).ToArray(), x.Samples)
        Assert.Equal({"20200301123456.000", "SYS1", "ANKAZ2"}, {x.StartDateCode, x.SystemId, x.StreamId})
        Assert.Equal(61, x.DOY)
        Assert.Equal(10.0F, x.SPS)
        Assert.Equal(0, x.GapSMP)
        Assert.False(x.Hata Or x.StnNotFound)
    End Sub

    <Fact>
    Public Sub StationListMatchingSystemIdReadsTheFile()
        ' "sys1" matches "SYS1", so the station match ignores case. "XYZ" does not match, and one
        ' match in the list is enough.
        Dim x As Reading = Read(TwoSecondFile().Path, T0, 2, {"XYZ", "sys1"})
        Assert.False(x.StnNotFound)
        Assert.Equal(20, x.Samples.Length)
    End Sub

    <Fact>
    Public Sub ReadErrorSetsHataAndLeavesSamples()
        Dim w As GcfBlockWriter = TwoSecondFile()
        Dim bytes() As Byte = File.ReadAllBytes(w.Path)
        ' Offset 15 of the second block is its record count. Setting it to 255 records of four
        ' bytes would need 20 + 1020 bytes, which is more than the 1024-byte block.
        bytes(1024 + 15) = 255
        File.WriteAllBytes(w.Path, bytes)
        Dim x As Reading = Read(w.Path, T0, 2)
        Assert.True(x.Hata)
        ' After the failed read, Samples is still the initial {7}.
        Assert.Equal({7}, x.Samples)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(4)>
    Public Sub DifferencesOfEachWidthAreSummed(compression As Byte)
        ' Every difference in both arrays lies between -128 and 127, so it fits even the one-byte
        ' width used by compression 4.
        Dim first() As Integer = {1000, 900, 1027, 1026, 1026, 1100, 980, 981}
        ' The second block starts at 1, far from the 981 that ends the first block, so its first
        ' sample has to come from its own header field rather than from continuing the previous
        ' block.
        Dim second() As Integer = {1, -5, -120, 7, 7, 8, 127, 0}
        Dim w As New GcfBlockWriter()
        w.AddBlock("SYS1", "ANKAZ2", T0, 8, compression, first)
        w.AddBlock("SYS1", "ANKAZ2", T0.AddSeconds(1), 8, compression, second)
        Assert.Equal(first.Concat(second).ToArray(), Read(w.Path, T0, 2).Samples)
    End Sub

    <Fact>
    Public Sub CodedRateIsDecodedByEveryCall()
        Dim w As New GcfBlockWriter()
        ' The test expects rate code 171 to read as 400 sps. At compression 4, the 400 samples
        ' fill 100 records of one-byte differences.
        w.AddBlock("SYS1", "ANKAZ2", T0, 171, 4, Enumerable.Range(0, 400).ToArray())
        w.AddBlock("SYS1", "ANKAZ2", T0.AddSeconds(1), 171, 4, Enumerable.Range(0, 400).ToArray())
        Dim sps As Single
        Call New ComClassGCF().ReadGCFsysinfo(w.Path, "", "", sps)
        Assert.Equal({400.0F, 400.0F, 400.0F}, {sps, Read(w.Path, T0, 1, infOnly:=True).SPS, Read(w.Path, T0, 1).SPS})
    End Sub

    <Fact>
    Public Sub LateBlockLeavesGapMarkers()
        Dim w As New GcfBlockWriter()
        w.AddBlock("SYS1", "ANKAZ2", T0, 10, 1, Enumerable.Range(0, 10).ToArray())
        w.AddBlock("SYS1", "ANKAZ2", T0.AddSeconds(2), 10, 1, Enumerable.Range(20, 10).ToArray())
        Dim x As Reading = Read(w.Path, T0, 3)
        ' The missing second T0+1 is filled with ten copies of -2147483647, one per sample at 10
        ' sps, and GapSMP counts them.
        Assert.Equal(Enumerable.Range(0, 10).Concat(Enumerable.Repeat(-2147483647, 10)).Concat(Enumerable.Range(20, 10)).ToArray(), x.Samples)
        Assert.Equal(10, x.GapSMP)
    End Sub

    <Fact>
    Public Sub BlocksAcrossYearEndLeaveNoGap()
        ' The second block falls on 2024-01-01 00:00:00, where the day of year starts again at 1.
        ' The read must still treat it as directly following the first block.
        Dim yearEnd As New Date(2023, 12, 31, 23, 59, 59)
        Dim x As Reading = Read(TwoSecondFile(yearEnd).Path, yearEnd, 2)
        Assert.Equal(Enumerable.Range(0, 20).ToArray(), x.Samples)
        Assert.Equal(0, x.GapSMP)
    End Sub

    ''' <summary>
    ''' The rate-0 block is passed over without taking its time, so the block after it at the same
    ''' time is read, and the block at T0 + 3 s ends the scan before the one at T0 + 2 s.
    ''' </summary>
    <Fact>
    Public Sub RateZeroBlockIsSkippedAndLaterBlockEndsTheWindow()
        Dim w As New GcfBlockWriter()
        w.AddBlock("SYS1", "ANKAZ2", T0, 10, 1, Enumerable.Range(0, 10).ToArray())
        w.AddBlock("SYS1", "ANKAZ2", T0.AddSeconds(1), 0, 1, {500, 501, 502, 503})
        w.AddBlock("SYS1", "ANKAZ2", T0.AddSeconds(1), 10, 1, Enumerable.Range(10, 10).ToArray())
        w.AddBlock("SYS1", "ANKAZ2", T0.AddSeconds(3), 10, 1, Enumerable.Range(30, 10).ToArray())
        w.AddBlock("SYS1", "ANKAZ2", T0.AddSeconds(2), 10, 1, Enumerable.Range(20, 10).ToArray())
        Dim x As Reading = Read(w.Path, T0, 3)
        ' The samples 500 to 503 from the rate-0 block never appear. Samples also holds no markers
        ' for the missing third second, even though GapSMP reports its ten samples.
        Assert.Equal(Enumerable.Range(0, 20).ToArray(), x.Samples)
        Assert.Equal(10, x.GapSMP)
    End Sub

    <Theory>
    <InlineData("nka", False)>
    <InlineData("KAZ2", True)>
    Public Sub StationListLooksAtFirstFourOfStreamId(station As String, notFound As Boolean)
        ' The stream id "ANKAZ2" begins with "ANKA", which contains "nka" when case is ignored but
        ' not "KAZ2". When no station matches, the read returns no samples.
        Dim x As Reading = Read(TwoSecondFile().Path, T0, 2, {station})
        Assert.Equal(notFound, x.StnNotFound)
        Assert.Equal(If(notFound, 0, 20), x.Samples.Length)
    End Sub

    <Fact>
    Public Sub MissingFileThrowsToCaller()
        ' A missing file throws an exception out of ReadGCF instead of being reported through
        ' Hata.
        Assert.Throws(Of FileNotFoundException)(Sub() Read(Path.Combine(Path.GetTempPath(), "no-such.gcf"), T0, 2))
    End Sub
End Class
