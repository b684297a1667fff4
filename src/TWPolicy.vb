''' <summary>
''' Plain data holder for one policy entry: four string properties and four Boolean flags, each flag
''' starting False until set.
''' </summary>
Public Class TWPolicy

    Public Property Name As String
    Public Property PolicyReg As String
    Public Property PolicyRegTarget As String
    Public Property EnabledValue As String
    Public Property PolicyUserReg As Boolean = False
    Public Property SubScan As Boolean = False
    Public Property OnInOne As Boolean = False
    Public Property LsaRun As Boolean = False

End Class
