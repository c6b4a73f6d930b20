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
