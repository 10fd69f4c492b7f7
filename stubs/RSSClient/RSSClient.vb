' Stand-in for the RSS spectrograph client, another maker's Windows program. It connects to the
' server on 127.0.0.1 (port argument, default 8888), prints the intro, then reads a given count of
' rows (default 10) and prints for each the channel of the maximum, the minimum and the maximum.
' A row holds big-endian Int16 values, 2 bytes per channel and receiver, in reversed channel
' order, and ends with FE FE.
Imports System.Collections.Generic

Module RSSClient
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8888)
        Dim rows As Integer = If(args.Length > 1, CInt(args(1)), 10)
        Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
            Dim s As IO.Stream = client.GetStream()
            Dim intro As New Text.StringBuilder
            Do While intro.ToString().Split("|"c).Length <= 5
                intro.Append(ChrW(readbyte(s)))
            Loop
            Console.WriteLine(intro.ToString())
            For row As Integer = 1 To rows
                Dim values As New List(Of Integer)
                Do
                    Dim hi As Integer = readbyte(s), lo As Integer = readbyte(s)
                    If hi = &HFE AndAlso lo = &HFE Then Exit Do
                    values.Add(BitConverter.ToInt16(New Byte() {CByte(lo), CByte(hi)}, 0))
                Loop
                values.Reverse()
                Dim top As Integer = values.IndexOf(values.Max())
                Console.WriteLine("row {0}: {1} values, maximum at channel {2}, minimum {3}, maximum {4}", row, values.Count, top, values.Min(), values.Max())
            Next
        End Using
    End Sub

    Private Function readbyte(s As IO.Stream) As Integer
        Dim b As Integer = s.ReadByte()
        If b < 0 Then Throw New IO.EndOfStreamException("The server closed the connection.")
        Return b
    End Function
End Module
