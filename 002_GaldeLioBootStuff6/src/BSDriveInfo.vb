Public Class BSDriveInfo

  Public Property DriveInfo As System.IO.DriveInfo

  Public ReadOnly Property Description As String
    Get
      ' Reading VolumeLabel on a drive that is not ready throws, so it is read only for ready
      ' drives.
      If DriveInfo.IsReady Then
        Return DriveInfo.Name & " (" & DriveInfo.VolumeLabel & ")"
      Else
        Return DriveInfo.Name
      End If
    End Get
  End Property

  Sub New(info As System.IO.DriveInfo)
    Me.DriveInfo = info
  End Sub

End Class
