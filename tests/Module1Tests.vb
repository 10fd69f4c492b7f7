Imports System.IO
Imports SDRPlay2RSS

''' <summary>
''' The shared text helpers that the form, the receiver and the recordings format and parse with.
''' </summary>
Public Class Module1Tests
    <Fact>
    Sub SprintfKeepsSigns()
        Assert.Equal("-5 -1.500000", sprintf("%d %f", -5, -1.5))
        ' Width 3 is narrower than the four characters of -0.2, so nothing is padded.
        Assert.Equal("-0.2", sprintf("%-3.1f", -0.2))
    End Sub

    <Fact>
    Sub U2DRewritesAFileInAnotherFolder()
        newform()
        Directory.CreateDirectory("sub")
        Dim filename As String = Path.Combine("sub", "a.txt")
        ' Lines end in LF, CR and CRLF; each must become CRLF.
        File.WriteAllText(filename, "a" & vbLf & "b" & vbCr & "c" & vbCrLf)
        U2D(filename)
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf, File.ReadAllText(filename))
        ' The rewrite must leave no cx.txt in the working folder.
        Assert.False(File.Exists("cx.txt"))
    End Sub

    <Fact>
    Sub TemplatesAndEnvironmentVariables()
        ' The quoted 000 pads 7 to three digits.
        Assert.Equal("007.png", StringTemplate("%1""000"".png", 7))
        Assert.Equal("50% off", InsertEnvironmentVariable("50% off"))
        Dim s As String = "key=value"
        ' With no ; after the =, the result is empty and s stays as it was.
        Assert.Equal("", StringBounded(s, "=", ";"))
        Assert.Equal("key=value", s)
    End Sub
End Class
