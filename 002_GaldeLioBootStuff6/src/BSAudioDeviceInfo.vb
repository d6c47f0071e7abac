''' <summary>
''' Device entry that matches by name prefix or device id, so a device can still be recognised after
''' one of the two values changes.
''' </summary>
Public Class BSAudioDeviceInfo
  Implements IEquatable(Of BSAudioDeviceInfo)


  Public Property Name As String
  Public Property DeviceId As String

  Sub New(name As String, id As String)
    Me.Name = name
    Me.DeviceId = id
  End Sub

  Public Overrides Function Equals(obj As Object) As Boolean
    Return IsEquals(TryCast(obj, BSAudioDeviceInfo))
  End Function

  Private Overloads Function Equals(other As BSAudioDeviceInfo) As Boolean Implements IEquatable(Of BSAudioDeviceInfo).Equals
    Return IsEquals(other)
  End Function

  Private Overloads Function IsEquals(other As BSAudioDeviceInfo) As Boolean
    If other Is Nothing Then
      Return False
    End If

    If ReferenceEquals(Me, other) Then
      Return True
    End If

    ' Matches when this name begins with the other's name, ignoring case, e.g. "Speakers (USB
    ' Audio)" matches "Speakers", or when the device ids are equal.
    Return Me.Name.StartsWith(other.Name, StringComparison.InvariantCultureIgnoreCase) OrElse
      String.Equals(Me.DeviceId, other.DeviceId, StringComparison.InvariantCultureIgnoreCase) 'or deviceId may not be same (sound server may change)
  End Function
End Class
