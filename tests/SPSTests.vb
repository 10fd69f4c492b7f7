Imports System.IO
Imports SDRPlay2RSS

Public Class SPSTests
    ''' <summary>
    ''' One fixed start time serves every written file and the file name test.
    ''' </summary>
    Private Shared ReadOnly start As New Date(2026, 3, 1, 13, 5, 0)

    ''' <summary>
    ''' Divides each row's length by the receiver count for the channel count, writes 14-bit rows
    ''' spanning 1 MHz around 27 MHz from start for the given seconds, and exports with a fixed
    ''' observatory.
    ''' </summary>
    Private Function write(filename As String, rows As Short()(), receivers As Integer, Optional seconds As Integer = 100) As RSS.SPSWriter
        Dim writer As New RSS.SPSWriter(rows.Length, rows(0).Length \ receivers, False, RSS.ColorRes.fourteenbit, receivers)
        writer.freqcent = 27000000.0
        writer.freqspan = 1000000.0
        writer.dateobs = start
        writer.dateend = start.AddSeconds(seconds)
        For Each row In rows
            writer.spectrum = row
        Next
        Dim obs As New ObservatoryData.observatory With {.observer = "Ada", .f = "Home", .location = "Here"}
        writer.export(obs, filename)
        Return writer
    End Function

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Sub WrittenRecordingReadsBackExactly(receivers As Integer)
        ' newform here only provides a fresh working folder for the files.
        newform()
        ' 16383, the largest 14-bit value, must come back exactly.
        Dim rows As Short()() = {New Short() {1, 2, 3, 4, 5, 6}, New Short() {10, 20, 30, 40, 50, 16383}}
        write("a.sps", rows, receivers)
        Dim reader As RSS.SPSReader = Nothing
        Dim back = readsps("a.sps", reader)
        Assert.Equal(receivers, reader.receivercount)
        ' Six values a row give 6 channels for one receiver and 3 for two.
        Assert.Equal(6 \ receivers, CInt(reader.naxis2))
        Assert.Equal(rows, back)
        Assert.Equal(start, reader.dateobs, TimeSpan.FromMilliseconds(1))
        Assert.Equal(start.AddSeconds(100), reader.dateend, TimeSpan.FromMilliseconds(1))
        Assert.Equal("Ada", reader.author)
    End Sub

    <Fact>
    Sub MergedRecordingsFollowOneAnother()
        newform()
        write("a.sps", {New Short() {1, 2, 3, 4}, New Short() {5, 6, 7, 8}}, 1)
        write("b.sps", {New Short() {9, 10, 11, 12}}, 1)
        ' Merging a then b gives their rows in that order, three in all, starting at a's start
        ' time.
        Dim merge As New RSS.SPSMerge("a.sps", "b.sps")
        merge.export(New ObservatoryData.observatory With {.observer = "Ada", .f = "Home", .location = "Here"}, "m.sps")
        Dim reader As RSS.SPSReader = Nothing
        Assert.Equal({New Short() {1, 2, 3, 4}, New Short() {5, 6, 7, 8}, New Short() {9, 10, 11, 12}}, readsps("m.sps", reader))
        Assert.Equal(3, reader.naxis1)
        Assert.Equal(start, reader.dateobs, TimeSpan.FromMilliseconds(1))
    End Sub

    <Fact>
    Sub FrequencySegmentAveragesEveryRowOnTheSameWidth()
        newform()
        write("a.sps", {New Short() {1, 3, 5, 7, 9, 11}, New Short() {2, 4, 6, 8, 10, 12}}, 1)
        Dim merge As New RSS.SPSMerge("a.sps")
        merge.frequencysegment(2)
        merge.export(New ObservatoryData.observatory With {.observer = "", .f = "", .location = ""}, "f.sps")
        Dim reader As RSS.SPSReader = Nothing
        ' Neighbouring pairs of channels are averaged: (1+3)/2 = 2, (5+7)/2 = 6, (9+11)/2 = 10,
        ' and 3, 7, 11 for the second row.
        Assert.Equal({New Short() {2, 6, 10}, New Short() {3, 7, 11}}, readsps("f.sps", reader))
    End Sub

    <Fact>
    Sub TimeSegmentTimesComeFromTheWholeSpan()
        newform()
        Dim rows(999)() As Short
        For i As Integer = 0 To 999
            rows(i) = New Short() {CShort(i), 0}
        Next
        ' 1000 rows over 100 s give 0.1 s a row.
        write("a.sps", rows, 1)
        Dim merge As New RSS.SPSMerge("a.sps")
        ' Rows 200 to 500 inclusive are kept, 301 rows, timed from 200 × 0.1 = 20 s to 500 × 0.1 =
        ' 50 s after the start.
        merge.timesegment(200, 500)
        merge.export(New ObservatoryData.observatory With {.observer = "", .f = "", .location = ""}, "t.sps")
        Dim reader As RSS.SPSReader = Nothing
        Dim back = readsps("t.sps", reader)
        Assert.Equal(start.AddSeconds(20), reader.dateobs, TimeSpan.FromMilliseconds(1))
        Assert.Equal(start.AddSeconds(50), reader.dateend, TimeSpan.FromMilliseconds(1))
        Assert.Equal(301, reader.naxis1)
        Assert.Equal(200S, back(0)(0))
        Assert.Equal(500S, back(300)(0))
    End Sub

    <Fact>
    Sub FileNamesUseThe24HourClock()
        newform()
        ' 13 in the name shows the hour is written on the 24-hour clock, as yyMMddHHmmss.
        Assert.EndsWith("260301130500.sps", RSS.RSSBase.datafilename("data", start))
        Dim writer As New RSS.SPSWriter(1, 2, False)
        ' The standard name is the start in UTC as yyyyMMddTHHmmss.
        Assert.Equal(start.ToUniversalTime().ToString("yyyyMMddTHHmmss") & ".sps", writer.standardfilename(start))
    End Sub

    <Fact>
    Sub BackgroundSubtractionClampsToTheShortRange()
        newform()
        write("a.sps", {New Short() {-1000, 5}, New Short() {32000, 7}}, 1)
        Dim merge As New RSS.SPSMerge("a.sps")
        ' The expected rows show results clamped at 0 below and 32767 above.
        merge.subtractbackground({0, 0, 0})
        merge.export(New ObservatoryData.observatory With {.observer = "", .f = "", .location = ""}, "s.sps")
        Dim reader As RSS.SPSReader = Nothing
        Assert.Equal({New Short() {0, 0}, New Short() {32767, 2}}, readsps("s.sps", reader))
    End Sub

    <Fact>
    Sub HeaderNamesKeepTheirWidths()
        newform()
        Dim writer As New RSS.SPSWriter(1, 2, False)
        writer.spectrum = New Short() {3, 4}
        ' An observatory with every field unset still exports, and reads back an empty observatory
        ' name.
        writer.export(New ObservatoryData.observatory, "empty.sps")
        Dim reader As RSS.SPSReader = Nothing
        Assert.Equal({New Short() {3, 4}}, readsps("empty.sps", reader))
        Assert.Equal("", reader.observatory)

        writer = New RSS.SPSWriter(1, 2, False)
        writer.spectrum = New Short() {5, 6}
        writer.export(New ObservatoryData.observatory With {.observer = "Ada", .f = "An observatory on a hill", .location = "Here"}, "long.sps")
        Assert.Equal({New Short() {5, 6}}, readsps("long.sps", reader))
        ' The name is cut to 19 characters, the width its header field keeps.
        Assert.Equal("An observatory on a", reader.observatory)
        Assert.Equal("Here", reader.location)
    End Sub

    <Fact>
    Sub WriterExportsAgainAfterItsChannelCountGrows()
        newform()
        Dim obs As New ObservatoryData.observatory With {.observer = "", .f = "", .location = ""}
        Dim writer As New RSS.SPSWriter(1, 2, False)
        writer.spectrum = New Short() {1, 2}
        writer.export(obs, "two.sps")
        ' After naxis1(4) = 2 the writer exports four-channel rows; the row stored at two channels
        ' reads back as four zeros ahead of the new one.
        writer.naxis1(4) = 2
        writer.spectrum = New Short() {1, 2, 3, 4}
        writer.export(obs, "four.sps")
        Dim reader As RSS.SPSReader = Nothing
        Assert.Equal({New Short() {0, 0, 0, 0}, New Short() {1, 2, 3, 4}}, readsps("four.sps", reader))
    End Sub
End Class
