' Buffers radio spectra as rows of 16-bit sample codes and sends them out in two ways. SPSWriter
' fills its rows through the spectrum setters, then export writes one file: a fixed binary header,
' a block of text lines separated by 0xFF bytes, and every row byte-reversed and closed by FE FE.
' RSSServer listens on a loopback TCP port, accepts one client through a timer poll, sends it an
' introduction string, then sends each spectrum as one row with the same FE FE trailer. RSSBase
' supplies the shared date, scaling, interleaving and file-naming helpers.
Imports System.Net
Imports System.Net.Sockets

Namespace RSS
Public Class RSSBase
  Public Const majorversion As Integer = 2, minorversion As Integer = 2, minorminorversion As Integer = 20
  Public c As ColorRes = ColorRes.fourteenbit

  Public Shared fileformat As String = "yyyyMMddTHHmmss"
  ''' <summary>
  ''' ff is written between the header text lines; fefe closes every data row, both in files and on
  ''' the socket.
  ''' </summary>
  Friend Shared ff As Byte = 255
  Friend Shared fefe As Byte() = {254, 254}

  ''' <summary>
  ''' Returns fractional days since the base date in the code, with the time of day as the fraction.
  ''' A default Date (Nothing) means the current local time, so noon one day after the base gives
  ''' 1.5.
  ''' </summary>
  Public Shared Function RSSDate(Optional x As Date = Nothing) As Double
    Return If(x = Nothing, Now.Subtract(#12/30/1899#).TotalDays, x.Subtract(#12/30/1899#).TotalDays)
  End Function
  ''' <summary>
  ''' An empty array returns Short.MaxValue; maximum below likewise returns Short.MinValue.
  ''' </summary>
  Public Overloads Shared Function minimum(data As Int16()) As Short
    minimum = Short.MaxValue
    For i = 0 To data.Length - 1
      If data(i) < minimum Then minimum = data(i)
    Next
  End Function

  Public Overloads Shared Function maximum(data As Int16()) As Int16
    maximum = Short.MinValue
    For i = 0 To data.Length - 1
      If data(i) > maximum Then maximum = data(i)
    Next
  End Function

  ''' <summary>
  ''' With power set, x = 100 gives 20 dB; as an amplitude ratio it gives 40 dB. Zero gives negative
  ''' infinity and a negative x gives NaN.
  ''' </summary>
  Public Shared Function dB(x As Single, Optional power As Boolean = True) As Single
    Return If(power, 10 * Math.Log10(x), 20 * Math.Log10(x))
  End Function


  ''' <summary>
  ''' The folders are created as a side effect of building the name. An empty path makes the tree
  ''' relative to the current directory.
  ''' </summary>
  Public Shared Function datafilename(path As String, curtime As Date, Optional ext As String = ".sps") As String
    datafilename = path
    If String.IsNullOrEmpty(path) Then
      datafilename = curtime.ToString("yyMM")
    Else
      datafilename = My.Computer.FileSystem.CombinePath(datafilename, curtime.ToString("yyMM"))
    End If
    If Not My.Computer.FileSystem.DirectoryExists(datafilename) Then My.Computer.FileSystem.CreateDirectory(datafilename)
    datafilename = My.Computer.FileSystem.CombinePath(datafilename, curtime.ToString("yyMMdd"))
    If Not My.Computer.FileSystem.DirectoryExists(datafilename) Then My.Computer.FileSystem.CreateDirectory(datafilename)
    ' The path is path\yyMM\yyMMdd\yyMMddHHmmss plus ext, and each missing folder level is
    ' created.
    datafilename = My.Computer.FileSystem.CombinePath(datafilename, curtime.ToString("yyMMddHHmmss") & ext)
  End Function

  ''' <summary>
  ''' Merges the two halves of data pair by pair, so {a, b, c, d} becomes {a, c, b, d}. With an odd
  ''' length the last element is skipped, and buffer must hold at least 2 * (data.Length \ 2) items.
  ''' </summary>
  Public Shared Sub interleave(data() As Double, buffer() As Double)
    Dim n = data.Length \ 2
    Dim i As Integer = 0, i1 As Integer = n, j As Integer = 0
    For i2 = 0 To n - 1
      buffer(j) = data(i) : i += 1 : j += 1
      buffer(j) = data(i1) : i1 += 1 : j += 1
    Next
  End Sub
  Public Shared Sub interleave(data() As Single, buffer() As Single)
    Dim n = data.Length \ 2
    Dim i As Integer = 0, i1 As Integer = n, j As Integer = 0
    For i2 = 0 To n - 1
      buffer(j) = data(i) : i += 1 : j += 1
      buffer(j) = data(i1) : i1 += 1 : j += 1
    Next
  End Sub

End Class
Public Class SPSWriter
  Inherits RSSBase
  ''' <summary>
  ''' naxis2 is the channel count per receiver, and each row holds receivercount * naxis2 samples.
  ''' </summary>
  Public dateobs As Date, dateend As Date, observatory As String = Nothing, location As String = Nothing, latitude As Double = 0,
    longitude As Double = 0, elevation As Double = 0, timezone As Int16 = 0, observer As String = Nothing, author As String = Nothing,
    receivercount As Integer = 1, naxis2 As Int16
  Public freqcent, freqspan As Double
  Private bitmax, bitmin As Int16, ext As String
  Public data()() As Int16
  ''' <summary>
  ''' In circular mode the row index wraps, so the oldest rows are overwritten; otherwise writing
  ''' past the last row throws.
  ''' </summary>
  Public circular As Boolean = False
  Friend fid As IO.FileStream, binWriter As IO.BinaryWriter
  Public obs As ObservatoryData

  Public Sub New(numberofspectra As Integer, numberofspectralchannels As Integer, circularmode As Boolean,
                 Optional wordsize As ColorRes = ColorRes.fourteenbit, Optional reccount As Integer = 1)
    ' receivercount must be set before naxis1, because the naxis1 setter sizes each row from it.
    receivercount = reccount
    circular = circularmode
    naxis1(numberofspectralchannels) = numberofspectra
    c = wordsize
    ' A ColorRes not listed here leaves both limits at zero and ext as Nothing.
    Select Case c
      Case ColorRes.tenbit : bitmax = 1023 : bitmin = 0 : ext = ".sps"
      Case ColorRes.twelvebit : bitmax = 4095 : bitmin = 0 : ext = ".sps"
      Case ColorRes.twelvebitB : bitmax = 4095 : bitmin = 0 : ext = ".sps"
      Case ColorRes.fourteenbit : bitmax = 16383 : bitmin = 0 : ext = ".sps"
      Case ColorRes.bipolar : bitmax = 32767 : bitmin = -32768 : ext = ".dat"
    End Select
  End Sub

  Public Sub OpenFile(Optional filename As String = Nothing, Optional path As String = Nothing)
    If String.IsNullOrEmpty(filename) Then filename = standardfilename()
    Dim fn As String = If(String.IsNullOrEmpty(path), filename, My.Computer.FileSystem.CombinePath(path, filename))
    ' FileMode.Create overwrites any existing file of that name.
    fid = New IO.FileStream(fn, IO.FileMode.Create)
    binWriter = New IO.BinaryWriter(fid)
  End Sub
  Public Function standardfilename()
    Return Date.UtcNow.ToString(FileFormat) & ext
  End Function
  ''' <summary>
  ''' t is converted to UTC first, so the name matches what the parameterless overload would give at
  ''' that moment.
  ''' </summary>
  Public Function standardfilename(t As Date, Optional path As String = Nothing)
    Dim x As Date = t.ToUniversalTime(), fn = x.ToString(FileFormat) & ext
    If Not String.IsNullOrEmpty(path) Then fn = My.Computer.FileSystem.CombinePath(path, fn)
    Return fn
  End Function

  Public Sub WriteHeader(obs As ObservatoryData.observatory)
    If Not IsNothing(obs) Then
      observatory = obs.f
      observer = obs.observer
      author = obs.observer
      timezone = obs.timezone
      latitude = obs.latitude
      longitude = obs.longitude
      location = obs.location
    End If
    ' A linear writer that is not full is trimmed to the rows actually written, so SWEEPS and the
    ' data agree.
    If Not circular AndAlso Not isfull Then naxis1 = currentspectrum
    ' The format asks for 5 + 2 + 3 digit fields, ten characters in all, followed by the dates,
    ' coordinates and the 2-byte time zone.
    binWriter.Write(sprintf("%05d%02d%03d", majorversion, minorversion, minorminorversion).ToCharArray())
    binWriter.Write(RSSDate(dateobs))
    binWriter.Write(RSSDate(dateend))
    binWriter.Write(latitude)
    binWriter.Write(longitude)
    binWriter.Write(0.0R)
    binWriter.Write(0.0R)
    binWriter.Write(timezone)
    binWriter.Write("0000000000".ToCharArray())
    ' Fixed widths: a missing name is blank and a longer one is cut.
    binWriter.Write(Left(author, 20).PadRight(20).ToCharArray())
    binWriter.Write(Left(observatory, 20).PadRight(20).ToCharArray())
    binWriter.Write(Left(location, 40).PadRight(40).ToCharArray())
    binWriter.Write(naxis2)
    Dim lines(4) As String
    lines(0) = sprintf("*[[*SWEEPS%d", naxis1)
    ' Example: freqcent 1000 and freqspan 40 give LOWF980 and HIF1020; CInt rounds half values to
    ' even.
    lines(1) = sprintf("LOWF%d", CInt(freqcent - freqspan / 2))
    lines(2) = sprintf("HIF%d", CInt(freqcent + freqspan / 2))
    lines(3) = sprintf("STEPS%d", naxis2)
    lines(4) = "DUALSPECFILE" & (receivercount > 1).ToString()
    ' Each ReDim Preserve grows the array by one slot, which the next line fills.
    ReDim Preserve lines(lines.Length)
    lines(lines.Length - 1) = sprintf("RCVR%d", 7)
    ReDim Preserve lines(lines.Length)
    lines(lines.Length - 1) = "ADCRES16383"
    ReDim Preserve lines(lines.Length)
    lines(lines.Length - 1) = "COLORFILEN0CALL-Rainbow.txt"
    ReDim Preserve lines(lines.Length)
    lines(lines.Length - 1) = "COLOROFFSET0 0"
    ReDim Preserve lines(lines.Length)
    lines(lines.Length - 1) = "COLORGAIN0 1"
    ReDim Preserve lines(lines.Length)
    lines(lines.Length - 1) = "*]]*"
    ' The length counts one 0xFF separator before every line but the first, and assumes one byte
    ' per character, which holds for these ASCII lines.
    Dim len As Integer = lines(0).Length
    For i = 1 To lines.Length - 1 : len += lines(i).Length + 1 : Next
    binWriter.Write(len)
    binWriter.Write(lines(0).ToCharArray())
    For i = 1 To lines.Length - 1
      binWriter.Write(ff)
      binWriter.Write(lines(i).ToCharArray())
    Next
  End Sub

  Public Sub WriteData()
    Dim g(2 * receivercount * naxis2 - 1) As Byte
    ' This repeats the trim from WriteHeader, so WriteData also works when called on its own.
    If Not circular AndAlso currentspectrum < data.Length Then naxis1 = currentspectrum
    Dim bytelen As Integer = 2 * receivercount * naxis2
    ' Starting at currentspectrum and taking the index Mod naxis1 writes rows oldest first. In
    ' circular mode with 4 rows and currentspectrum 2, the order is 2, 3, 0, 1; a trimmed linear
    ' writer has currentspectrum = naxis1, giving 0 to naxis1 - 1.
    For i = currentspectrum To currentspectrum + naxis1 - 1
      Buffer.BlockCopy(data(i Mod naxis1), 0, g, 0, bytelen)
      ' Reversing the whole row both reverses the channel order and turns each little-endian
      ' sample big-endian.
      Array.Reverse(g, 0, bytelen)
      binWriter.Write(g, 0, bytelen)
      binWriter.Write(fefe)
    Next
  End Sub

  Public Sub close()
    If fid IsNot Nothing Then fid.Flush() : fid.Close() : fid = Nothing
    If binWriter IsNot Nothing Then binWriter.Close() : binWriter = Nothing
  End Sub

  ''' <summary>
  ''' The Finally closes the file even if writing the header or the data throws.
  ''' </summary>
  Public Sub export(obs As ObservatoryData.observatory, Optional filename As String = Nothing, Optional path As String = Nothing)
    OpenFile(filename, path)
    Try
      WriteHeader(obs)
      WriteData()
    Finally
      close()
    End Try
  End Sub


  ''' <summary>
  ''' Reduces the per-row minimum over all rows; with no rows it returns Int16.MaxValue, and maximum
  ''' returns Int16.MinValue.
  ''' </summary>
  Public Overloads Function minimum() As Int16
    minimum = Int16.MaxValue
    For i = 0 To data.Length - 1
      Dim tmin = RSSBase.minimum(data(i))
      If tmin < minimum Then minimum = tmin
    Next
  End Function
  Public Overloads Function maximum() As Int16
    maximum = Int16.MinValue
    For i = 0 To data.Length - 1
      Dim tmax = RSSBase.maximum(data(i))
      If tmax > maximum Then maximum = tmax
    Next
  End Function

  ''' <summary>
  ''' Index of the next row to fill; in linear mode it also counts the rows written so far.
  ''' </summary>
  Private currentspectrum As Integer = 0
  Public WriteOnly Property spectrum As Int16()
    Set(value As Int16())
      If Not circular AndAlso currentspectrum >= naxis1 Then Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", Me.GetType().Name, currentspectrum + 1, naxis1))
      ' value must not be longer than a row, or Array.Copy throws.
      Array.Copy(value, data(currentspectrum), value.Length)
      currentspectrum += 1
      If circular Then currentspectrum = currentspectrum Mod naxis1
    End Set
  End Property
  Public WriteOnly Property spectrum(offset As Single, scale As Single) As Single()
    Set(value As Single())
      If Not circular AndAlso currentspectrum >= naxis1 Then Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", Me.GetType().Name, currentspectrum + 1, naxis1))
      Dim d() As Int16 = data(currentspectrum)
      ' A code is clamp(scale * (bitmax - bitmin) * (value + offset)). At fourteen bits with scale
      ' 1 and offset 0, a value of 0.5 gives 8191.5, stored as 8192, and 1.2 clamps to 16383.
      Dim sbs = scale * (bitmax - bitmin), mn As Single = bitmin, mx As Single = bitmax
      For i = 0 To value.Length - 1
        d(i) = Math.Min(Math.Max(mn, sbs * (value(i) + offset)), mx)
      Next
      currentspectrum += 1
      If circular Then currentspectrum = currentspectrum Mod naxis1
    End Set
  End Property
  Public WriteOnly Property spectrum(offset As Double, scale As Double) As Double()
    Set(value As Double())
      Static hspect() As Double
      If Not circular AndAlso currentspectrum >= naxis1 Then Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", Me.GetType().Name, currentspectrum + 1, naxis1))
      ' With two receivers the input holds one receiver's channels and then the other's;
      ' interleave turns them into alternating pairs. hspect is kept between calls and resized
      ' only when the length changes.
      If receivercount > 1 Then
        If hspect Is Nothing OrElse hspect.Length <> value.Length Then ReDim hspect(value.Length - 1)
        interleave(value, hspect) : value = hspect
      End If
      Dim d() As Int16 = data(currentspectrum), sbs = scale * (bitmax - bitmin), mn As Double = bitmin, mx As Double = bitmax
      For i = 0 To value.Length - 1
        d(i) = Math.Min(Math.Max(mn, sbs * (value(i) + offset)), mx)
      Next
      currentspectrum += 1
      If circular Then currentspectrum = currentspectrum Mod naxis1
    End Set
  End Property
  Public ReadOnly Property isfull As Boolean
    Get
      ' Only a linear writer can be full, exactly when every row has been written.
      Return If(circular OrElse currentspectrum <> naxis1, False, True)
    End Get
  End Property

  Dim naxis1var As Integer
  ''' <summary>
  ''' The optional argument is a new channel count; passing 0 or the current count changes only the
  ''' row count.
  ''' </summary>
  Public Property naxis1(Optional ByVal newnaxis2 As Integer = 0) As Integer
    Get
      naxis1 = naxis1var
    End Get
    Set(ByVal value As Integer)
      ' A changed channel count discards every row and allocates new ones. Otherwise only the row
      ' count changes: existing rows are kept and new rows get the current width. A linear writer
      ' cut below its written count keeps only the rows that remain as written.
      If newnaxis2 > 0 AndAlso naxis2 <> newnaxis2 Then
        ReDim data(value - 1) : naxis2 = newnaxis2
        For i = 0 To value - 1
          Dim d((receivercount * naxis2) - 1) As Int16
          data(i) = d
        Next
      Else
        ReDim Preserve data(value - 1)
        ' Me.naxis1() still returns the old count here, so only the newly added slots get fresh
        ' rows.
        For i = Me.naxis1() To value - 1
          Dim d((receivercount * naxis2) - 1) As Int16
          data(i) = d
        Next
      End If
      ' A circular writer whose index falls outside the new size restarts at row 0.
      naxis1var = value : If currentspectrum >= naxis1 Then currentspectrum = If(circular, 0, naxis1)
    End Set
  End Property

End Class

''' <summary>
''' Serves a single client on the loopback interface; the Tick handler polls for it, so the listener
''' runs on the message loop that Application.DoEvents pumps.
''' </summary>
Public Class RSSServer : Inherits TcpListener
  Private stream As NetworkStream
  WithEvents t As Timer = New Timer
  Private clientSocket As Socket
  Private rectype As ReceiverType, bitmin, bitmax As Single, c As ColorRes = ColorRes.fourteenbit
  Public ExportedChannelCount As Integer, chan1var, chan2var As Integer
  Public df As Double
  Public Sub New(port As Integer, fCount As Integer, dfin As Double, fCent As Double, Optional fOffset As Double = 0.0, Optional rt As ReceiverType = ReceiverType.RTLDongle, Optional cx As ColorRes = ColorRes.fourteenbit)
    MyBase.New(New IPEndPoint(IPAddress.Loopback, port))
    Debug.Print(rt.ToString)
    ' df and ExportedChannelCount must be set before freqcent, whose setter derives the channel
    ' range from both; a df of 0 makes that conversion overflow.
    df = dfin
    ExportedChannelCount = fCount
    freqcent = fCent
    FreqOffset = fOffset
    rectype = rt
    c = cx
    Select Case c
      Case ColorRes.tenbit : bitmin = 0 : bitmax = 1023
      Case ColorRes.twelvebit : bitmin = 0 : bitmax = 4095
      Case ColorRes.twelvebitB : bitmin = 0 : bitmax = 4095
      Case ColorRes.fourteenbit : bitmin = 0 : bitmax = 16383
      Case ColorRes.bipolar : bitmin = -32768 : bitmax = 32767
    End Select
    Debug.Print("rssserver.new " + rectype.ToString)
    Start() : Debug.Print("rssserver.new listener started")
    t.Interval = 1000 : t.Start()
  End Sub
  ''' <summary>
  ''' Shared, so it is one event for all instances; it holds the Tick handler until the accept
  ''' callback has taken the socket.
  ''' </summary>
  Public Shared clientConnected As New Threading.ManualResetEvent(False)
  ''' <summary>
  ''' The timer is stopped before accepting and is not restarted here, so at most one client is
  ''' accepted.
  ''' </summary>
  Sub listenertimerhandler(x As Object, y As EventArgs) Handles t.Tick
    If Pending() Then
      t.Stop()
      clientConnected.Reset()
      BeginAcceptSocket(New AsyncCallback(AddressOf BASHandler), Me)
      clientConnected.WaitOne()
    End If
  End Sub
  ReadOnly Property listening As Boolean
    Get
      ' Stays true until a client is accepted, because the timer stops at that point.
      Return t.Enabled
    End Get
  End Property
  Public Sub BASHandler(u As IAsyncResult)
    Dim listener As TcpListener = CType(u.AsyncState, TcpListener)
    ' EndAcceptSocket must complete before clientConnected is set, so clientSocket exists before
    ' Tick returns.
    clientSocket = listener.EndAcceptSocket(u)
    clientSocket.Blocking = True
    printf("Client connected completed")
    clientConnected.Set()
    Dim intro As Byte() = IntroByte()
    clientSocket.Send(intro)
  End Sub
  Public Function IntroString() As String
    ' The fields are centre frequency, span, offset, channel count and the top code value.
    IntroString = sprintf("F %d|S %d|O %d|C %d|A %d|", CInt(freqcent), CInt(freqspan), CInt(FreqOffset), ExportedChannelCount, bitmax)
  End Function
  Public Function IntroByte() As Byte()
    Return System.Text.Encoding.ASCII.GetBytes(IntroString)
  End Function
  Public Sub DataHandler(data() As Int16, Optional bigendian As Boolean = False)
    Static rowbytes() As Byte
    ' A row is two bytes per sample over all receivers plus the two trailer bytes.
    Dim samplecount As Integer = ExportedChannelCount * ReceiverCount, bytelen As Integer = 2 * samplecount + 2
    If rowbytes Is Nothing OrElse rowbytes.Length <> bytelen Then ReDim rowbytes(bytelen - 1)
    If data.Length <> samplecount Then Throw New ApplicationException(sprintf("%s.DataHandler - array provided (%d) does not have the correct length (%d).", Me.GetType.Name, data.Length, samplecount))
    ' The caller's array is reversed in place, so its order is changed after the call.
    Array.Reverse(data)
    Buffer.BlockCopy(data, 0, rowbytes, 0, 2 * data.Length)
    If bigendian Then
      Dim tmp As Byte
      ' The loop also swaps the two trailer bytes, but they are overwritten just below.
      For i = 0 To rowbytes.Length - 2 Step 2
        tmp = rowbytes(i)
        rowbytes(i) = rowbytes(i + 1)
        rowbytes(i + 1) = tmp
      Next
    End If
    rowbytes(rowbytes.Length - 2) = &HFE
    rowbytes(rowbytes.Length - 1) = &HFE
    clientSocket.Send(rowbytes)
  End Sub

  ''' <summary>
  ''' Unlike SPSWriter, the scale factor is scale * bitmax; at fourteen bits with scale 1, a value
  ''' of 0.25 gives 4095.75, stored as 4096.
  ''' </summary>
  WriteOnly Property spectrum(Optional offset As Double = 0, Optional scale As Double = 1) As Double()
    Set(value As Double())
      Static codes As Int16(), rowbytes() As Byte
      Dim samplecount As Integer = ExportedChannelCount * ReceiverCount, bytelen As Integer = 2 * samplecount + 2
      If codes Is Nothing OrElse codes.Length <> samplecount Then
        ReDim codes(samplecount - 1) : ReDim rowbytes(bytelen - 1)
        ' The trailer is written only when the buffer is allocated; later copies stop two bytes
        ' short, so it stays in place.
        Array.Copy(RSSBase.fefe, 0, rowbytes, rowbytes.Length - 2, 2)
        printf("RSS.RSSServer.spectrum - chan count %d; rcvrs x cc %d; byte len %d", ExportedChannelCount, samplecount, bytelen)
      End If
      If value.Length <> samplecount Then Throw New ArgumentException(sprintf("%s.DataHandler - array provided (%d) does not have the correct length (%d).", Me.GetType.Name, value.Length, samplecount))
      Dim sbs = scale * bitmax
      For i = 0 To samplecount - 1
        codes(i) = Math.Max(bitmin, Math.Min(sbs * (value(i) + offset), bitmax))
      Next
      Array.Reverse(codes)
      ' HostToNetworkOrder makes every sample big-endian on any host.
      For i = 0 To codes.Length - 1 : codes(i) = IPAddress.HostToNetworkOrder(codes(i)) : Next
      Buffer.BlockCopy(codes, 0, rowbytes, 0, rowbytes.Length - 2)
      clientSocket.Send(rowbytes)
    End Set
  End Property
  ''' <summary>
  ''' codes is sized on the first call and kept after, so later calls must pass the same length. The
  ''' value is (d + offset) * scale with no bitmax factor, and offset and scale are only read. The
  ''' call below also reverses codes in place, but each call rewrites it fully.
  ''' </summary>
  Public Sub DataHandler(d() As Single, ByRef offset As Single, ByRef scale As Single, Optional bigendian As Boolean = False)
    Static codes As Int16()
    If codes Is Nothing Then ReDim codes(d.Length - 1)
    For i = 0 To d.Length - 1
      codes(i) = Math.Min(Math.Max(bitmin, (d(i) + offset) * scale), bitmax)
    Next
    DataHandler(codes, bigendian)
  End Sub

  Sub stopall()
    ' The sleep of one interval plus DoEvents lets a pending Tick finish before the socket and
    ' listener close.
    t.Stop() : Threading.Thread.Sleep(t.Interval) : Application.DoEvents()
    If clientSocket IsNot Nothing Then clientSocket.Close()
    Me.Stop()
  End Sub

  Dim fovar As Double
  Public Property freqcent As Double
    Get
      ' The centre is read back from the rounded channel range, so it can differ from the value
      ' that was set.
      freqcent = 0.5 * (freq1 + freq2)
    End Get
    Set(value As Double)
      ' Example: with df 10, 5 channels and a value of 1000, chan1 is 100 - 2 = 98 and chan2 is
      ' 102, giving freq1 980, freq2 1020 and a centre of 1000.
      chan1var = value / df - 0.5 * (ExportedChannelCount - 1) : chan2var = chan1var + ExportedChannelCount - 1
    End Set
  End Property

  Public ReadOnly Property chan1 As Integer
    Get
      chan1 = chan1var
    End Get
  End Property
  Public ReadOnly Property chan2 As Integer
    Get
      chan2 = chan2var
    End Get
  End Property
  Public ReadOnly Property freqspan As Double
    Get
      ' The span runs from the first to the last channel centre, (ExportedChannelCount - 1) * df,
      ' which is 40 in the example above.
      freqspan = freq2 - freq1
    End Get
  End Property
  Public ReadOnly Property freq1 As Double
    Get
      freq1 = chan1var * df
    End Get
  End Property
  Public ReadOnly Property freq2 As Double
    Get
      freq2 = chan2var * df
    End Get
  End Property

  Public Property FreqOffset As Double
    Get
      Return fovar
    End Get
    Set(value As Double)
      fovar = value
    End Set
  End Property

  ReadOnly Property ReceiverCount As Integer
    Get
      ' A type listed without a count shares the count of the group it is listed with. Any other
      ' type returns the Integer default.
      Select Case rectype
        Case ReceiverType.DPS, ReceiverType.FSX10bit, ReceiverType.FSX12bit,
             ReceiverType.FSX12bitSwitching : ReceiverCount = 2
        Case ReceiverType.FSX200, ReceiverType.ICOMTuneMode, ReceiverType.RadioComPort,
             ReceiverType.RTLDongle : ReceiverCount = 1
        Case ReceiverType.RTLWideSpectrum, ReceiverType.SDR14,
             ReceiverType.SingleReceiver : ReceiverCount = 1
        Case ReceiverType.DualReceiver : ReceiverCount = 2
      End Select
    End Get
  End Property
  ''' <summary>
  ''' The first loop waits until the timer is running and the second until it stops, which happens
  ''' when a client is accepted. Either loop ends once quit becomes true, and DoEvents lets Tick
  ''' handlers and whatever sets quit run meanwhile.
  ''' </summary>
  Public Sub WaitForConnection(ByRef quit As Boolean, Optional intervalms As Integer = 300)
    While Not listening AndAlso Not quit
      Threading.Thread.Sleep(intervalms) : Application.DoEvents()
    End While
    While listening AndAlso Not quit
      Threading.Thread.Sleep(intervalms) : Application.DoEvents()
    End While
  End Sub
End Class
End Namespace
