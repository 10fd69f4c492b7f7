' Concatenates several spectrum files into one writer, then lets the caller trim, average and
' background-correct that merged data before export. The constructor opens each file in turn. It
' sizes the writer from the first file, grows its row count by each later file, and copies rows
' until the writer reports full. The start time comes from the first file and every other header
' field from the last. The editing methods all work in place on the writer's row arrays and on its
' naxis1(0) and naxis2 counts, so they must run after construction and before export.
Namespace RSS
Public Class SPSMerge
    Private writer As SPSWriter

    Public Sub New(ByVal ParamArray filenames() As String)
        ' UBound is -1 when no names are passed, and that opens a multi-select picker instead.
        If UBound(filenames) < 0 Then
            With New OpenFileDialog
                .CheckFileExists = True
                .Filter = "RSS files|*.sps"
                .Title = "Load configuration"
                .Multiselect = True
                .ShowDialog()
                filenames = .FileNames
            End With

        End If
        Dim reader As SPSReader = Nothing
        For Each file In filenames

            reader = New SPSReader(file)

            With reader
                If writer Is Nothing Then
                    ' The first file fixes the writer's row length and receiver setup, and its
                    ' start time becomes the merged start.
                    writer = New SPSWriter(.naxis1, .naxis2, False, .c, .receivercount)
                    writer.dateobs = reader.dateobs
                Else
                    ' Each later file adds its row count to the writer's capacity, e.g. 100 then
                    ' 80 rows gives 180, so the fill loop has room for that file's rows.
                    writer.naxis1(0) += .naxis1
                End If

                Try
                    ' Each call passes Nothing, so the reader allocates a fresh array per row. The
                    ' Finally closes the reader even if it runs out of rows and throws.
                    While Not writer.isfull
                        writer.spectrum = reader.spectrum(Nothing)
                    End While
                Finally
                    reader.close()
                End Try
            End With
        Next
        ' A cancelled dialog gives no file and nothing to merge.
        If writer Is Nothing Then Exit Sub

        ' reader still holds the last file, so the end time and station details come from it.
        With writer
            .dateend = reader.dateend
            .author = reader.author
            .observer = reader.observer
            .circular = False
            .freqcent = reader.freqcent
            .freqspan = reader.freqspan
            .observatory = reader.observatory
            .latitude = reader.latitude
            .location = reader.location
            .longitude = reader.longitude
            .elevation = reader.elevation
            .receivercount = reader.receivercount
            .timezone = reader.timezone
        End With
    End Sub


    ''' <summary>
    ''' Averages each channel over rows 0 to length-1 and subtracts that average from every row in
    ''' place.
    ''' </summary>
    Public Sub subtractbackground(ByVal limits() As Integer)
        With writer
            Dim length As Integer = limits(1) - limits(2) + 1
            Dim tempspectrum(.naxis2 - 1) As Single
            For i As Integer = 0 To .naxis2 - 1

                Dim tempsum As Single = 0
                For j As Integer = 0 To length - 1

                    tempsum += .data(j)(i)
                Next

                tempspectrum(i) = tempsum
            Next

            ' Multiplying by the reciprocal gives the mean, and CShort rounds it to a whole count.
            Dim rm1 As Single = 1 / length

            Dim tempsub(.naxis2 - 1) As Short
            For i As Integer = 0 To .naxis2 - 1
                tempsub(i) = CShort(tempspectrum(i) * rm1)
            Next
            For i As Integer = 0 To .naxis1(0) - 1
                Dim tempspec() As Short = .data(i)
                For j As Integer = 0 To .naxis2 - 1
                    ' The difference is taken as Integer and clamped to the Short range, so -32000
                    ' minus 1000 becomes -32768 instead of overflowing.
                    tempspec(j) = CShort(Math.Max(Short.MinValue, Math.Min(CInt(tempspec(j)) - tempsub(j), Short.MaxValue)))
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' Averages each row's channels in groups of decimation and keeps at most clip of the averages,
    ''' e.g. width 1000, decimation 4 and clip 200 keep 200 of the 250 averages.
    ''' </summary>
    Public Sub frequencysegment(Optional ByVal decimation As Integer = 1, Optional ByVal clip As Integer = 1000000000)
        With writer
            Dim endindex As Integer
            Dim tempsum, k As Integer
            ' Every row is averaged and cut on the width it had before the call.
            Dim width As Integer = .naxis2
            endindex = Math.Min(clip, width \ decimation)
            For j As Integer = 0 To .naxis1(0) - 1


                If decimation > 1 Then
                    Dim tempspec() As Short = .data(j)
                    ' Averages are written back to the front of the same array. Slot l \
                    ' decimation never lies past l, so no unread value is overwritten.
                    For l As Integer = 0 To width - decimation Step decimation
                        tempsum = 0
                        For k = l To l + decimation - 1
                            tempsum += tempspec(k)
                        Next
                        tempspec(l \ decimation) = CShort(tempsum / decimation)
                    Next
                End If


                If endindex < width Then
                    ' ReDim Preserve keeps the first endindex values, dropping extra channels and
                    ' any tail that did not fill a whole group.
                    ReDim Preserve .data(j)(endindex - 1)
                End If

            Next
            .naxis2 = CShort(Math.Min(endindex, width))
        End With

    End Sub

    ''' <summary>
    ''' Keeps rows startindex through endindex inclusive and can average each group of decimation
    ''' rows into one. Start and end times move in proportion to row position.
    ''' </summary>
    Public Sub timesegment(ByVal startindex As Integer, Optional ByVal endindex As Integer = 1000000000, Optional ByVal decimation As Integer = 1)
        With writer
            Dim tempdata() As Short
            Dim tempsum, l, k, i As Integer
            Dim span As TimeSpan = .dateend.Subtract(.dateobs)
            ' With 100 rows over one hour, endindex 75 puts the end 45 minutes after the old
            ' start, and startindex 25 puts the new start 15 minutes after it.
            .dateend = .dateobs.Add(New TimeSpan(CLng(span.Ticks * Math.Min(endindex, .naxis1(0)) / .naxis1(0))))

            ' Both times come from the original span.
            .dateobs = .dateobs.Add(New TimeSpan(CLng(span.Ticks * startindex / .naxis1(0))))


            i = 0
            ' The bound stops at the last row where a full group of decimation rows still fits.
            For j As Integer = startindex To Math.Min(endindex, .naxis1(0) - decimation) Step decimation
                tempdata = .data(j)
                If decimation > 1 Then
                    For l = 0 To .naxis2 - 1
                        tempsum = 0
                        For k = j To j + decimation - 1
                            tempsum += .data(k)(l)
                        Next
                        tempdata(l) = CShort(tempsum / decimation)
                    Next
                End If
                ' Each kept row, averaged in its own array, moves down to slot i. Since i never
                ' passes j, rows still to be read are not overwritten.
                .data(i) = tempdata

                i += 1
            Next
            ' The row count and the array shrink to the number of rows kept.
            If i < .naxis1(0) Then
                .naxis1(0) = i
                ReDim Preserve .data(.naxis1(0) - 1)
            End If
        End With
    End Sub


    Public Sub export(ByVal obs As ObservatoryData.observatory, Optional ByVal filename As String = Nothing, Optional ByVal path As String = Nothing)
        ' Export goes straight to the writer, with whatever trimming and averaging was applied.
        writer.export(obs, filename, path)
    End Sub

End Class
End Namespace
