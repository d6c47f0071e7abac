''' <summary>Represents a file on disk which contains log information</summary>
Public Class LogFile
    Public Property DisplayName As String

    ''' <summary>Gets or sets the FileInfo for the log file</summary>
    Public Property FileInfo As System.IO.FileInfo
End Class
