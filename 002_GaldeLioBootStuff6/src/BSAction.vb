' Holds the settings and run-time state of one action and tells bound views of every change
' through INotifyPropertyChanged. Each setter compares the new value with its field, stores it,
' and calls NotifyPropertyChanged with the property's name as a literal string. Path is the one
' setter that touches other state: it may fill DisplayName, and it clears the cached Icon so the
' next read rebuilds it from the new Path. Icon and Process are marked JsonIgnore, so only plain
' values such as ProcessId go into JSON.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Media

''' <summary>
''' Represents an action to be performed.
''' </summary>
''' <remarks>Must be JSON-serialisable.</remarks>
Public Class BSAction
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Waiting is the first member and so has the value zero, which makes it the status of a new
    ''' action.
    ''' </summary>
    Enum ActionStatusEnum
        Waiting
        Running
        ''' <summary>
        ''' The Description attribute gives PendingRestart a readable label for any code that reads
        ''' DescriptionAttribute; the other members have none.
        ''' </summary>
        <Description("Pending auto-restart")>
        PendingRestart
        Monitoring
        Closed
    End Enum

    ''' <summary>
    ''' Legacy is the first member and so is the type of a new action.
    ''' </summary>
    Enum ActionTypeEnum
        Legacy
        BrApplication
        OtherApplication
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The names passed in are plain strings that must match the property names exactly, so
    ''' renaming a property means updating its call too.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    '------------------------------------------------------------------------------------------------------
    ' Properties

    Private _Icon As ImageSource
    ''' <summary>
    ''' This is worked out on first read from Path and then kept until Path changes. It is never
    ''' written to JSON, so after loading it is built again from the saved Path.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property Icon As ImageSource
        Get
            ' Nothing here means either not yet built or cleared by the Path setter.
            If _Icon Is Nothing Then
                _Icon = BSIcons.GetIconForAppPath(Path)
            End If
            Return _Icon
        End Get
    End Property

    ' ActionType
    Private _ActionType As ActionTypeEnum
    Public Property ActionType As ActionTypeEnum
        Get
            Return _ActionType
        End Get
        Set(value As ActionTypeEnum)
            ' Value types are compared with Equals so the event fires only on a real change; the
            ' other Boolean, Integer and enum setters below follow the same pattern.
            If Not _ActionType.Equals(value) Then
                _ActionType = value
                NotifyPropertyChanged("ActionType")
            End If
        End Set
    End Property

    ' DisplayName
    Private _DisplayName As String
    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set(value As String)
            ' While the field is Nothing, every set raises the event, even a set to Nothing.
            ' String.Equals compares ordinally, so a change of case alone counts as a change.
            If _DisplayName Is Nothing OrElse Not _DisplayName.Equals(value) Then
                _DisplayName = value
                NotifyPropertyChanged("DisplayName")
            End If
        End Set
    End Property

    ' Path
    Private _Path As String
    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            If _Path Is Nothing OrElse Not _Path.Equals(value) Then
                _Path = value
                ' DisplayName is filled only when it is blank and the path names an existing file;
                ' for example, Path "C:\Tools\app.exe" with no name gives "app.exe". The
                ' assignment goes through the property, so DisplayName raises its own event before
                ' Path does.
                If _Path IsNot Nothing AndAlso File.Exists(Path) AndAlso String.IsNullOrWhiteSpace(DisplayName) Then
                    DisplayName = System.IO.Path.GetFileName(_Path)
                End If
                ' The cache is cleared before Icon is announced, so a listener that reads Icon
                ' rebuilds it from the new Path and never sees the old image.
                _Icon = Nothing
                NotifyPropertyChanged("Path")
                NotifyPropertyChanged("Icon")
            End If
        End Set
    End Property

    ' CommandLine
    Private _CommandLine As String
    Public Property CommandLine As String
        Get
            Return _CommandLine
        End Get
        Set(value As String)
            If _CommandLine Is Nothing OrElse Not _CommandLine.Equals(value) Then
                _CommandLine = value
                NotifyPropertyChanged("CommandLine")
            End If
        End Set
    End Property

    ' WaitForEnd
    Private _WaitForEnd As Boolean
    Public Property WaitForEnd As Boolean
        Get
            Return _WaitForEnd
        End Get
        Set(value As Boolean)
            If Not _WaitForEnd.Equals(value) Then
                _WaitForEnd = value
                NotifyPropertyChanged("WaitForEnd")
            End If
        End Set
    End Property

    ' StartMinimised
    Private _StartMinimised As Boolean
    Public Property StartMinimised As Boolean
        Get
            Return _StartMinimised
        End Get
        Set(value As Boolean)
            If Not _StartMinimised.Equals(value) Then
                _StartMinimised = value
                NotifyPropertyChanged("StartMinimised")
            End If
        End Set
    End Property

    ' Primary
    Private _Primary As Boolean
    Public Property Primary As Boolean
        Get
            Return _Primary
        End Get
        Set(value As Boolean)
            If Not _Primary.Equals(value) Then
                _Primary = value
                NotifyPropertyChanged("Primary")
            End If
        End Set
    End Property

    ' Completed
    Private _Completed As Boolean
    Public Property Completed As Boolean
        Get
            Return _Completed
        End Get
        Set(value As Boolean)
            If Not _Completed.Equals(value) Then
                _Completed = value
                NotifyPropertyChanged("Completed")
            End If
        End Set
    End Property

    ' Errored
    Private _Errored As Boolean
    Public Property Errored As Boolean
        Get
            Return _Errored
        End Get
        Set(value As Boolean)
            If Not _Errored.Equals(value) Then
                _Errored = value
                NotifyPropertyChanged("Errored")
            End If
        End Set
    End Property

    ' IsEnabled
    Private _IsEnabled As Boolean = True
    ''' <summary>
    ''' The field starts True, so a new action is enabled unless set otherwise.
    ''' </summary>
    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(value As Boolean)
            If Not _IsEnabled.Equals(value) Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property

    ' AutoRestart
    Private _AutoRestart As Boolean
    Public Property AutoRestart As Boolean
        Get
            Return _AutoRestart
        End Get
        Set(value As Boolean)
            If Not _AutoRestart.Equals(value) Then
                _AutoRestart = value
                NotifyPropertyChanged("AutoRestart")
            End If
        End Set
    End Property

    ' AutoRestartDelay
    Private _AutoRestartDelay As Integer = 8
    ''' <summary>
    ''' The field starts at 8; the unit is set by whatever code reads this value.
    ''' </summary>
    Public Property AutoRestartDelay As Integer
        Get
            Return _AutoRestartDelay
        End Get
        Set(value As Integer)
            If Not _AutoRestartDelay.Equals(value) Then
                _AutoRestartDelay = value
                NotifyPropertyChanged("AutoRestartDelay")
            End If
        End Set
    End Property

    ' Status
    Private _Status As ActionStatusEnum
    ''' <summary>
    ''' When this changes, only Status is announced; other flags such as Completed and Errored must
    ''' be set on their own.
    ''' </summary>
    Public Property Status As ActionStatusEnum
        Get
            Return _Status
        End Get
        Set(value As ActionStatusEnum)
            If Not _Status.Equals(value) Then
                _Status = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    ' ProcessId
    Private _ProcessId As Integer
    ''' <summary>
    ''' Plain integer kept alongside Process so the process identity can be saved to JSON, since the
    ''' Process object itself is not.
    ''' </summary>
    Public Property ProcessId As Integer
        Get
            Return _ProcessId
        End Get
        Set(value As Integer)
            If Not _ProcessId.Equals(value) Then
                _ProcessId = value
                NotifyPropertyChanged("ProcessId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Live process handle for this action, kept only while the program is running.
    ''' </summary>
    Private _Process As Process
    ''' <summary>
    ''' Excluded from JSON, so after loading this is Nothing until it is set again.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property Process As Process
        Get
            Return _Process
        End Get
        Set(value As Process)
            ' The same Nothing rule as the string setters applies: while the field is Nothing,
            ' assigning Nothing still raises the event.
            If _Process Is Nothing OrElse Not _Process.Equals(value) Then
                _Process = value
                NotifyPropertyChanged("Process")
            End If
        End Set
    End Property

End Class
