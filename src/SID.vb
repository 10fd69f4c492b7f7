Option Explicit On

''' <summary>
''' Writes the summed power of the monitored transmitter bands to a header-prefixed CSV file,
''' starting a new file at each UTC date change.
''' </summary>
Public Class SID
    Public filename As String      'SID file name
    Public freqs()() As Double      'Frequencies and integration times for commercial transmitter stations, etc.
    Public bg() As Double           'Frequencies corresponding to the background signal.
    Public stationids As String     'Frequencies of known transmitters identified by the first frequency entry.
    Public indices()() As Integer   'bounds on boundary indices for each frequency of the selective array.
    Public bgindices() As Integer   'bounds on boundary indices for each frequency of the selective array.
    Public integrationtime As Double
    Public obs As ObservatoryData
    Public starttime As Date        'Times used to augment the file name and header.
    Public path As String
    ''' <summary>
    ''' The backslashes make "SID.csv" literal text after the UTC start time.
    ''' </summary>
    Private Shared fileformat As String = "yyyyMMddTHHmmss\S\I\D\.\c\s\v"
    Private Shared dateformat As String = "yyyy-MM-dd HH:mm:ss.ff"

    Public Sub New(ByVal specfreq1 As Double, ByVal specfreq2 As Double, ByVal specfreqcount As Double, _
                   ByVal filepath As String, ByVal inttime As Double, ByVal obst As ObservatoryData)
        Dim i, firstbin, lastbin As Integer
        Dim freq() As Double
        'With info bin 1 at specfreq1 and bin specfreqcount at specfreq2 in arrays of length specfreqcount, 
        'obtain indices for the bin indices of each transmitter frequency.
        path = filepath
        obs = obst
        integrationtime = inttime

        'Important:
        '1.  frequency are expressed here in terms of Hz, which is s^-1.
        '2.  Frequency-space entry numbers can be negative.
        '2.  The relationship between frequency f and frequency index n is given as 
        '   Basefreq + (sampleRate / N) * n - conversionFreq = (sampleRate / N) * (k + n), (1)
        '   where k is a constant that relates the positive-frequency-space index of each 
        '   frequency interval of the negative-frequency-space (conceptual) data set to each 
        '   frequency interval of the positive-frequency-space (produced) data set, or k=N/2
        '   when N is even and k=(N+1)/2 when N is odd. 
        '3.  frequency-space periodicity causes any addend of the form (sampleRate / N) * kN, 
        '   where k is an integer, to reduce to the expression 
        '   (sampleRate / N) * (kN mod N), when evalutated.
        '   With the use of a conceptual frequency value aN=(kN mod N) in (1) to represent
        '   a ranges of frequencies which are periodic via multiples of (sampleRate / N), 
        '   basefreq=aN + k mod N - conversionFreq, giving the relationship between the 
        '   periodicity mod N of the frequency index n and a recognized base frequency in Hz.
        'if freqs has not already been populated with the transmitter frequencies, resonators
        'and background-signal, then retrieve the frequencies from the observatory.
        If freqs Is Nothing Then
            freqs = obs.sidfreqlist
            bg = obs.sidbg
            stationids = obs.sidstations
        End If
        ' Must run after freqs and obs are set, because the header lists them.
        newfile()       'create the SID file and populate the information identifying the receiving location if necessary.
        ReDim Me.indices(freqs.Length - 1)      'one set of index bounds per frequency interval monitored
        For i = 0 To freqs.Length - 1
            freq = CType(freqs(i), Double()) 'freq(0) is the center frequency, freq(1) is the frequency effective radius +-.
            ' Maps a frequency linearly onto bins, with bin 0 at specfreq1 and bin specfreqcount-1
            ' at specfreq2. The band is centre +- freq(1)/2. For example 0..1000 Hz over 101 bins
            ' with centre 500 and width 20 gives bins 49..51.
            firstbin = CInt(((freq(0) - freq(1) / 2 - specfreq1) / (specfreq2 - specfreq1)) * (specfreqcount - 1))
            lastbin = CInt(((freq(0) + freq(1) / 2 - specfreq1) / (specfreq2 - specfreq1)) * (specfreqcount - 1))
            indices(i) = New Integer() {firstbin, lastbin}
        Next
        If Not bg Is Nothing Then
            'background signal defined next
            firstbin = CInt(((bg(0) - specfreq1)) / (specfreq2 - specfreq1) * (specfreqcount - 1))
            lastbin = CInt(((bg(1) - specfreq1)) / (specfreq2 - specfreq1) * (specfreqcount - 1))
            bgindices = New Integer() {firstbin, lastbin}
        End If
    End Sub

    Public Sub newfile()
        starttime = Date.UtcNow
        filename = starttime.ToString(fileformat)
        If Not path Is Nothing Then filename = My.Computer.FileSystem.CombinePath(path, filename)
        ' Needs at least one frequency entry.
        Dim s1 As String = "# StationId = " & freqs(0)(0).ToString
        Dim i As Integer
        Dim s As String
        For i = 1 To freqs.Length - 1
            s1 = s1 & " " & freqs(i)(0).ToString
        Next
        With obs
            s = "# Site = " & obs.data.f & vbCrLf & _
            "# Contact = " & .data.observer & " " & .data.email & vbCrLf & _
            "# Longitude = " & .data.longitude.ToString & vbCrLf & _
            "# Latitude = " & .data.latitude.ToString & vbCrLf & _
            "# " & vbCrLf & _
            "# UTC_Offset = " & .data.timezone.ToString & vbCrLf & _
            "# TimeZone = " & vbCrLf & _
            "# " & vbCrLf & _
            "# UTC_StartTime = " & starttime.ToString(dateformat) & vbCrLf & _
            "# LogInterval = " & vbCrLf & _
            "# LogType = " & vbCrLf & _
            "# MonitorID = " & vbCrLf & _
            "# SampleRate = " & (1 / integrationtime).ToString & vbCrLf & _
            s1 & vbCrLf & _
            "#UTC_EndTime = " & vbCrLf & _
            "#DataMin=" & vbCrLf & _
            "#DataMax=" & vbCrLf & _
            "#dataquality_average_v0.1=" & vbCrLf & _
            "#dataquality_max_v0.1=" & vbCrLf     'the last five are optional
        End With
        ' Overwrites any existing file with the same name.
        My.Computer.FileSystem.WriteAllText(filename, s, False, System.Text.Encoding.ASCII)
    End Sub

    Public WriteOnly Property spectrum() As Double()
        Set(ByVal value As Double())
            Dim fileended As Date = Date.UtcNow
            Dim linestart As String
            Dim entrystart, ndx1, ndx2, ndx As Integer
            Dim bgsig, accum As Double

            ' starttime is reset by newfile, so this gives one file per UTC day.
            If fileended.Date > starttime.Date Then newfile()
            linestart = fileended.ToString(dateformat)
            bgsig = 0
            If Not bg Is Nothing AndAlso Not bgindices Is Nothing Then
                For entrystart = bgindices(0) To bgindices(1)
                    ' Spectrum values are in dB, so 10^(dB/10) gives linear power. For example, 20
                    ' dB gives 100.
                    bgsig += 10 ^ (value(entrystart) / 10)
                Next entrystart
                ' The background is the mean linear power per bin over the inclusive bin range.
                bgsig /= (bgindices(1) - bgindices(0) + 1)
            End If
            For entrystart = 0 To indices.Length - 1
                ndx1 = indices(entrystart)(0)
                ndx2 = indices(entrystart)(1)
                accum = 0
                For ndx = ndx1 To ndx2
                    'sum the intensities, while subtracting the background signal added once for each frequency component.
                    'The result could go negative, but in general, we don't expect to observe a background point that
                    'was below the noise level if no subtraction had been used.
                    accum += 10 ^ (0.1 * value(ndx)) - bgsig
                Next ndx
                ' Writes one to five decimals.
                linestart &= ", " & accum.ToString("0.0####")
            Next entrystart
            My.Computer.FileSystem.WriteAllText(filename, linestart & ControlChars.NewLine, True, System.Text.Encoding.ASCII)
        End Set
    End Property
End Class
