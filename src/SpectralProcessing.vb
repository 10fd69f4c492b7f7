' Turns blocks of interleaved I/Q samples into averaged power spectra, spreading the blocks across
' a ring of worker slots that each own their buffers and FFTW plan. The constructor sizes and pins
' each slot's buffers, plans an N-point complex forward transform on them and, when k exceeds 1,
' loads k sets of N filter taps. Each run call fills the current slot, queues process on the
' thread pool, advances the slot index and waits for the next slot, so each spectrum comes back
' Latency calls after it was requested. close must run before the object is dropped, because it
' destroys the plans and then frees the pinned handles.
Option Explicit On

Imports System.Management
Imports FFTWSharp

Public Class SpectralProcessing

    ''' <summary>
    ''' Per-slot state for one queued block. It is boxed when queued, so scalars such as timelimit
    ''' are copies, while the arrays and the done event are shared with the class's own fields.
    ''' </summary>
    Public Structure frameinfo
        Public corecount As Integer
        Public bytedata() As Byte
        Public doubledata() As Double
        Public shortframe() As Short
        Public history()() As Double
        Public fftin() As Double
        Public fftout() As Double
        Public power() As Double
        Public taps()() As Double
        Public fftwplan As IntPtr
        Public timelimit As Double
        Public done As Threading.ManualResetEvent
    End Structure

    Public bytespersample As Integer = 4
    Public N As Integer = 256
    ''' <summary>
    ''' Number of consecutive frames combined by the filter taps; 1 means no filtering.
    ''' </summary>
    Public k As Integer = 1
    Public threadcount As Integer
    Public corecount As Integer
    Private filtertaps()() As Double
    ''' <summary>
    ''' Index of the next slot to fill; it cycles from 0 to threadcount-1.
    ''' </summary>
    Private currentthread As Integer

    Public filterpath As String = ""
    Private integrationtime As Double

    Private shortframe()() As Short
    ''' <summary>
    ''' Per slot, a ring of k frames of 2N doubles, indexed by bufpos in process.
    ''' </summary>
    Private history()()() As Double
    Private fftin()() As Double
    Private fftout()() As Double
    Private taps()()() As Double
    Private fftwhin() As System.Runtime.InteropServices.GCHandle
    Private fftwhout() As System.Runtime.InteropServices.GCHandle
    Private fftwplan() As IntPtr
    Private info() As frameinfo
    ''' <summary>
    ''' Frames processed between checks of the elapsed time against timelimit.
    ''' </summary>
    Public pollinterval As Integer = 20
    Public WindowFlag As Boolean = False

    Private win As WindowFunctions

    Public Sub New(ByVal Nin As Integer, ByVal threadcountin As Integer, inttime As Double, Optional ByVal kin As Integer = 1, Optional ByVal bps As Integer = 4, Optional ByVal tapspath As String = Nothing)
        Dim framesize, i, j, l As Integer
        Dim tapsfile As String
        Dim mbo As ManagementBaseObject

        N = Nin
        threadcount = threadcountin
        k = kin
        bytespersample = bps
        integrationtime = inttime
        If k > 1 Then
            If N > 2048 Then
                Throw New ArgumentException(sprintf("%s.New - Fourier frame %d is too large.", Me.GetType.Name, N))
            End If
            ' The file name encodes N and k, so each frame size and tap count has its own tap
            ' file.
            tapsfile = sprintf("LPF%06d%02d.fcf", N, k)
            If Not tapspath Is Nothing Then tapsfile = My.Computer.FileSystem.CombinePath(tapspath, tapsfile)
            filtertaps = LoadFilterTaps(tapsfile, k, N)
        End If
        ReDim shortframe(threadcount - 1)
        ReDim history(threadcount - 1)
        For i = 0 To threadcount - 1
            ReDim history(i)(k - 1)
        Next
        ReDim fftin(threadcount - 1)
        ReDim fftout(threadcount - 1)
        ReDim taps(threadcount - 1)
        For i = 0 To threadcount - 1
            ReDim taps(i)(k - 1)
        Next
        ReDim fftwhin(threadcount - 1)
        ReDim fftwhout(threadcount - 1)
        ReDim fftwplan(threadcount - 1)
        ReDim info(threadcount - 1)
        ' Each complex sample is stored as interleaved real and imaginary values, so one N-point
        ' frame needs 2N doubles.
        framesize = N * 2
        For i = 0 To threadcount - 1
            ReDim shortframe(i)(framesize - 1)
            For j = 0 To k - 1
                ReDim history(i)(j)(framesize - 1)
            Next
            ReDim fftin(i)(framesize - 1)
            ReDim fftout(i)(framesize - 1)
            If k > 1 Then
                For l = 0 To k - 1
                    ReDim Me.taps(i)(l)(N - 1)
                    ' Each slot gets its own copy of the taps, so concurrent workers never share
                    ' tap arrays.
                    Array.Copy(filtertaps(l), Me.taps(i)(l), N)
                Next
            End If
            ' The plan stores the raw addresses of fftin and fftout, so these arrays stay pinned and
            ' must never be replaced or reallocated while the plan exists.
            fftwhin(i) = Runtime.InteropServices.GCHandle.Alloc(fftin(i), Runtime.InteropServices.GCHandleType.Pinned)
            fftwhout(i) = Runtime.InteropServices.GCHandle.Alloc(fftout(i), Runtime.InteropServices.GCHandleType.Pinned)
            ' Measure planning times trial transforms and overwrites fftin and fftout, so the
            ' buffers must be planned before any data is put in them.
            fftwplan(i) = fftw.dft_1d(N, fftwhin(i).AddrOfPinnedObject, fftwhout(i).AddrOfPinnedObject, fftw_direction.Forward, fftw_flags.Measure)
            ' The events start signalled, so the first threadcount-1 calls to run don't block on
            ' slots that haven't been used yet.
            info(i).done = New Threading.ManualResetEvent(True)
        Next
        win = New WindowFunctions(N, WindowFunctions.wfType.Blackman)
        'get the number of processor cores presumably supported by this computer
        corecount = 0
        ' Core counts are summed over every Win32_Processor instance, so a machine with several
        ' processor packages reports their total.
        For Each mbo In New ManagementObjectSearcher("Select * from Win32_Processor").Get
            corecount = CInt(corecount + Val(mbo("NumberOfCores").ToString))
        Next
    End Sub
    Public Function LoadFilterTaps(ByVal filename As String, ByVal k As Integer, ByVal N As Integer) As Double()()
        Dim filterarray()() As Double
        Dim filter() As Double
        Dim s As String = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.ASCII)
        Dim lines() As String = s.Split(ControlChars.Lf)
        Dim j, i As Integer
        Dim m As Double
        ' The count check allows 17 lines that aren't taps.
        If lines.Length - 17 < 4 * N Then
            Throw New ArgumentException(sprintf("%s.process - incorrect number %d of taps found in the filter file %s; %d expected.", Me.GetType.Name, lines.Length - 17, filename, 4 * N))
        End If
        'copy the taps into a k-tap filter
        ReDim filterarray(k - 1)
        j = 0
        ' Taps are the lines that follow the "Numerator:" line, one number per line, parsed with
        ' CDbl under the current culture. If no such line exists, j runs past the end of lines and
        ' an exception is thrown.
        Do While Not lines(j).StartsWith("Numerator:") : j += 1 : Loop
        ' m tracks the largest magnitude over all k filters together, so one common scale keeps
        ' their relative sizes. For example, a largest tap of 0.02 maps 0.01 to 0.75.
        m = -1
        For i = 0 To k - 1
            ReDim filterarray(i)(N - 1)
            filter = filterarray(i)
            For ii As Integer = 0 To N - 1
                j += 1
                filter(ii) = CDbl(lines(j))
                If Math.Abs(filter(ii)) > m Then m = Math.Abs(filter(ii))
            Next
        Next
        'Normalize the filter response
        For i = 0 To k - 1
            filter = filterarray(i)
            For ii As Integer = 0 To N - 1
                ' Scales every tap by 1.5/m, so the largest tap in magnitude becomes 1.5 or -1.5.
                filter(ii) /= (m / 1.5)
            Next
        Next
        Return filterarray
    End Function

    Public Delegate Sub elog(ByVal file As String, ByVal text As String, ByVal append As Boolean, ByVal encoding As Text.Encoding)

    ''' <summary>
    ''' Runs on a pool thread. It sums |X|^2 over all frames in the block into power, then averages.
    ''' </summary>
    Private Sub process(ByVal info As Object)
        Dim ndx, ndx0, last, i, j, l, m, lastsample As Integer
        Dim shortframe() As Short
        Dim newframe() As Double
        Dim fftin(), fftout() As Double
        Dim power() As Double
        Dim frame(), filter() As Double
        Dim start As Date = Now
        Dim rootn, re, im, tap, nrm As Double

        Dim lastframe, framesize, bufsize, n0, bufpos As Integer
        Dim rawdata() As Byte
        Dim transdata() As Double
        lastframe = N - 1
        framesize = 2 * N
        bufsize = framesize - 1
        rootn = Math.Sqrt(N)
        bufpos = 0
        n0 = bytespersample * N

        ' info arrives as Object, and its fields are reached by late binding on the boxed
        ' frameinfo.
        shortframe = CType(info.shortframe, Short())
        fftin = CType(info.fftin, Double())
        fftout = CType(info.fftout, Double())
        power = CType(info.power, Double())

        ' Clears power because each frame's power is added with +=.
        Array.Clear(power, 0, power.Length)

        If info.bytedata IsNot Nothing Then
            rawdata = CType(info.bytedata, Byte())
            last = rawdata.Length \ (bytespersample * N)
            For ndx = 0 To k - 2
                ' One frame is n0 bytes. With 4 bytes per sample that is 4N bytes, or 2N shorts,
                ' filling shortframe.
                System.Buffer.BlockCopy(rawdata, bufpos * n0, info.shortframe, 0, n0)
                newframe = CType(info.history(bufpos), Double())
                For j = 0 To framesize - 1
                    newframe(j) = shortframe(j)
                Next
                bufpos += 1
            Next
        Else
            transdata = CType(info.doubledata, Double())
            last = transdata.Length \ (framesize)
            For ndx = 0 To k - 2
                Array.Copy(transdata, bufpos * framesize, info.history(bufpos), 0, framesize)
                bufpos += 1
            Next
        End If
        lastsample = 0
        ' Byte offset of the first frame not yet loaded. For example, k=4, N=256 and 4 bytes per
        ' sample give 3*1024=3072.
        ndx = bufpos * n0
        ' Runs last-k+1 times, so together with the k-1 preloaded frames each whole frame is used
        ' once. Trailing bytes short of a frame are dropped by the integer division.
        For i = 0 To last - k
            'assemble the next frame of up-to-4N data and filter it down to a single frame of N complex values
            If k > 1 Then
                newframe = CType(info.history(bufpos), Double())
            Else
                ' With no filter, samples go straight into the pinned input buffer.
                newframe = fftin
            End If
            If info.bytedata IsNot Nothing Then
                System.Buffer.BlockCopy(info.bytedata, ndx, shortframe, 0, n0)
                ndx += n0
                For j = 0 To bufsize
                    newframe(j) = shortframe(j)
                Next j
            Else
                ' 2N doubles of 8 bytes each, after the k-1 preloaded frames.
                Dim framebytes As Integer = 16 * N
                System.Buffer.BlockCopy(info.doubledata, (i + k - 1) * framebytes, newframe, 0, framebytes)
            End If

            If k > 1 Then
                Array.Clear(fftin, 0, framesize)
                For l = 0 To k - 1
                    ' bufpos holds the newest frame, so (bufpos+1) Mod k is the oldest. With k=4
                    ' and bufpos=3, l=0..3 picks frames 0,1,2,3, so taps(0) weights the oldest
                    ' frame and taps(k-1) the newest, and their weighted sum folds into one
                    ' N-sample frame.
                    ndx0 = (bufpos + l + 1) Mod k
                    j = 0
                    frame = CType(info.history(ndx0), Double())
                    filter = CType(info.taps(l), Double())
                    For m = 0 To lastframe
                        tap = filter(m)
                        ' The same tap weights both the real and the imaginary part of sample m.
                        fftin(j) += tap * frame(j) : j += 1
                        fftin(j) += tap * frame(j) : j += 1
                    Next m
                Next l
            ElseIf WindowFlag Then
                ' Applies the Blackman window object built for N points; this is reached only when
                ' k is 1, so newframe is fftin.
                win.mult2(newframe)
            End If

            bufpos = (bufpos + 1) Mod k

            ' The plan reads fftin and writes fftout through their pinned addresses, which is why
            ' those arrays are filled in place and never replaced.
            fftw.execute(CType(info.fftwplan, System.IntPtr))
            For j = 0 To lastframe
                ndx0 = 2 * j
                re = fftout(ndx0)
                im = fftout(ndx0 + 1)
                power(j) += re * re + im * im
            Next j
            ' i=0 always passes the Mod test, so the clock is also checked after the first frame.
            ' An early exit records how many frames were actually transformed.
            If (i Mod pollinterval) = 0 AndAlso _
                    Now.Subtract(start).TotalSeconds > info.timelimit _
                    Then lastsample = i + 1 : Exit For
        Next i
        If lastsample = 0 Then lastsample = last - k + 1
        ' The average is over the frames actually used. For example, 97 frames with N=256 scale
        ' each bin by 1/24832.
        nrm = 1.0 / (lastsample * N)
        For j = 0 To lastframe
            power(j) *= nrm
        Next j
        ' Releases the run call that is waiting on this slot, which then returns this power array.
        info.done.Set()
    End Sub
    Public Function run(ByVal data() As Byte, ByVal result() As Double) As Double()
        info(currentthread).bytedata = data
        info(currentthread).doubledata = Nothing
        info(currentthread).shortframe = shortframe(currentthread)
        info(currentthread).history = history(currentthread)
        If k > 1 Then info(currentthread).taps = taps(currentthread) Else info(currentthread).taps = Nothing
        info(currentthread).fftin = fftin(currentthread)
        info(currentthread).fftout = fftout(currentthread)
        info(currentthread).power = result
        info(currentthread).fftwplan = fftwplan(currentthread)
        ' The budget grows with usable parallelism. For example, integrationtime 1 with 4 cores
        ' and 4 threads gives 1*(3.4-0.4)=3.0 s, and a single thread gives 0.45 s.
        info(currentthread).timelimit = integrationtime * (Math.Min(corecount, threadcount) * 0.85 - 0.4)

        info(currentthread).done.Reset()
        ' The caller must leave data and result untouched until result is returned, threadcount
        ' calls later, because the worker holds both.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf process, info(currentthread))
        currentthread = (currentthread + 1) Mod threadcount
        ' With threadcount=1 this waits on the slot just queued, so the call becomes synchronous
        ' and returns this block's own spectrum.
        info(currentthread).done.WaitOne()
        ' Returns the result array handed in threadcount calls earlier, hence Latency. It is
        ' Nothing until every slot has been used once. Its worker has finished by then, so the
        ' contents are complete and the slot is free for the next call.
        Return info(currentthread).power
    End Function
    ''' <summary>
    ''' Double input holds 2N interleaved values per frame, read by BlockCopy at 16N bytes per
    ''' frame, so shortframe isn't needed.
    ''' </summary>
    Public Function run(ByVal data() As Double, ByVal result() As Double) As Double()
        info(currentthread).bytedata = Nothing
        info(currentthread).doubledata = data
        info(currentthread).shortframe = Nothing
        info(currentthread).history = history(currentthread)
        If k > 1 Then info(currentthread).taps = taps(currentthread) Else info(currentthread).taps = Nothing
        info(currentthread).fftin = fftin(currentthread)
        info(currentthread).fftout = fftout(currentthread)
        info(currentthread).power = result
        info(currentthread).fftwplan = fftwplan(currentthread)
        info(currentthread).timelimit = integrationtime * (Math.Min(corecount, threadcount) * 0.85 - 0.4)
        info(currentthread).done.Reset()
        Threading.ThreadPool.QueueUserWorkItem(AddressOf process, info(currentthread))
        currentthread = (currentthread + 1) Mod threadcount
        info(currentthread).done.WaitOne()
        Return info(currentthread).power
    End Function

    Public Sub finalize()
        Me.close()
        MyBase.Finalize()
    End Sub
    Public Sub close()
        Dim i As Integer
        Me.waittofinish()
        For i = 0 To threadcount - 1
            ' Each plan is destroyed before its buffers are unpinned, since the plan holds their
            ' raw addresses.
            fftw.destroy_plan(fftwplan(i))
            fftwhin(i).Free()
            fftwhout(i).Free()
        Next
    End Sub
    ''' <summary>
    ''' The number of run calls between handing in a result array and getting it back filled.
    ''' </summary>
    Public ReadOnly Property Latency()
        Get
            Return threadcount
        End Get
    End Property
    Public Sub waittofinish()
        ' Sleeps for threadcount blocks of integrationtime plus 30 ms each. For example, 4 threads
        ' at 0.5 s sleep 2120 ms.
        System.Threading.Thread.Sleep(CInt(threadcount * (integrationtime + 0.03) * 1000))
    End Sub

End Class
