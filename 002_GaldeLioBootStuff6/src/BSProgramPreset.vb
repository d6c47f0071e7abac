Public Class BSProgramPreset
    Public Property DisplayName As String
    Public Property Path As String
    Public Property Arguments As String
    Public Property StartMinimised As Boolean

    ''' <summary>
    ''' Creates a ProgramPreset
    ''' </summary>
    ''' <remarks>Default parameterless constructor provided for serialisation</remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a ProgramPreset
    ''' </summary>
    ''' <param name="name">The name to be displayed next to the shortcut in the Programs menu</param>
    ''' <param name="path">The absolute path to the executable</param>
    ''' <param name="args">The command line arguments to be passed to the application when it is started</param>
    ''' <param name="startMinimised">Determines whether the associated program will be minimised when it is started</param>
    Public Sub New(name As String, path As String, args As String, startMinimised As Boolean)
        Me.DisplayName = name
        Me.Path = path
        Me.Arguments = args
        Me.StartMinimised = startMinimised
    End Sub

End Class
