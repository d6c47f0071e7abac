' Part of the stand-in for the maker's shared library GaldeLio.Common6 (not served by any
' registry): the details of a connection to a SQL Server instance.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

''' <summary>
''' A SQL Server connection: either a whole connection string that was set, or one built from the
''' server, the authentication and the additional parameters. Json.NET writes the parts, and the
''' connection string only when it was set.
''' </summary>
Public Class SqlConnectionSettings

    Public Enum AuthenticationModeEnum
        ''' <summary>Windows (integrated) authentication.</summary>
        [Default] = 0
        Windows = 1
        SqlServer = 2
    End Enum

    Private _connectionString As String

    Public Property ConnectionString As String
        Get
            If Not String.IsNullOrWhiteSpace(_connectionString) Then Return _connectionString
            Dim builder As New SqlConnectionStringBuilder
            If Not String.IsNullOrWhiteSpace(AdditionalParameters) Then builder.ConnectionString = AdditionalParameters
            builder.DataSource = If(ServerNameInstance, "")
            If AuthenticationMode = AuthenticationModeEnum.SqlServer Then
                builder.IntegratedSecurity = False
                builder.UserID = If(LoginName, "")
                builder.Password = If(Password, "")
            Else
                builder.IntegratedSecurity = True
            End If
            Return builder.ConnectionString
        End Get
        Set(value As String)
            _connectionString = value
        End Set
    End Property

    Public Function ShouldSerializeConnectionString() As Boolean
        Return Not String.IsNullOrWhiteSpace(_connectionString)
    End Function

    Public Property ServerNameInstance As String
    Public Property LoginName As String
    Public Property Password As String
    Public Property AuthenticationMode As AuthenticationModeEnum
    Public Property AdditionalParameters As String

    ''' <summary>The server and how it is logged on to, for display.</summary>
    <JsonIgnore>
    Public ReadOnly Property Description As String
        Get
            Dim server = ServerNameInstance
            If String.IsNullOrWhiteSpace(server) Then
                Try
                    server = New SqlConnectionStringBuilder(ConnectionString).DataSource
                Catch ex As ArgumentException
                End Try
            End If
            If AuthenticationMode = AuthenticationModeEnum.SqlServer Then Return $"{server} (SQL Server login {LoginName})"
            Return $"{server} (Windows authentication)"
        End Get
    End Property

    ''' <summary>Takes the settings from an element whose children are named as the properties.</summary>
    Public Sub SetXml(element As XElement)
        ConnectionString = element.Element(NameOf(ConnectionString))?.Value
        ServerNameInstance = element.Element(NameOf(ServerNameInstance))?.Value
        LoginName = element.Element(NameOf(LoginName))?.Value
        Password = element.Element(NameOf(Password))?.Value
        AdditionalParameters = element.Element(NameOf(AdditionalParameters))?.Value
        Dim mode As AuthenticationModeEnum
        If [Enum].TryParse(element.Element(NameOf(AuthenticationMode))?.Value, True, mode) Then AuthenticationMode = mode
    End Sub

    ''' <summary>
    ''' True when the settings name a server (when asked) and can make a valid connection string, and
    ''' a SQL Server login has its login name.
    ''' </summary>
    Public Function CheckSettingsValid(requireServerName As Boolean) As Boolean
        Try
            Dim builder As New SqlConnectionStringBuilder(ConnectionString)
            If requireServerName AndAlso String.IsNullOrWhiteSpace(builder.DataSource) Then Return False
            If Not builder.IntegratedSecurity AndAlso String.IsNullOrWhiteSpace(builder.UserID) Then Return False
            Return True
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is KeyNotFoundException
            Return False
        End Try
    End Function
End Class
