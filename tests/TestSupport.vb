Imports System.IO
Imports System.Reflection

''' <summary>
''' Runs the program's forms as the program does, in the test folder, which holds the stand-ins
''' (make test lays them there).
''' </summary>
Module TestSupport
    Public Const Obs As String = "<observer>Tester</observer><observatory>Home</observatory><location>Here</location>" &
        "<latitude>50</latitude><longitude>10</longitude><timezone>0</timezone><email>a@b</email>" &
        "<sidtransmitters>8,28</sidtransmitters><sidspan>200</sidspan><sidbg></sidbg>"

    ''' <summary>The main form as the program starts it, with no ReceiverLast.config left over.</summary>
    Function OpenMainForm() As SDRPlay2RSS
        File.WriteAllText("ObservatoryLast.obs", Obs)
        If File.Exists("ReceiverLast.config") Then File.Delete("ReceiverLast.config")
        Dim form As New SDRPlay2RSS()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Loads a config as File > Load does: the form's own saved config at 2 MHz, frames of 2^8,
    ''' 27 MHz with 1.5 MHz recorded, log scale, data under folder, and tags set as given in pairs.
    ''' </summary>
    Sub Configure(form As SDRPlay2RSS, folder As String, ParamArray tagsAndValues As String())
        Dim config As String = Path.Combine(folder, "test.config")
        form.saveconfig(config)
        Dim values As New Dictionary(Of String, String) From {
            {"centerfrequency", "27"}, {"rfbandwidth", "3"}, {"samplerate", "2"}, {"framesize", "5"}, {"recordrange", "1.5"},
            {"integrationtime", "0.05"}, {"rssscale", "0.01"}, {"offset", "0"}, {"logscale", "True"},
            {"integratedatapath", folder}, {"streamingdatapath", folder}, {"serverport", "8888"}}
        For i As Integer = 0 To tagsAndValues.Length - 1 Step 2
            values(tagsAndValues(i)) = tagsAndValues(i + 1)
        Next
        Dim x As String = File.ReadAllText(config) & "<serverport></serverport>"
        For Each v In values
            x = Text.RegularExpressions.Regex.Replace(x, "<" & v.Key & ">.*?</" & v.Key & ">", "<" & v.Key & ">" & v.Value & "</" & v.Key & ">")
        Next
        File.WriteAllText(config, x)
        form.loadconfig(config)
    End Sub

    ''' <summary>
    ''' Does action ms milliseconds after the form's run has opened the receiver, as a user does
    ''' during a run; the timer stops once it has acted.
    ''' </summary>
    Function WhenRunning(form As SDRPlay2RSS, ms As Integer, action As Action) As Timer
        Dim started As Date = Nothing
        Dim t As New Timer With {.Interval = 20}
        AddHandler t.Tick, Sub()
                               If GetPrivate(form, "device") Is Nothing Then Return
                               If started = Nothing Then started = Now
                               If Now.Subtract(started).TotalMilliseconds < ms Then Return
                               t.Stop()
                               action()
                           End Sub
        t.Start()
        Return t
    End Function

    Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

    Function GetPrivate(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    Function NewFolder() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Directory.CreateDirectory(path)
        Return path
    End Function
End Module
