Imports System.Math

Module Module1
    ''' <summary>
    ''' Collects the first n letters a-z in either case, skipping everything else; "3-band FM" with
    ''' n = 3 gives "ban". s must contain at least n letters, or Substring throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Function StringFirstLetters(ByRef s As String, ByRef n As Integer) As String
        Dim i As Integer = 0
        StringFirstLetters = ""
        Do
            While Not (Microsoft.VisualBasic.Asc(s.Substring(i, 1).ToLower) >= Microsoft.VisualBasic.Asc("a") _
            And Microsoft.VisualBasic.Asc(s.Substring(i, 1).ToLower) <= Microsoft.VisualBasic.Asc("z"))
                i = i + 1
            End While
            StringFirstLetters = StringFirstLetters & s.Substring(i, 1)
            i = i + 1
        Loop While Len(StringFirstLetters) <> n
        Return StringFirstLetters
    End Function

    ''' <summary>
    ''' Replaces every occurrence and recurses only on the text after each match, so v is never
    ''' rescanned. u must not be empty, because IndexOf("") is 0 and the recursion would not end.
    ''' </summary>
    Function StringReplace(ByRef s As String, ByRef u As String, ByRef v As String) As String
        If s.IndexOf(u) >= 0 Then
            Return Left(s, s.IndexOf(u)) + v + StringReplace(s.Substring(s.IndexOf(u) + Len(u)), u, v)
        Else
            Return s
        End If
    End Function


    ''' <summary>
    ''' Take a substring from the beginning of a string, removing it.
    ''' </summary>
    ''' <param name="l">The string to extract characters from. The extracted characters are removed from the original string.</param>
    ''' <param name="n">The number of characters to extract.</param>
    ''' <returns>The first n characters of the original string, trimmed; the original string keeps the remainder.
    ''' If the received string has no more than n characters, the whole string is returned trimmed and the original becomes empty.</returns>
    Function StringTake(ByRef l As String, ByRef n As Integer) As String
        ' The returned part is trimmed and may be shorter than n; the remainder left in l is not
        ' trimmed.
        If l.Length > n Then
            StringTake = l.Substring(0, n).Trim()
            l = l.Substring(n)
        Else
            StringTake = l.Trim()
            l = ""
        End If
    End Function

    ''' <summary>
    ''' Capitalises each word and lowercases the rest. Space, period, comma and underscore separate
    ''' words and are kept: "HELLO world.FOO" gives "Hello World.Foo".
    ''' </summary>
    Function adjustcase(ByRef a As String) As String
        Dim n As Integer
        n = a.Length - 1

        If n > 0 Then

            Dim blank, period, comma, underscore As Integer
            blank = a.IndexOf(" ")
            period = a.IndexOf(".")
            comma = a.IndexOf(",")
            underscore = a.IndexOf("_")

            If Not blank < 0 Then n = Min(n, blank)
            If Not period < 0 Then n = Min(n, period)
            If Not comma < 0 Then n = Min(n, comma)
            If Not underscore < 0 Then n = Min(n, underscore)

            ' n equal to the last index means no separator occurs before the final character.
            If n < 0 Or n = a.Length - 1 Then
                If a.Length > 1 Then
                    adjustcase = (a.Substring(0, 1).ToUpper + a.Substring(1).ToLower)
                Else
                    adjustcase = (a.ToUpper)
                End If
            Else
                ' A leading separator is copied unchanged and the rest is handled recursively.
                If n = 0 Then
                    adjustcase = a.Substring(0, 1) + adjustcase(a.Substring(1))
                Else
                    ' Substring(1, n) ends with the separator at position n, so the separator
                    ' stays in the lowercased part.
                    adjustcase = (a.Substring(0, 1).ToUpper() + _
                    a.Substring(1, n).ToLower + _
                    adjustcase(a.Substring(n + 1)))
                End If
            End If
        Else
            adjustcase = a.ToUpper
        End If
    End Function

    ''' <summary>
    ''' Removes every occurrence of the single character ch by recursing on the tail after each
    ''' match.
    ''' </summary>
    Function removechars(ByRef s As String, ByRef ch As String) As String
        Dim p As Integer
        p = s.IndexOf(ch)
        If p < 0 Then
            Return s
        ElseIf p = s.Length - 1 Then
            Return s.Substring(0, p)
        Else
            Return s.Substring(0, p) & removechars(s.Substring(p + 1), ch)
        End If
    End Function

    ''' <summary>
    ''' Returns the case-adjusted text before the first period, so "report.txt" gives "Report".
    ''' Without a period, s comes back unchanged and is not case-adjusted.
    ''' </summary>
    Function noperiod(ByRef s As String) As String
        Dim p As Integer
        p = s.IndexOf(".")
        If p >= 0 Then
            Return adjustcase(s.Substring(0, p))
        Else
            Return s
        End If
    End Function

    ''' <summary>
    ''' Returns the text after the last "/" ("a/b/c" gives "c"); a trailing slash gives "".
    ''' Backslashes are not treated as separators.
    ''' </summary>
    Function LastSlash(ByRef s As String) As String
        If s.IndexOf("/") >= 0 Then
            If s.Length > s.IndexOf("/") Then
                Return LastSlash(s.Substring(s.IndexOf("/") + 1))
            Else
                Return ""
            End If
        Else
            Return s
        End If
    End Function

    ''' <summary>
    ''' Rewrites the file byte by byte so that every lone LF and lone CR becomes CRLF, and existing
    ''' CRLF pairs stay as they are. The work file "cx.txt" is resolved against the current
    ''' directory, so pushdir affects where it goes.
    ''' </summary>
    Sub U2D(ByRef filename As String)
        Dim i1, i2 As Integer
        Dim b1, b2, b3, b4 As Byte
        Dim k As Integer
        i1 = FreeFile()
        FileOpen(i1, filename, OpenMode.Binary)
        i2 = FreeFile()
        FileOpen(i2, "cx.txt", OpenMode.Binary)
        For k = 1 To LOF(i1)
            b3 = 13
            b4 = 10
            FileGet(i1, b1)
            ' b2 holds the previous byte. A CR is inserted before an LF that was not preceded by
            ' one.
            If b1 = b4 And Not b2 = b3 Then
                FilePut(i2, b3)
            End If
            ' An LF is inserted after a CR that is not followed by one; a CR at the very end of
            ' the file stays alone.
            If b2 = b3 And Not b1 = b4 Then
                FilePut(i2, b4)
            End If
            FilePut(i2, b1)
            b2 = b1
        Next
        FileClose(i1, i2)
        ' The original is deleted before the move, so between these two calls only cx.txt holds
        ' the data.
        My.Computer.FileSystem.DeleteFile(filename)
        My.Computer.FileSystem.MoveFile("cx.txt", filename)
    End Sub

    ''' <summary>
    ''' Extract the contents of a tag in s
    ''' </summary>
    ''' <param name="s">String to search in</param>
    ''' <param name="tag">Tag</param>
    ''' <param name="discard">True (default value) to remove that portion of s and keep only the remainder past the end tag </param>
    ''' <returns>The contents of the requested tag, stripped of leading and trailing whitespace</returns>
    Function XMLTag(ByRef s As String, ByVal tag As String, Optional ByVal discard As Boolean = True) As String
        Dim p1, p2 As Integer
        Dim ans As String

        If s.IndexOf("<" + tag + ">") >= 0 Then
            p1 = s.IndexOf("<" + tag + ">")
            If p1 < 0 Then
                Throw New ArgumentException("StringFunctions.XMLTag - start tag not found: " & tag)
            End If
            p1 = p1 + ("<" + tag + ">").Length
            p2 = s.IndexOf("</" + tag + ">")
            If p2 < 0 Then
                Throw New ArgumentException("StringFunctions.XMLTag - end tag not found: " & tag)
            End If

            ans = s.Substring(p1, p2 - p1).Trim()
            If discard Then
                s = s.Substring(p2 + ("</" + tag + ">").Length)
            End If
        Else
            ' A missing tag gives "" and leaves s as it is, so the tags after it are still found.
            ans = ""
        End If
        ' One pass: "\\" gives a backslash and "\n" a line feed, so "a\\b\n" gives "a\b" followed by
        ' LF and "a\\n" gives "a\n".
        ans = System.Text.RegularExpressions.Regex.Replace(ans, "\\([\\n])", Function(m) If(m.Groups(1).Value = "n", Microsoft.VisualBasic.ControlChars.Lf, "\"))
        Return ans
    End Function

    ''' <summary>
    ''' Enclose a string within a specified XML tag
    ''' </summary>
    ''' <param name="s">String to enclose</param>
    ''' <param name="tag">Tag to enclose around that String</param>
    ''' <returns>The Output string has had the form of <paramref>tag</paramref> inserted at both the beginning and the ending of the String <paramref>s</paramref>.</returns>
    Function XMLEnclose(ByRef s As String, ByRef tag As String) As String
        ' Neither s nor tag is escaped, so markup characters inside s are passed through as they
        ' are.
        Return "<" + tag + ">" + s + "</" + tag + ">"
    End Function

    ''' <summary>
    ''' Returns a substring that begins with the string <paramref>after</paramref> and ends with the string <paramref>before</paramref>
    ''' </summary>
    ''' <param name="s">String to look in. Must contain <paramref>after</paramref>, but not necessarily <paramref>before</paramref>.</param>
    ''' <param name="after">Substring to look for at beginning of returned String</param>
    ''' <param name="before">Substring to look for at end of returned String</param>
    ''' <param name="discard">True (default value) to remove that portion of the string <paramref>s</paramref> and keep only the remainder past the string <paramref>before</paramref></param>
    ''' <returns>The portion of s between the first occurrence of <paramref>after</paramref> and the first subsequent occurrence of <paramref>before</paramref> (not including those two strings in the extracted portion)</returns>
    Function StringBounded(ByRef s As String, ByVal after As String, ByVal before As String, Optional ByVal discard As Boolean = True) As String
        Dim a As String
        Dim t As String
        ' An empty after means reading starts at the beginning of s, and an empty before means
        ' reading runs to the end.
        If IsNothing(s) OrElse s = "" Then
            Return ""
        End If
        t = s
        If Not after = "" Then
            If t.Contains(after) Then
                t = t.Substring(t.IndexOf(after) + after.Length)
            Else
                ' A missing start string returns "" and leaves s untouched, even with discard.
                Return ""
            End If
        End If
        If Not before = "" Then
            If t.Contains(before) Then
                a = t.Substring(0, t.IndexOf(before))
                t = t.Substring(t.IndexOf(before) + before.Length)
            Else
                ' A missing end string, like a missing start string, returns "" and leaves s
                ' untouched.
                Return ""
            End If
        Else
            ' With before empty, discard leaves s holding the text after the start string rather
            ' than emptying it.
            a = t
        End If
        If discard Then
            s = t
        End If
        Return a
    End Function

    ''' <summary>
    ''' Create a string from a template
    ''' </summary>
    ''' <param name="temp">Template, containing %1 followed by a .NET numeric format string in double quotes.
    ''' Anything after a question mark following the closing quote is dropped.</param>
    ''' <param name="i">Integer values to be inserted into the string; the first one is formatted with the format string that follows %1.</param>
    ''' <returns>Template with the integer value substituted</returns>
    Function StringTemplate(ByVal temp As String, ByVal ParamArray i() As Integer) As String
        Dim s() As String
        Dim f() As String
        s = temp.Split(New String() {"%1"""}, System.StringSplitOptions.None)
        f = s(1).Split(CChar(""""))
        Return s(0) + i(0).ToString(f(0)) + f(1).Split(New Char() {CChar("?")})(0)
    End Function

    ''' <summary>
    ''' Return the lower and upper limits of an Integer iteration specified as: ?begin:end
    ''' For no iteration, return the empty array
    ''' </summary>
    ''' <param name="temp">Template</param>
    ''' <returns>A 2-element array containing startiteration,stopiteration if the template specifies an iteration of integers
    '''          from startiteration to stopiteration, inclusive. Otherwise, return the 0-element array.</returns>
    Function StringIterationLimits(ByVal temp As String) As Integer()
        Dim s() As String

        s = temp.Split(New Char() {CChar("?")})
        If s.GetLength(0) > 1 Then
            s = s(1).Split(New Char() {CChar(":")})
            If s.GetLength(0) > 1 Then
                Dim r(1) As Integer
                r(0) = Val(s(0))
                r(1) = Val(s(1))
                Return r
            End If
            Return New Integer() {}
        End If
        Return New Integer() {}
    End Function

    ''' <summary>
    ''' Replace an environment variable in a specified string
    ''' </summary>
    ''' <param name="s">String to search for an environment variable enclosed by two % signs.</param>
    ''' <returns>String s is returned, with those two % signs and the text between them replaced by the appropriate string to which the environment variable expands. If no text is enclosed by % signs, the unchanged string s is returned.</returns>
    Function InsertEnvironmentVariable(ByVal s As String) As String
        Dim v As String
        Dim e As String
        v = StringBounded(s, "%", "%", False)
        If Not v = "" Then
            e = "%" + v + "%"
            Return StringReplace(s, e, Environ(v))
        End If
        Return s
    End Function

    ''' <summary>
    ''' This is a module-level stack shared by every caller, and each popdir restores the directory
    ''' of the matching pushdir.
    ''' </summary>
    Dim directorystack() As String = {}
    Sub pushdir(ByVal dir As String)
        Dim l As Integer = directorystack.GetLength(0)
        ReDim Preserve directorystack(0 To l)
        directorystack(l) = My.Computer.FileSystem.CurrentDirectory
        ' The current directory is pushed even when dir is Nothing, so push/pop pairs stay
        ' balanced.
        If Not IsNothing(dir) Then My.Computer.FileSystem.CurrentDirectory = InsertEnvironmentVariable(dir)
    End Sub
    ''' <summary>
    ''' Each call must follow a pushdir; on an empty stack, index l - 1 is -1 and throws.
    ''' </summary>
    Sub popdir()
        Dim l As Integer = directorystack.GetLength(0)
        If Not IsNothing(directorystack(l - 1)) Then
            My.Computer.FileSystem.CurrentDirectory = directorystack(l - 1)
        End If
        Select Case l
            Case 1
                ' ReDim to -1 leaves an empty array, so the next push starts again at index 0.
                ReDim directorystack(-1)
            Case Else
                ReDim Preserve directorystack(0 To l - 2)
        End Select
    End Sub

    ''' <summary>
    ''' Formats only the first "%". The nearest d, h, x or o after it ends the specifier, and the
    ''' text between them is the width, padded with padchar: ("img%04d.png", 7) gives "img0007.png".
    ''' h and x give lowercase hex, and o throws ArgumentException.
    ''' </summary>
    Function CFormatting(ByVal s As String, ByVal val As Integer, Optional ByVal padchar As Char = CChar("0")) As String
        Dim letter As String
        Dim ichar As Integer
        Dim dpos() As Integer
        Dim digits As Integer
        Dim mi As Integer
        Dim p As Integer = s.IndexOf("%"c)
        If p < 0 Then
            Return s
        Else
            Dim before, after, fmt As String
            Dim spec As String = s.Substring(p)
            dpos = {spec.IndexOf("d"c), spec.IndexOf("h"c), spec.IndexOf("x"c), spec.IndexOf("o"c)}
            digits = 1000000
            ichar = -1
            For mi = 0 To dpos.Length - 1
                ' A position of 0 is the "%" itself, so only later positions count.
                If dpos(mi) > 0 Then
                    If digits > dpos(mi) Then
                        ichar = mi
                        digits = dpos(mi)
                    End If
                End If
            Next
            If ichar < 0 Then
                Return s
            End If
            letter = spec.Substring(digits, 1)
            before = s.Substring(0, p)
            Try
                after = s.Substring(p + digits + 1)
            Catch ex As ArgumentOutOfRangeException
                after = ""
            End Try
            Select Case letter
                Case "d"
                    fmt = val.ToString
                Case "h", "x"
                    fmt = Format(val, "x")
                Case Else
                    Throw New ArgumentException("Scripting.CFormatting - invalid or no formatting character: " + letter)
            End Select
            ' digits is the letter's offset from "%"; 1 means no width was given.
            Select Case digits
                Case 1
                Case Else
                    ' The width text must parse as an integer. PadLeft never truncates a longer
                    ' value.
                    Dim width As Integer = CInt(spec.Substring(1, dpos(ichar) - 1))
                    fmt = fmt.PadLeft(width, padchar)
            End Select
            Return before + fmt + after
        End If
    End Function

    ''' <summary>
    ''' Work similarly to the c-language printf command, for the most common options:
    ''' </summary>
    ''' <param name="formatstring">Specify with C-style description of what the construed string is to look like. May contain the following formatting indicators:
    ''' %nd or %ni: decimal representation of the integer or long integer value, with leading flags and 0 or more spaces
    ''' %nh or %nx: lower-case hexadecimal representation of the integer or long integer value, with leading flags and 0 or more spaces
    ''' %nH or %nX: upper-case hexadecimal representation of the integer or long integer value, with leading flags and 0 or more spaces
    ''' %no: octal representation of the integer value, with leading flags and 0 or more spaces
    ''' %s: String, with leading flags and 0 or more spaces
    ''' %a.bf: Format to b places to the right of the decimal point. If no flags are specified, it defaults to %f for .000000
    ''' 
    ''' The character % may be written as \p
    ''' n is a positive number, the minimum length of the string to be displayed. Leading flags count as part of the string. If not enough space to pad left, n is ignored.
    ''' </param>
    ''' <param name="values">Values to be plugged in to the formatstring in order, corresponding to formatting indicators in the formatstring above.
    ''' If values has too few elements, stop substituting formats at the last values element provided.
    ''' </param>
    ''' <returns>String formatstring with appropriate values plugged in</returns>
    Function sprintf(ByVal formatstring As String, ByVal ParamArray values() As Object) As String
        ' Splitting on "%" means a literal percent must be written as \p, which is converted only
        ' after substitution. Iteration stops at whichever runs out first, segments or values.
        Dim a() As String = formatstring.Split(New Char() {CChar("%")})
        If a.Length < 2 Then Return formatstring

        Dim s As String = a(0)
        Dim i As Integer
        For i = 1 To Min(a.Length, UBound(values) + 2) - 1
            ' Static arrays are created once and shared by all calls. The earliest letter in a
            ' segment wins, so their order here does not matter.
            Static fmts() As Char = {CChar("d"), CChar("i"), CChar("h"), CChar("x"), CChar("H"), CChar("X"), CChar("o"), CChar("s"), CChar("f")}

            Dim w As String = a(i)
            Dim digits As Integer = 1000000
            Dim dpos As Integer = -1
            Dim mi As Integer
            For mi = 0 To fmts.Length - 1
                Dim d As Integer = w.IndexOf(fmts(mi))
                If d >= 0 Then
                    If digits > d Then
                        dpos = mi
                        digits = d
                    End If
                End If
            Next
            ' A segment with no format letter abandons all substitution and returns formatstring
            ' unchanged.
            If dpos < 0 Then Return formatstring
            Dim formatchar As Char = fmts(dpos)
            Dim flagstring As String = Nothing
            Dim zeroflag As Boolean = False
            Dim plusflag As Boolean = False
            ' True means right-aligned (padded on the left); a "-" flag sets it False for left
            ' alignment.
            Dim minusflag As Boolean = True
            Dim lengthwanted As Integer = 1
            Dim decimalplaces As Integer = -1
            If digits > 0 Then
                flagstring = w.Substring(0, digits)
                plusflag = flagstring.Contains("+")
                minusflag = Not flagstring.Contains("-")
                Dim ls As String = flagstring.Replace("+", "").Replace("-", "").Replace(" ", "").Replace("#", "")
                If ls.StartsWith("0") Then
                    zeroflag = True
                End If
                If Not ls = "" Then
                    ' Floor drops the precision part, so "6.2" gives width 6. With zero padding, a
                    ' "+" flag reduces the padded width by one to leave room for the sign.
                    lengthwanted = Floor(CDbl(ls))
                End If
                If plusflag AndAlso zeroflag Then
                    lengthwanted -= 1
                End If
                If ls.Contains(".") Then
                    decimalplaces = CInt(ls.Substring(ls.IndexOf("."c) + 1))
                End If
            End If
            ' otherstring is the literal text following the format letter in this segment.
            Dim otherstring As String = w.Substring(digits + 1)
            Dim field As String = ""
            Dim prepend As String = ""
            Select Case formatchar
                Case CChar("d"), CChar("i")
                    ' Only the magnitude is formatted here; any sign is added below, after zero
                    ' padding.
                    Dim lv As Long = Abs(CLng(values(i - 1)))
                    field = lv.ToString
                Case CChar("H"), CChar("X"), CChar("h"), CChar("x")
                    field = Hex(CLng(values(i - 1)))
                    If formatchar = CChar("x") OrElse formatchar = CChar("h") Then
                        field = field.ToLower
                    End If
                    If flagstring IsNot Nothing AndAlso flagstring.Contains("#") Then
                        Select Case formatchar
                            Case CChar("x"), CChar("X")
                                prepend = "0x"
                            Case CChar("h"), CChar("H")
                                prepend = "&h"
                        End Select
                    End If
                Case CChar("o")
                    field = Oct(CInt(values(i - 1)))
                Case CChar("s")
                    field = values(i - 1)
                Case CChar("f")
                    If flagstring Is Nothing Then
                        Dim av As Double = Abs(CDbl(values(i - 1)))
                        field = av.ToString("0.000000")
                    Else
                        Dim pattern As String = "0."
                        If decimalplaces > 0 Then
                            Dim decimaldigits As Integer = CInt(flagstring.Substring(flagstring.IndexOf("."c) + 1))
                            pattern = pattern & Space(decimalplaces).Replace(CChar(" "), CChar("0"))
                        End If
                        Dim av As Double = Abs(CDbl(values(i - 1)))
                        field = av.ToString(pattern)
                    End If
            End Select
            ' Zero padding happens before the sign is added, so ("%05d", -42) gives "-00042".
            If zeroflag Then
                field = field.PadLeft(lengthwanted, CChar("0"))
            End If
            field = prepend & field
            ' d, i and f formatted only the magnitude above, so they get their sign with or without
            ' flags.
            If digits > 0 OrElse "dif".Contains(formatchar) Then
                ' String values never get a sign.
                If Not values(i - 1).GetType.Name = "String" Then
                    If values(i - 1) < 0 Then
                        field = "-" & field
                    ElseIf plusflag Then
                        If CDbl(values(i - 1)) >= 0 Then
                            field = "+" & field
                        End If
                    End If
                End If

            End If

            If Not zeroflag Then
                If minusflag Then
                    ' ("%+6.2f", 3.14159) reaches this point as "+3.14" with width 6 and becomes
                    ' " +3.14".
                    field = field.PadLeft(lengthwanted)
                Else
                    field = field.PadRight(lengthwanted)
                End If
            End If
            s &= (field & otherstring)
        Next

        ' Escapes are replaced after substitution, so they also act inside inserted %s values.
        ' "\n" becomes CR LF and "\c" becomes a bare CR.
        Static escapes() As String = New String() {"\a", "\b", "\f", "\n", "\c", "\t", "\v", "\p"}
        Static chars() As String = New String() {Chr(7), ControlChars.Back, ControlChars.FormFeed, ControlChars.NewLine,
                                             ControlChars.Cr, ControlChars.Tab, ControlChars.VerticalTab, "%"}
        Dim j As Integer
        For j = 0 To escapes.Length - 1
            If s.Contains(escapes(j)) Then s = s.Replace(escapes(j), chars(j))
        Next

        Return s
    End Function

    Sub printf(ByVal formatstring As String, ByVal ParamArray data() As Object)
        ' data is passed on as one array, which fills sprintf's ParamArray directly. Output goes
        ' to Debug listeners only.
        Debug.Print(sprintf(formatstring, data))
    End Sub
End Module
