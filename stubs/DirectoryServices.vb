''' <summary>
''' Stand-in for ADSI (System.DirectoryServices) off Windows: DirectoryEntry("WinNT://.") has the
''' host-state file's accounts as its User children, whose NativeObject tells AccountDisabled.
''' </summary>
Namespace Global.System.DirectoryServices

    Public Class DirectoryEntry
        Implements IDisposable

        Private ReadOnly path As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property SchemaClassName As String
        Public ReadOnly Property NativeObject As Object

        Public Sub New(path As String)
            Me.path = path
        End Sub

        Private Sub New(name As String, disabled As Boolean)
            path = "WinNT://./" & name
            Me.Name = name
            SchemaClassName = "User"
            NativeObject = New User With {.AccountDisabled = disabled}
        End Sub

        Public ReadOnly Property Children As List(Of DirectoryEntry)
            Get
                If path <> "WinNT://." Then Throw New NotSupportedException("Unknown directory: " & path)
                Return HostState.Accounts().Select(Function(account) New DirectoryEntry(account.Name, account.Disabled)).ToList
            End Get
        End Property

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' The user object that NativeObject hands to late-bound callers.
    ''' </summary>
    Public Class User
        Public Property AccountDisabled As Boolean
    End Class

End Namespace
