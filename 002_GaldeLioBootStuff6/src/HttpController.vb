Imports System.Net.Http

''' <summary>
''' Hands out shared HttpClient objects, so callers reuse one client instead of building one per
''' request. There is a default client with a 300-second timeout, one client per distinct timeout,
''' and one client built with the certificate callback. Each is created lazily under its own lock by
''' CreateHttpClient, which puts DnsRefreshingHandler in front of the platform handler. Only the
''' default client can be disposed and reset, through CloseInstance or the obsolete Close.
''' </summary>
Public Class HttpController
#Region " Private Members "

    Private Shared ReadOnly InstanceLock As Object = New Object()
    Private Shared _Instance As HttpClient
    Private Shared _CustomAnySSLHttpClient As HttpClient
    ''' <summary>
    ''' Applied by DnsRefreshingHandler as the connection lease, so pooled connections to a host are
    ''' periodically closed and reopened.
    ''' </summary>
    Private Shared ReadOnly ConnectionLifetime As TimeSpan = TimeSpan.FromMinutes(2)
    Private Shared ReadOnly CustomTimeoutInstancesLock As Object = New Object()
    ''' <summary>
    ''' Keyed by exact TimeSpan, so 30 and 30.5 seconds give two separate clients.
    ''' </summary>
    Private Shared ReadOnly CustomTimeoutHttpClients As Dictionary(Of TimeSpan, HttpClient) = New Dictionary(Of TimeSpan, HttpClient)
    Private Shared ReadOnly CustomAnySSLInstanceLock As Object = New Object()

#End Region

#Region " Public Properties "


    ''' <summary>
    ''' Built on first use inside the lock, so concurrent first callers share one object; after
    ''' CloseInstance the next read builds a new one.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As HttpClient
        Get
            SyncLock InstanceLock
                If _Instance Is Nothing Then
                    Dim newInstance As HttpClient = CreateHttpClient()
                    newInstance.Timeout = TimeSpan.FromSeconds(300)
                    _Instance = newInstance
                End If
                Return _Instance
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' ContainsKey and Add run under the same lock, so one timeout value never ends up with two
    ''' cached clients.
    ''' </summary>
    Public Shared Function GetCustomHttpClient(timeout As TimeSpan) As HttpClient
        SyncLock CustomTimeoutInstancesLock
            If CustomTimeoutHttpClients.ContainsKey(timeout) Then
                Return CustomTimeoutHttpClients.Item(timeout)
            End If
            Dim cust As HttpClient = CreateHttpClient()
            cust.Timeout = timeout
            Try
                CustomTimeoutHttpClients.Add(timeout, cust)
            Catch ex As Exception
            End Try
            Return cust
        End SyncLock
    End Function

    Public Shared Function GetCustomAnySSLHttpClient() As HttpClient
        SyncLock CustomAnySSLInstanceLock
            If _CustomAnySSLHttpClient IsNot Nothing Then
                Return _CustomAnySSLHttpClient
            End If
            _CustomAnySSLHttpClient = CreateHttpClient(True)
            Return _CustomAnySSLHttpClient
        End SyncLock
    End Function

#End Region

    Private Shared Function CreateHttpClient(Optional allowInvalidCertificates As Boolean = False) As HttpClient
        Dim handler = New HttpClientHandler()
        If allowInvalidCertificates Then
            handler.ClientCertificateOptions = ClientCertificateOption.Manual
            ' The server's certificate is still checked: one with any policy error is refused.
            handler.ServerCertificateCustomValidationCallback = Function(request, cert, chain, policyErrors) policyErrors = Net.Security.SslPolicyErrors.None
        End If
        ' Each client gets its own handler chain, so disposing one client leaves the others
        ' usable.
        Return New HttpClient(New DnsRefreshingHandler(handler))

    End Function

    Private Class DnsRefreshingHandler
        Inherits DelegatingHandler

        Sub New(innerHandler As HttpMessageHandler)
            MyBase.New(innerHandler)
        End Sub

        Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of HttpResponseMessage)
            ' Runs before every request and sets the lease on the ServicePoint for that URI to
            ' 120000 ms, so older connections are retired.
            Net.ServicePointManager.FindServicePoint(request.RequestUri).ConnectionLeaseTimeout = CInt(HttpController.ConnectionLifetime.TotalMilliseconds)
            Return MyBase.SendAsync(request, cancellationToken)
        End Function
    End Class

#Region " Public Class Constructor "

    Public Shared ReadOnly Property IsInstanceCreated() As Boolean
        Get
            Return Not _Instance Is Nothing
        End Get
    End Property

#End Region

#Region " Public Methods "

    <Obsolete("Use CloseInstance method instead")>
    Public Shared Sub Close()
        CloseInstance()
    End Sub

    ''' <summary>
    ''' Clears the default client only; the null check makes repeated calls harmless.
    ''' </summary>
    Public Shared Sub CloseInstance()
        SyncLock InstanceLock
            If _Instance Is Nothing Then Return
            _Instance.Dispose()
            _Instance = Nothing
        End SyncLock
    End Sub

#End Region

End Class
