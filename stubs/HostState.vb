''' <summary>
''' Part of the stand-ins for the Windows host: reads the host-state file that HOST_STATE names.
''' Each line is "key: value"; lines of other forms are skipped.
''' </summary>
Friend Module HostState

    ''' <summary>
    ''' The values of the lines whose key starts with prefix, keyed by the rest of the key.
    ''' </summary>
    Friend Function Entries(prefix As String) As Dictionary(Of String, String)
        Dim found As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line In IO.File.ReadAllLines(Environment.GetEnvironmentVariable("HOST_STATE"))
            Dim colon = line.IndexOf(": ")
            If colon > prefix.Length AndAlso line.StartsWith(prefix) Then found(line.Substring(prefix.Length, colon - prefix.Length)) = line.Substring(colon + 2).Trim
        Next
        Return found
    End Function

    ''' <summary>
    ''' The "account [DOMAIN\]Name: SID enabled|disabled" lines; an account without a domain is
    ''' one of this machine's own.
    ''' </summary>
    Friend Function Accounts() As List(Of (Domain As String, Name As String, Sid As String, Disabled As Boolean))
        Dim found As New List(Of (Domain As String, Name As String, Sid As String, Disabled As Boolean))
        For Each entry In Entries("account ")
            Dim domainAndName = If(entry.Key.Contains("\"), entry.Key, Environment.MachineName & "\" & entry.Key).Split("\"c)
            Dim sidAndState = entry.Value.Split(" "c)
            found.Add((domainAndName(0), domainAndName(1), sidAndState(0), sidAndState.Last = "disabled"))
        Next
        Return found
    End Function

End Module
