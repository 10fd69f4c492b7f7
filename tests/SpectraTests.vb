Imports SDRPlay2RSS

''' <summary>
''' The parts that integrating rests on: windows, the filter bank and the RSS server's receivers.
''' </summary>
Public Class SpectraTests
    <Fact>
    Sub WindowsPeakInTheMiddle()
        For Each t In {WindowFunctions.wfType.Hamming, WindowFunctions.wfType.FlatTop}
            Dim y As Double() = Enumerable.Repeat(1.0, 16).ToArray()
            Dim window As New WindowFunctions(8, t)
            window.mult2(y)
            ' For each window, the middle value of the 16 ones must exceed four times the first.
            Assert.True(y(8) > 4 * Math.Abs(y(0)), t.ToString())
        Next
    End Sub

    <Fact>
    Sub FilterBankTakesSamplesOrDoubles()
        Dim random As New Random(1)
        ' 4096 random samples with seed 1, handed once as raw bytes and once as doubles, must give
        ' equal outputs.
        Dim samples(8 * 2 * 256 - 1) As Short
        For i As Integer = 0 To samples.Length - 1
            samples(i) = CShort(random.Next(-2000, 2000))
        Next
        Dim bytes(2 * samples.Length - 1) As Byte
        Buffer.BlockCopy(samples, 0, bytes, 0, bytes.Length)
        ' Output is the folder that configure also gives as filtertapspath.
        Dim spec As New SpectralProcessing(256, 1, 0.1, 4, 4, Output)
        Dim fromsamples = spec.run(bytes, New Double(255) {})
        Dim fromdoubles = spec.run(samples.Select(Function(v) CDbl(v)).ToArray(), New Double(255) {})
        spec.close()
        Assert.Equal(fromsamples, fromdoubles)
    End Sub

    <Fact>
    Sub ReceiverTypesCountTheirReceivers()
        For Each t In {RSS.ReceiverType.DPS, RSS.ReceiverType.FSX200}
            ' Each server is stopped right after it is built; only its receiver count is checked,
            ' two for DPS and one for FSX200, on port 8890, clear of 8888.
            Dim server As New RSS.RSSServer(8890, 4, 1000.0, 1000000.0, 0, t)
            server.stopall()
            Assert.Equal(If(t = RSS.ReceiverType.DPS, 2, 1), server.ReceiverCount)
        Next
    End Sub
End Class
