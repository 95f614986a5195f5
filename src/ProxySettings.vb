''' <summary>
''' Holds the proxy settings used to connect to the UPS servers
''' </summary>
''' <remarks></remarks>
Friend Class ProxySettings
    Private mvarProxyEnabled As Boolean = False
    Private mvarProxyID As String = ""
    Private mvarProxyPassword As String = ""
    Private mvarProxyDomain As String = ""
    Private mvarProxyAddress As String = ""
    Private mvarProxyPort As Integer = 0

    ''' <summary>
    ''' Set or Get the proxy port number.  Negative values are ignored.
    ''' </summary>
    Public Property ProxyPort() As Integer
        Get
            Return mvarProxyPort
        End Get
        Set(ByVal Value As Integer)
            ' Negative values keep the previous port. Validate does not check the port, so 0
            ' passes.
            If Not IsNothing(Value) AndAlso Value >= 0 Then
                mvarProxyPort = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy server address
    ''' </summary>
    Public Property ProxyAddress() As String
        Get
            Return mvarProxyAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                mvarProxyAddress = Value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy domain
    ''' </summary>
    Public Property ProxyDomain() As String
        Get
            Return mvarProxyDomain
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                mvarProxyDomain = Value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy password
    ''' </summary>
    Public Property ProxyPassword() As String
        Get
            Return mvarProxyPassword
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                mvarProxyPassword = Value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy user ID
    ''' </summary>
    Public Property ProxyID() As String
        Get
            Return mvarProxyID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                mvarProxyID = Value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy enable flag
    ''' </summary>
    Public Property ProxyEnabled() As Boolean
        Get
            Return mvarProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                mvarProxyEnabled = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checks are skipped entirely while the proxy is disabled, so incomplete settings are accepted
    ''' until it is enabled. The domain and port are never checked.
    ''' </summary>
    Friend Function Validate(ByRef TransactionErrorMessage As String) As Boolean
        'Nothing to validate when the proxy is not enabled
        If Not mvarProxyEnabled Then
            Return True
        End If
        ' The checks run in the order ID, password, address. Only the first failure is reported.
        If mvarProxyID = "" Then
            TransactionErrorMessage = "Proxy ID is required when proxy is enabled"
            Return False
        End If
        If mvarProxyPassword = "" Then
            TransactionErrorMessage = "Proxy Password is required when proxy is enabled"
            Return False
        End If
        If mvarProxyAddress = "" Then
            TransactionErrorMessage = "Proxy Address is required"
            Return False
        End If
        Return True
    End Function

End Class
