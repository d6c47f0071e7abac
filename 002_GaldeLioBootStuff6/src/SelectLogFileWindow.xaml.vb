' A WPF dialog that shows a list of LogFile items and lets the user pick one, which the caller
' reads from SelectedLogFile once the dialog closes. The constructor stores the list. The Loaded
' handler sets the display language, preselects the first file and binds the window to itself. OK
' and Cancel only set DialogResult.
Imports System.Threading
Imports System.Windows.Markup
Imports GaldeLio.Common6
Imports System.ComponentModel
Imports System.Windows
Imports Telerik.Windows.Controls


Public Class SelectLogFileWindow
    Implements INotifyPropertyChanged

#Region "Property Change Notifications"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Properties"
    Private _LogFiles As List(Of LogFile)
    Public Property LogFiles As List(Of LogFile)
        Get
            Return _LogFiles
        End Get
        Set(value As List(Of LogFile))
            ' A change is raised only when the stored list is Nothing or differs by Equals, so
            ' assigning Nothing while already Nothing still raises a notification.
            If _LogFiles Is Nothing OrElse Not _LogFiles.Equals(value) Then
                _LogFiles = value
                NotifyPropertyChanged("LogFiles")
            End If
        End Set
    End Property

    Private _SelectedLogFile As LogFile
    Public Property SelectedLogFile As LogFile
        Get
            Return _SelectedLogFile
        End Get
        Set(value As LogFile)
            If _SelectedLogFile Is Nothing OrElse Not _SelectedLogFile.Equals(value) Then
                _SelectedLogFile = value
                NotifyPropertyChanged("SelectedLogFile")
            End If
        End Set
    End Property
#End Region

    Public Sub New(files As List(Of LogFile))
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LogFiles = files
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' For a window opened with ShowDialog, setting DialogResult closes it and makes ShowDialog
        ' return this value.
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

    Private Sub SelectLogFileWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        ' An empty list yields Nothing here, so no row starts selected.
        If LogFiles IsNot Nothing Then SelectedLogFile = LogFiles.FirstOrDefault

        ' The DataContext is set after the preselection, so bindings to LogFiles and
        ' SelectedLogFile first read the values already in place.
        DataContext = Me
    End Sub
End Class
