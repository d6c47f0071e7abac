Option Explicit On
Imports NetSparkleUpdater
''' <summary>
''' Asks a NetSparkle updater for its appcast and reports whether the running version is listed
''' there, and on which track.
''' </summary>
Public Class NetSparkleHelper
    Enum CheckTrackResultEnum
        NotFound = 0
        Alpha = 1
        Beta = 2
    End Enum

    Public Shared Async Function CheckForCurrentVersionTrackInAppCast(appVersion As Version, updater As SparkleUpdater) As Task(Of CheckTrackResultEnum)
        Dim UpdateInfo = Await updater.CheckForUpdate()

        For Each item In UpdateInfo.Updates
            ' Compared as strings, so 1.2 and 1.2.0 don't match.
            If item.AppVersion = appVersion.ToString() Then
                Return If(item.IsBeta, CheckTrackResultEnum.Beta, CheckTrackResultEnum.Alpha)
            End If
        Next
        Return CheckTrackResultEnum.NotFound
    End Function

End Class
