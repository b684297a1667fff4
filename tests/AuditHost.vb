''' <summary>
''' A machine for MelnoVia.exe to audit, in a temporary folder of its own: HOME and Mono's registry
''' (MONO_REGISTRY_PATH), windir, appdata and the host-state file of the stand-ins in stubs/.
''' Run starts MelnoVia.exe the way the README does.
''' </summary>
Friend Class AuditHost
    Implements IDisposable

    Friend Const Green = "#76C175", Yellow = "#FFFFCE", LightGreen = "#C3F9C3"

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "melnovia-" & Path.GetRandomFileName())
    Friend ReadOnly AppData As String = Path.Combine(folder, "home", "AppData")

    Friend Sub New(state As String)
        Directory.CreateDirectory(Path.Combine(folder, "windows", "temp"))
        Me.State = state
    End Sub

    Friend WriteOnly Property State As String
        Set(value As String)
            File.WriteAllText(Path.Combine(folder, "host-state.txt"), value)
        End Set
    End Property

    ''' <summary>
    ''' Writes a value as Mono's registry stores it; hive is CurrentUser, LocalMachine or Users.
    ''' </summary>
    Friend Sub SetValue(hive As String, key As String, name As String, value As Object)
        Dim store = If(hive = "CurrentUser", Path.Combine(folder, "home", ".mono", "registry"), Path.Combine(folder, "registry"))
        Dim keyFolder = Path.Combine(store, hive, key.ToLower.Replace("\", "/"))
        Dim valuesFile = Path.Combine(keyFolder, "values.xml")
        Directory.CreateDirectory(keyFolder)
        Dim values = If(File.Exists(valuesFile), XElement.Load(valuesFile), <values/>)
        values.Elements.Where(Function(v) v.@name = name).Remove()
        If TypeOf value Is Byte() Then
            values.Add(<value name=<%= name %> type="bytearray"><%= Convert.ToBase64String(value) %></value>)
        Else
            values.Add(<value name=<%= name %> type=<%= If(TypeOf value Is Integer, "int", "string") %>><%= value %></value>)
        End If
        values.Save(valuesFile)
    End Sub

    ''' <summary>
    ''' Runs MelnoVia.exe and returns what it printed. With hosts, it runs in a mount namespace of
    ''' its own whose /etc/hosts holds that text.
    ''' </summary>
    Friend Function Run(Optional argument As String = "", Optional hosts As String = Nothing) As String
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MelnoVia.exe")
        Dim stubs = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(stubs, "stubs"))
            stubs = Path.GetDirectoryName(stubs)
        Loop
        Dim command = $"mono ""{exe}"" {argument}"
        If hosts IsNot Nothing Then
            File.WriteAllText(Path.Combine(folder, "hosts"), hosts)
            command = $"unshare -m sh -c 'mount --bind ""{folder}/hosts"" /etc/hosts && exec ""$0"" ""$@""' {command}"
        End If
        Dim start As New ProcessStartInfo("/usr/bin/env", command) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("PATH") = Path.Combine(stubs, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        start.EnvironmentVariables("HOST_STATE") = Path.Combine(folder, "host-state.txt")
        start.EnvironmentVariables("HOME") = Path.Combine(folder, "home")
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(folder, "registry")
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("windir") = Path.Combine(folder, "windows")
        start.EnvironmentVariables("appdata") = AppData
        Using melnovia = Process.Start(start)
            Dim printed = melnovia.StandardOutput.ReadToEnd
            melnovia.WaitForExit()
            Return printed
        End Using
    End Function

    Friend ReadOnly Property Report As String
        Get
            Return File.ReadAllText(Path.Combine(folder, "windows", "temp", "MelnoVia.html"))
        End Get
    End Property

    ''' <summary>
    ''' The names of the report's check rows in that colour, in report order.
    ''' </summary>
    Friend Function Rows(color As String) As String()
        Return (From row As Match In Regex.Matches(Report, "bgcolor=(#\w+) width=500 class=category>&emsp;&emsp;([^<]*)<")
                Where row.Groups(1).Value = color Select row.Groups(2).Value).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

End Class
