''' <summary>
''' A Windows Forms dialog that holds an observatory's settings: observer, site, coordinates, time
''' zone, email, and a selection of SID transmitters with span and background text. Settings are
''' read from and written to ASCII .obs files of tagged values. loadconfig fills both the public
''' data structure and the text boxes, saveconfig writes mostly from the boxes, and ds copies the
''' boxes back into data. Closing the form only hides it and writes ObservatoryLast.obs, which the
''' constructor loads by default. The filelast field carries the current file name between load,
''' save and close.
''' </summary>
Public Class ObservatoryData
    Public Structure observatory
        Public observer As String
        Public f As String
        Public location As String
        Public latitude As Double
        Public longitude As Double
        Public timezone As Integer
        Public email As String
        Public banner0 As String
        Public banner1 As String
        Public antennatype As String
        Public antennaazimuth As String
        Public antennaelevation As String
        Public antennapolarization0 As String
        Public antennapolarization1 As String
    End Structure
    ''' <summary>
    ''' Bare file name, with no folder, of the file last loaded or saved by the user; it is joined
    ''' with path to build full names.
    ''' </summary>
    Private filelast As String
    Public data As observatory
    Public path As String
    ''' <summary>
    ''' SIDtransmitters and SIDfreqs are paired by index, and both hold 38 entries. A list box index
    ''' selects the name and also the frequency in sidfreqlist, so both arrays must keep the same
    ''' order.
    ''' </summary>
    Private SIDtransmitters() As String
    Private SIDfreqs() As Double
    Public Sub New(Optional ByVal p As String = Nothing, Optional ByVal fn As String = "ObservatoryLast.obs")
        MyBase.New()
        SIDtransmitters = {"VTXI", "JXN", "VTX2", "SAQ", "RDL", "VTX3", "VTX4", "GBZ", "NWC", "ICV", "FTA", "NPM", "HWU", "GQD", "NDT", "DHO38", "NAA", "NLK", "unid25", "NML", "TBB", "NRK/TFK", "JJY(-40)", "SRC", "NAU", "NSY", "SXA", "GYW1", "MSF", "WWVB", "JJY(-60)", "FUG", "FUE", "BPC", "CFH", "DCF77", "CYN2", "Sun (20.4 MHz)"}
        SIDfreqs = {16300.0, 16400.0, 17000.0, _
                    17200.0, 18100.0, 18200.0, 19200.0, 19580.0, _
                    19800.0, 20270.0, 16800.0, 21400.0, 15100.0, _
                    22100.0, 22200.0, 23400.0, 24000.0, 24800.0, 25000.0, 25200.0, 26700.0, 37500.0, 40000.0, 40400.0, _
                    40800.0, 45900.0, 49000.0, 51950.0, 60000.0, 60000.0, 60000.0, 62600.0, 65800.0, 68500.0, 73600.0, 77500.0, 81000.0, 20400000.0}
        ' Add any initialization after the InitializeComponent() call.
        InitializeComponent()

        ' The list box items come from SIDtransmitters in order, so a selected index maps directly
        ' to SIDfreqs.
        SIDTransmittersListBox.Items.AddRange(SIDtransmitters)

        If Not String.IsNullOrEmpty(fn) Then
            filelast = fn
        End If
        If Not String.IsNullOrEmpty(p) Then
            path = p
            ' With a folder given, the default name resolves inside it, for example that folder
            ' joined with ObservatoryLast.obs; otherwise fn stays as given.
            fn = My.Computer.FileSystem.CombinePath(path, filelast)
        End If
        Try
            ' A missing file makes loadconfig open a file dialog, so a first run asks the user for
            ' a file. Any exception is swallowed, which leaves the defaults in place.
            loadconfig(fn)
        Catch

        End Try
    End Sub
    Public Sub loadconfig(Optional ByVal filename As String = Nothing)
        ' Without a usable file name, the user picks one. Cancelling leaves the data and boxes
        ' unchanged.
        If String.IsNullOrEmpty(filename) OrElse Not My.Computer.FileSystem.FileExists(filename) Then
            Dim dialog As New OpenFileDialog
            dialog.CheckFileExists = True
            dialog.Filter = "Config files|*.obs"
            dialog.Title = "Observatory data"
            dialog.InitialDirectory = path
            dialog.RestoreDirectory = True
            If dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim fileinfo = My.Computer.FileSystem.GetFileInfo(dialog.FileName)
                filename = dialog.FileName
                path = fileinfo.DirectoryName
            Else
                Exit Sub
            End If
        End If
        If Not String.IsNullOrEmpty(filename) Then
            If My.Computer.FileSystem.FileExists(filename) Then
                ' Only the bare name is kept in filelast, and the read uses that name joined with
                ' path.
                filelast = My.Computer.FileSystem.GetName(filename)
                If Not String.IsNullOrEmpty(path) Then
                    filename = My.Computer.FileSystem.CombinePath(path, filelast)
                Else
                    filename = filelast
                End If
                Dim dt = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.ASCII)
                ' Each tag has its own Try, so an absent tag or a failed conversion leaves that
                ' field's previous value and does not stop the other fields from loading.
                Try
                    data.observer = XMLTag(dt, "observer")
                Catch
                End Try
                Try
                    data.f = XMLTag(dt, "observatory")
                Catch
                End Try
                Try
                    data.location = XMLTag(dt, "location")
                Catch
                End Try
                Try
                    ' The tag text is converted implicitly to Double here; text that does not
                    ' convert is caught and the old latitude stays.
                    data.latitude = XMLTag(dt, "latitude")
                Catch
                End Try
                Try
                    data.longitude = XMLTag(dt, "longitude")
                Catch
                End Try
                Try
                    data.timezone = XMLTag(dt, "timezone")
                Catch
                End Try

                Try
                    data.email = XMLTag(dt, "email")
                Catch
                End Try
                Try
                    data.banner0 = XMLTag(dt, "banner0")
                Catch
                End Try
                Try
                    data.banner1 = XMLTag(dt, "banner1")
                Catch
                End Try
                Try
                    data.antennaazimuth = XMLTag(dt, "antennaazimuth")
                Catch
                End Try
                Try
                    data.antennaelevation = XMLTag(dt, "antennaelevation")
                Catch
                End Try
                Try
                    data.antennapolarization0 = XMLTag(dt, "antennapolarization0")
                Catch
                End Try

                Try
                    data.antennapolarization1 = XMLTag(dt, "antennapolarization1")
                Catch
                End Try

                ' The boxes show data, so a field that failed to load displays its earlier value.
                ObserverBox.Text = data.observer
                ObservatoryBox.Text = data.f
                LocationBox.Text = data.location
                LatitudeBox.Text = data.latitude
                LongitudeBox.Text = data.longitude
                TimeZoneBox.Text = data.timezone

                EmailTextBox.Text = data.email

                ' Span and background share this Try with the transmitter indices, so a bad index
                ' skips them too, and selections added before the failure stay. A missing tag, as
                ' saved with no transmitter selected, selects none.
                Try
                    SIDTransmittersListBox.SelectedIndices.Clear()
                    Dim indexlist As String = XMLTag(dt, "sidtransmitters")
                    Dim indices() As String = indexlist.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each index In indices
                        SIDTransmittersListBox.SelectedIndices.Add(CInt(index))
                    Next

                    SIDSpanBox.Text = XMLTag(dt, "sidspan", True)
                    SIDBGBox.Text = XMLTag(dt, "sidbg", True)
                Catch

                End Try
                ' ds reads the boxes back into data, so data ends up matching what the form now
                ' shows.
                ds()
                Me.Text = sprintf("%s - %s", Me.Name, filename)
            End If
        End If
    End Sub
    Public Sub saveconfig(Optional ByVal filename As String = Nothing)
        ' An empty name opens a Save dialog, and only the bare name is taken from it. path becomes
        ' the chosen folder, and the two are joined below.
        If String.IsNullOrEmpty(filename) Then
            Dim dialog As New SaveFileDialog()
            dialog.CheckFileExists = True
            dialog.Filter = "observatory files|*.obs"
            dialog.Title = "Save observatory"
            dialog.CheckFileExists = 0
            dialog.AddExtension = True
            dialog.InitialDirectory = path
            If dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim fileinfo = My.Computer.FileSystem.GetFileInfo(dialog.FileName)
                filename = fileinfo.Name
                path = fileinfo.DirectoryName
            Else
                Exit Sub
            End If
        End If
        If Not String.IsNullOrEmpty(filename) Then
            Dim content = ""
            content &= XMLEnclose(ObserverBox.Text, "observer") & vbCrLf
            content &= XMLEnclose(ObservatoryBox.Text, "observatory") & vbCrLf
            content &= XMLEnclose(LocationBox.Text, "location") & vbCrLf
            content &= XMLEnclose(LatitudeBox.Text, "latitude") & vbCrLf
            content &= XMLEnclose(LongitudeBox.Text, "longitude") & vbCrLf
            content &= XMLEnclose(TimeZoneBox.Text, "timezone") & vbCrLf
            content &= XMLEnclose(EmailTextBox.Text, "email") & vbCrLf
            ' The banner and antenna fields have no boxes on this form. They are written only when
            ' non-Nothing, so values that came from a loaded file are passed on unchanged.
            If data.banner0 IsNot Nothing Then
                content &= XMLEnclose(data.banner0, "banner0") & vbCrLf
            End If
            If data.banner1 IsNot Nothing Then
                content &= XMLEnclose(data.banner1, "banner1") & vbCrLf
            End If
            If data.antennaazimuth IsNot Nothing Then
                content &= XMLEnclose(data.antennaazimuth, "antennaazimuth") & vbCrLf
            End If
            If data.antennaelevation IsNot Nothing Then
                content &= XMLEnclose(data.antennaelevation, "antennaelevation") & vbCrLf
            End If
            If data.antennapolarization0 IsNot Nothing Then
                content &= XMLEnclose(data.antennapolarization0, "antennapolarization0") & vbCrLf
            End If
            If data.antennapolarization1 IsNot Nothing Then
                content &= XMLEnclose(data.antennapolarization1, "antennapolarization1") & vbCrLf
            End If
            ' filelast becomes the name just written. FormClosing restores it afterwards so that
            ' its own save does not change it.
            filelast = My.Computer.FileSystem.GetName(filename)
            If Not String.IsNullOrEmpty(path) Then
                filename = My.Computer.FileSystem.CombinePath(path, filelast)
            Else
                filename = filelast
            End If
            Dim indexes = SIDTransmittersListBox.SelectedIndices
            ' Selected indices are joined as text, for example indices 3, 8 and 12 give "3,8,12".
            ' With nothing selected the tag is left out.
            If indexes.Count > 0 Then
                Dim indexlist As String = indexes(0).ToString
                Dim tmp As Integer
                For tmp = 1 To indexes.Count - 1
                    indexlist &= "," & indexes(tmp).ToString
                Next
                content &= XMLEnclose(indexlist, "sidtransmitters") & vbCrLf
            End If
            content &= XMLEnclose(SIDSpanBox.Text, "sidspan") & vbCrLf
            content &= XMLEnclose(SIDBGBox.Text, "sidbg") & vbCrLf
            ' False overwrites any existing file. ASCII encoding keeps only ASCII characters.
            My.Computer.FileSystem.WriteAllText(filename, content, False, System.Text.Encoding.ASCII)
            Me.Text = sprintf("%s - %s", Me.Name, filename)
        End If
    End Sub
    Private Sub LoadToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LoadToolStripMenuItem.Click
        loadconfig()
    End Sub
    Private Sub SaveToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveToolStripMenuItem.Click
        ' When no file has been loaded or saved yet, filelast is empty and the Save dialog opens.
        saveconfig(filelast)
    End Sub

    Private Sub SaveAsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveAsToolStripMenuItem.Click
        saveconfig()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        ObservatoryData_FormClosing(Nothing, Nothing)
    End Sub

    Private Sub ExitToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExitToolStripMenuItem1.Click
        ds()
        Me.Visible = False
    End Sub
    Public Sub ds()
        Try
            ' A box that does not convert is skipped, and data keeps its previous number.
            data.latitude = CDbl(LatitudeBox.Text)
        Catch

        End Try
        Try
            data.longitude = CDbl(LongitudeBox.Text)
        Catch

        End Try
        Try
            data.timezone = CInt(TimeZoneBox.Text)
        Catch

        End Try
        Try
            data.observer = ObserverBox.Text
        Catch

        End Try
        Try
            data.f = ObservatoryBox.Text
        Catch

        End Try
        Try
            data.location = LocationBox.Text
        Catch

        End Try
        Try
            data.email = EmailTextBox.Text
        Catch

        End Try
    End Sub
    Public Sub ObservatoryData_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Hiding the form raises VisibleChanged, which also calls ds. Cancelling the close keeps
        ' the form alive so other code can show it again.
        Me.Visible = False
        ' A Nothing e comes from a direct call, such as the Exit menu handler, where there is no
        ' close to cancel.
        If e IsNot Nothing Then
            e.Cancel = True
        End If
        ds()
        Dim lastobs As String
        lastobs = "ObservatoryLast.obs"
        If Not String.IsNullOrEmpty(path) Then
            lastobs = My.Computer.FileSystem.CombinePath(path, lastobs)
        End If
        ' Every close writes the current state to ObservatoryLast.obs in path, or in the working
        ' directory when path is empty; Save still writes the file last loaded or saved by the user.
        Dim userfile As String = filelast
        saveconfig(lastobs)
        filelast = userfile
    End Sub
    Private Sub ObservatoryData_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        ' Any hide, not only one caused by closing, copies the boxes into data.
        If Not Me.Visible Then
            ds()
        End If
    End Sub
    Public Sub newpath(Optional ByVal initialpath As String = Nothing)
        Dim dialog As New FolderBrowserDialog()
        ' Nothing, rather than an empty string, selects the current path as the starting folder.
        ' Cancelling leaves path unchanged.
        If initialpath IsNot Nothing Then
            dialog.SelectedPath = initialpath
        Else
            dialog.SelectedPath = path
        End If
        dialog.Description = "Path for observatory data files"
        If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            path = dialog.SelectedPath
            Debug.Print(path)
        End If
    End Sub

    Public Sub updateinfo()
        ' After showing the form, the loop sleeps 300 ms and pumps messages while the form is not
        ' yet visible.
        Me.Show()
        Do While Not Me.Visible
            Threading.Thread.Sleep(300)
            Application.DoEvents()
        Loop
    End Sub
    Public Function sidbg() As Double()
        Dim tmp As String = SIDBGBox.Text
        ' The text is split on any of -, , ; and :, so "2-5" gives {"2","5"}. Because a minus sign
        ' is a separator, negative values cannot be entered.
        Dim tmparray() As String = tmp.Split("-", ",", ";", ":")

        ' Fewer than two parts returns Nothing. Two or more parts are each scaled by 1000, so
        ' "2-5" gives {2000.0, 5000.0}.
        If tmparray.Length > 1 Then
            Dim bg(tmparray.Length - 1) As Double
            Dim i As Integer
            For i = 0 To tmparray.Length - 1
                ' An empty or non-numeric part, as in "2--5", makes CDbl throw, and the exception
                ' reaches the caller.
                bg(i) = CDbl(tmparray(i)) * 1000.0
            Next
            Return bg
        End If
        Return Nothing
    End Function
    Public Function sidstations() As String
        Dim tmp As String = Nothing
        For Each x As Integer In SIDTransmittersListBox.SelectedIndices
            ' Names are joined with ", " in selection order. The result is Nothing when nothing is
            ' selected, never an empty string.
            If tmp Is Nothing Then
                tmp = SIDTransmittersListBox.Items(x)
            Else
                tmp &= ", " & SIDTransmittersListBox.Items(x)
            End If

        Next
        Return tmp

    End Function
    Public Function sidfreqlist() As Double()()
        Dim nn As Integer = SIDTransmittersListBox.SelectedIndices.Count
        ' With no selection nn is 0 and the bounds are -1, which gives an empty array, not
        ' Nothing.
        Dim tmp(nn - 1)() As Double
        For i As Integer = 0 To nn - 1
            ReDim tmp(i)(1)
            ' Each row is {frequency, 200.0}, taken from SIDfreqs by list index. For example,
            ' selecting indices 0 and 8 gives {{16300, 200}, {19800, 200}}.
            tmp(i)(0) = SIDfreqs(SIDTransmittersListBox.SelectedIndices(i))
            tmp(i)(1) = 200.0
        Next
        Return tmp
    End Function

    Private Sub SIDExpandButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SIDExpandButton.Click
        ' The button label records the state. ">>" means collapsed, so a click enlarges the form
        ' to 418 to show the SID controls, and the next click shrinks it to 160.
        If SIDExpandButton.Text.Contains(">>") Then
            SIDExpandButton.Text = "SID<<"
            Me.Height = 418
        Else
            SIDExpandButton.Text = "SID>>"
            Me.Height = 160
        End If
    End Sub
End Class
