' Reads a spectrum file. The constructor parses a fixed binary header and a text block of keyword
' values, checks sizes against the bytes left, and leaves the stream at the first row. The
' spectrum property then returns one row per call in file order, decoding big-endian samples. It
' counts rows, so reading past naxis1 throws. Callers read rows after construction and call close
' when done.
Option Strict On

Imports System.IO

Namespace RSS
Partial Public Class SPSReader
    Inherits RSSBase

    Public dateobs As DateTime
    Public dateend As DateTime
    Public observatory As String
    Public location As String
    Public latitude As Double
    Public longitude As Double
    Public elevation As Double
    Public timezone As Short
    Public observer As String
    Public author As String
    Public receivercount As Integer
    Public naxis1 As Integer
    Public naxis2 As Short
    Public freqcent As Double
    Public freqspan As Double

    Private bitmax As Short
    Private bitmin As Short

    ''' <summary>
    ''' Number of rows already returned by spectrum, compared against naxis1.
    ''' </summary>
    Private currentspectrum As Integer = 0

    Friend fid As System.IO.FileStream
    Friend binReader As BinaryReader

    ''' <summary>
    ''' Fixed binary fields are read in file order; naxis1 read here is replaced by the text block
    ''' below.
    ''' </summary>
    Public Sub New(ByVal filename As String)
        fid = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim tempstring As String
        binReader = New BinaryReader(fid)
        ' A header that does not read closes the file before the error goes to the caller.
        Try
            With binReader
                tempstring = .ReadChars(10)
                ' The start and end times, in days since 30 Dec 1899.
                dateobs = DateTime.FromOADate(.ReadDouble)
                dateend = DateTime.FromOADate(.ReadDouble)
                latitude = .ReadDouble
                longitude = .ReadDouble

                ' These values and the call sign are read only to move the stream past them and
                ' are not stored.
                Dim televation As Double = .ReadDouble
                Dim tmeters As Double = .ReadDouble
                timezone = .ReadInt16
                Dim callsign As String = .ReadChars(10)
                author = New String(.ReadChars(20)).Trim
                observatory = New String(.ReadChars(20)).Trim
                location = New String(.ReadChars(40)).Trim
                naxis1 = .ReadInt16
                Dim fitsLength As Integer = .ReadInt32
                ' The length must fit in the bytes left, so ReadBytes gets the whole block.
                If fitsLength < 0 OrElse fitsLength > fid.Length - fid.Position Then
                    Throw New InvalidDataException(Me.GetType.Name & " - header length out of range.")
                End If
                Dim FITS As String = System.Text.Encoding.ASCII.GetString(.ReadBytes(fitsLength))
                ' Drops the first 4 and last 5 characters, then splits the keyword list on either
                ' separator.
                FITS = FITS.Substring(4, FITS.Length - 9)
                Dim parameters() As String = FITS.Split(Chr(255), "?"c)
                If parameters.Length < 7 Then
                    Throw New InvalidDataException(Me.GetType.Name & " - incomplete header.")
                End If
                ' Each Substring skips that keyword's fixed-width name before its value.
                naxis1 = CInt(parameters(0).Substring(6))
                Dim tfreq1 As Double = CDbl(parameters(1).Substring(4))
                Dim tfreq2 As Double = CDbl(parameters(2).Substring(3))
                ' For example, 15 and 25 give a centre of 20 and a span of 10.
                freqcent = 0.5 * (tfreq1 + tfreq2)
                freqspan = tfreq2 - tfreq1
                naxis2 = CShort(CInt(parameters(3).Substring(5)))
                ' RCVR is the receiver type; DUALSPECFILE tells two receivers from one.
                receivercount = If(CBool(parameters(4).Substring(12)), 2, 1)
                ' One row takes 2 bytes per channel per receiver. The product is computed in Long
                ' so it cannot overflow, and at least one row must remain.
                If naxis2 < 0 OrElse receivercount < 0 OrElse 2L * receivercount * naxis2 > fid.Length - fid.Position Then
                    Throw New InvalidDataException(Me.GetType.Name & " - spectrum size out of range.")
                End If

                c = CType(CInt(parameters(6).Substring(8)), ColorRes)


            End With
        Catch
            fid.Close()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' A passed array is filled in place. It must hold receivercount times naxis2 values, because
    ''' the byte copies below assume that size.
    ''' </summary>
    Public ReadOnly Property spectrum(Optional ByVal data() As Short = Nothing) As Short()
        Get
            If currentspectrum < naxis1 Then
                Dim tdata() As Short
                If data Is Nothing Then
                    ReDim tdata(receivercount * naxis2 - 1)
                Else
                    tdata = data
                End If

                For i As Integer = 0 To tdata.Length - 1
                    tdata(i) = binReader.ReadInt16
                Next

                ' Static, so the byte buffer is sized on the first call and reused for every later
                ' row.
                Static tempdata(2 * receivercount * naxis2 - 1) As Byte
                Buffer.BlockCopy(tdata, 0, tempdata, 0, 2 * receivercount * naxis2)
                ' On a little-endian machine, reversing all bytes turns each sample from
                ' big-endian into native order. It also reverses sample order, so the row's last
                ' channel comes first.
                Array.Reverse(tempdata)
                Buffer.BlockCopy(tempdata, 0, tdata, 0, 2 * receivercount * naxis2)
                ' Every row ends with FE FE.
                binReader.ReadBytes(2)


                currentspectrum += 1

                Return tdata
            Else
                Throw New ArgumentException(sprintf("%s.spectrum - ran out of spectra.", Me.GetType.Name))
            End If

        End Get
    End Property

    Public Sub close()
        fid.Flush()
        fid.Close()
        binReader.Close()
    End Sub

End Class
End Namespace
