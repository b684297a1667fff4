''' <summary>
''' Stand-in for WMI (System.Management) off Windows: answers "SELECT * FROM Win32_UserAccount",
''' optionally "where Domain = '...'", and "SELECT * FROM Win32_OperatingSystem" from the
''' host-state file.
''' </summary>
Namespace Global.System.Management

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly query As String

        Public Sub New(queryString As String)
            query = queryString
        End Sub

        Public Function [Get]() As List(Of ManagementObject)
            Dim parsed = Text.RegularExpressions.Regex.Match(query, "^SELECT \* FROM (\w+)(?: where Domain = '((?:[^'\\]|\\.)*)')?$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim found As New List(Of ManagementObject)
            Select Case If(parsed.Success, parsed.Groups(1).Value.ToLower, Nothing)
                Case "win32_useraccount"
                    Dim domain = Text.RegularExpressions.Regex.Replace(parsed.Groups(2).Value, "\\(.)", "$1")
                    For Each account In HostState.Accounts()
                        If Not parsed.Groups(2).Success OrElse String.Equals(account.Domain, domain, StringComparison.OrdinalIgnoreCase) Then
                            found.Add(New ManagementObject From {{"Name", account.Name}, {"SID", account.Sid}})
                        End If
                    Next
                Case "win32_operatingsystem"
                    found.Add(New ManagementObject From {{"ProductType", CUInt(HostState.Entries("os ")("ProductType"))}})
                Case Else
                    ' Any query outside these two shapes throws NotSupportedException in this
                    ' stub, whereas real WMI accepts any WQL query; results also come back as a
                    ' List, not a ManagementObjectCollection.
                    Throw New NotSupportedException("Invalid query: " & query)
            End Select
            Return found
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ManagementObject
        Inherits Dictionary(Of String, Object)

        Public Function GetPropertyValue(propertyName As String) As Object
            Return Me(propertyName)
        End Function

    End Class

End Namespace
