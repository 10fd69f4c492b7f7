Imports System.IO
Imports SDRPlay2RSS

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the program's main window in a new folder, as a user starts it there, with an
''' observatory file so that Load asks for none.
''' </summary>
Module Harness
    Public ReadOnly Output As String = AppDomain.CurrentDomain.BaseDirectory

    Function newform(Optional sidtransmitters As String = "16,28") As SDRPlay2RSS
        Dim folder As String = Path.Combine(Path.GetTempPath(), "sdrplay2rss-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Directory.SetCurrentDirectory(folder)
        File.WriteAllText("ObservatoryLast.obs", "<observer>Ada</observer><observatory>Home</observatory><location>Here</location>" &
                          "<latitude>51.5</latitude><longitude>-0.1</longitude><timezone>1</timezone><email>a@b.c</email>" &
                          "<sidtransmitters>" & sidtransmitters & "</sidtransmitters><sidspan>0.2</sidspan><sidbg>30-31</sidbg>")
        Dim form As New SDRPlay2RSS()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Loads a configuration of the given tags, name then value, over defaults for a quick run.
    ''' </summary>
    Sub configure(form As SDRPlay2RSS, ParamArray tags() As String)
        Dim values As New Dictionary(Of String, String) From {
            {"centerfrequency", "27.0"}, {"samplerate", "2.0"}, {"framesize", "5"}, {"recordrange", "1.0"},
            {"integrationtime", "0.05"}, {"filterbank", "False"}, {"logscale", "True"}, {"rssscale", "1"}, {"offset", "0.1"},
            {"integratedatapath", "data"}, {"streamingdatapath", "data"}, {"filtertapspath", Output}, {"integraterecordtime", "0.3"},
            {"rfbandwidth", "3"}, {"windowfunction", "False"}, {"GRLink", "False"}}
        For i As Integer = 0 To tags.Length - 1 Step 2
            values(tags(i)) = tags(i + 1)
        Next
        File.WriteAllText("test.config", String.Join(vbCrLf, values.Select(Function(v) "<" & v.Key & ">" & v.Value & "</" & v.Key & ">")))
        form.loadconfig("test.config")
    End Sub

    ''' <summary>
    ''' Clicks button to start an acquisition and again, as a user stops it, once the status bar
    ''' shows a text that stopwhen accepts. Returns when the acquisition has ended.
    ''' </summary>
    Sub run(form As SDRPlay2RSS, button As Button, stopwhen As Func(Of String, Boolean))
        Dim stopping As Boolean = False
        Dim handler As EventHandler = Sub()
                                          If Not stopping AndAlso stopwhen(form.StatusText.Text) Then stopping = True : button.PerformClick()
                                      End Sub
        AddHandler form.StatusText.TextChanged, handler
        button.PerformClick()
        RemoveHandler form.StatusText.TextChanged, handler
    End Sub

    ''' <summary>Reads every row of an SPS file.</summary>
    Function readsps(filename As String, ByRef reader As RSS.SPSReader) As Short()()
        reader = New RSS.SPSReader(filename)
        Dim rows As New List(Of Short())
        For i As Integer = 1 To reader.naxis1
            rows.Add(reader.spectrum(Nothing))
        Next
        reader.close()
        Return rows.ToArray()
    End Function

    Function onlyfile(folder As String, pattern As String) As String
        Return Directory.GetFiles(folder, pattern, SearchOption.AllDirectories).Single()
    End Function

    Function argmax(values As IEnumerable(Of Short)) As Integer
        Return values.ToList().IndexOf(values.Max())
    End Function
End Module
