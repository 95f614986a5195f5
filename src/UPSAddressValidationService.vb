Imports System.Runtime.InteropServices
''' <summary>
''' AutoDual exposes this class to COM clients through a dual interface built from its public
''' members. Early-bound clients depend on the member layout, so adding or reordering public members
''' changes what they see.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class UPSAddressValidationService
    'Declare all the private class level variables to hold the object
    Private mvarCredentialsObject As New UpsLicense
    'Defines the object used to unlock the DLL
    Private mvarUnlockingObject As New LicenseManager(HashAddition, RegistryPath)
    Private Const RegistryPath As String = "SOFTWARE\UPSAddressValidationTool\Settings"
    Private Const HashAddition As String = "HASH_ADDITION_PLACEHOLDER"
    'Defines the object that is responsible for address validation
    Private mvarAddressValidationRequest As New AddressValidator
    Private varVersion As String = ServiceHelpers.GetAssemblyVersion()

    ''' <summary>
    ''' Unlock the DLL with the specified key
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <returns>True if the key is valid.  False if the key is invalid.</returns>
    ''' <remarks></remarks>
    Public Function UnlockComponent(ByVal Key As String) As Boolean
        ' A call that fails also relocks the component, because TryUnlock clears its state before
        ' it checks the key.
        Return mvarUnlockingObject.TryUnlock(Key)
    End Function

    ''' <summary>
    ''' Check if DLL has been unlocked
    ''' </summary>
    ''' <value>Boolean indicating whether DLL is unlocked.</value>
    ''' <returns>Boolean indicating whether DLL is unlocked.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            ' This reflects the last unlock or refresh. Without any refresh, a registry-based
            ' unlock can be out of date until the next ValidateCityStateZip call.
            Return mvarUnlockingObject.IsDLLUnlocked
        End Get

    End Property

    ''' <summary>
    ''' Set or Get the proxy port number.
    ''' </summary>
    ''' <value>Must be a positive value.  Defaults to "0"</value>
    ''' <returns>Integer containing the proxy port number</returns>
    ''' <remarks></remarks>
    Public Property ProxyPort() As Integer
        Get
            ' Stored in ServiceHelpers.Proxy, not on this object. A change made through one
            ' instance affects every instance.
            Return ServiceHelpers.Proxy.ProxyPort
        End Get

        Set(ByVal Value As Integer)
            ' ProxySettings ignores negative values and keeps the previous port. 0 is accepted.
            ServiceHelpers.Proxy.ProxyPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy password
    ''' </summary>
    ''' <value>Must not be blank when the ProxyEnabled property is set to True</value>
    ''' <returns>String containing the proxy password</returns>
    ''' <remarks></remarks>
    Public Property ProxyPassword() As String
        Get
            Return ServiceHelpers.Proxy.ProxyPassword
        End Get

        Set(ByVal Value As String)
            ServiceHelpers.Proxy.ProxyPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy User ID
    ''' </summary>
    ''' <value>Must not be blank when the ProxyEnabled property is set to True</value>
    ''' <returns>String containing the proxy user ID</returns>
    ''' <remarks></remarks>
    Public Property ProxyID() As String
        Get
            Return ServiceHelpers.Proxy.ProxyID
        End Get

        Set(ByVal Value As String)
            ServiceHelpers.Proxy.ProxyID = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy enable flag.
    ''' </summary>
    ''' <value>Boolean.  True to enable proxy.  False to disable proxy</value>
    ''' <returns>Boolean.  True if proxy is enabled. False if proxy is disabled.</returns>
    ''' <remarks></remarks>
    Public Property ProxyEnabled() As Boolean
        Get
            Return ServiceHelpers.Proxy.ProxyEnabled
        End Get

        Set(ByVal Value As Boolean)
            ServiceHelpers.Proxy.ProxyEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy domain.
    ''' </summary>
    ''' <value>Example "domainName".  Optional.  Defaults to ""</value>
    ''' <returns>String containing the proxy domain</returns>
    ''' <remarks></remarks>
    Public Property ProxyDomain() As String
        Get
            Return ServiceHelpers.Proxy.ProxyDomain
        End Get

        Set(ByVal Value As String)
            ServiceHelpers.Proxy.ProxyDomain = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the proxy server address.Does not include the protocol or port number beceause those values are controled by the ProxyPort and ProxyAddress properties.
    ''' </summary>
    ''' <value>Example "proxyip.com".  Optional if ProxyEnabled is set to False.  
    ''' Required is ProxyEnabled is set to True</value>
    ''' <returns>ProxyAddress being used.</returns>
    ''' <remarks></remarks>
    Public Property ProxyAddress() As String
        Get
            Return ServiceHelpers.Proxy.ProxyAddress
        End Get

        Set(ByVal Value As String)
            ServiceHelpers.Proxy.ProxyAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the connection timeout to UPS servers in seconds.  The default value of 6 seconds is used if timeout is not set.
    ''' </summary>
    ''' <value>Integer value containing value between 5 to 100 seconds.  Optional.</value>
    ''' <returns>Connection timeout being used.</returns>
    ''' <remarks></remarks>
    Public Property ConnectionTimeout() As Integer
        Get
            ' The value is held in milliseconds. For example, 6000 returns 6. CInt rounds to even,
            ' so 2500 would return 2.
            Return CInt(ServiceHelpers.TimeoutMilliseconds / 1000)
        End Get

        Set(ByVal Value As Integer)
            'minimum allowed is 5 seconds and maximum allowed is 100 seconds
            If Not IsNothing(Value) AndAlso Value >= 5 AndAlso Value <= 100 Then
                ' Values outside 5 to 100 are ignored without error, and the previous timeout
                ' stays.
                ServiceHelpers.TimeoutMilliseconds = Value * 1000
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the UPS Password
    ''' </summary>
    ''' <value>String containing the UPS Password for the specific access key</value>
    ''' <returns>UPS Password</returns>
    ''' <remarks></remarks>
    Public Property UPSPassword() As String
        Get
            Return mvarCredentialsObject.UPSPassword
        End Get

        Set(ByVal Value As String)
            ' The value is trimmed in UpsLicense. Nothing leaves the current value unchanged.
            mvarCredentialsObject.UPSPassword() = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the UPS User Id
    ''' </summary>
    ''' <value>String containing the UPS User Id for the specific access key</value>
    ''' <returns>UPS User ID</returns>
    ''' <remarks></remarks>
    Public Property UPSUserID() As String
        Get
            Return mvarCredentialsObject.UPSUserID
        End Get

        Set(ByVal Value As String)
            mvarCredentialsObject.UPSUserID() = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the UPS Access License Number
    ''' </summary>
    ''' <value>String containing the UPS Access License Number for all UPS interfaces</value>
    ''' <returns>UPS Access License Number </returns>
    ''' <remarks></remarks>
    Public Property UPSAccessLicenseNumber() As String
        Get
            Return mvarCredentialsObject.UPSAccessLicenseNumber
        End Get

        Set(ByVal Value As String)
            mvarCredentialsObject.UPSAccessLicenseNumber() = Value
        End Set
    End Property


    ''' <summary>
    ''' Validate a City, State and Postal Code
    ''' </summary>
    ''' <param name="ValidationRecord">Record containing the information to be validated</param>
    ''' <returns>Response of given Address Choices</returns>
    ''' <remarks></remarks>
    Public Function ValidateCityStateZip(ByVal ValidationRecord As AddressValidationRecord) As AddressValidationResponse
        ' Never returns Nothing. Every failure, including a locked component or bad input, comes
        ' back as a response with the error string and code filled in.
        Return mvarAddressValidationRequest.ValidateAddress(mvarCredentialsObject, ValidationRecord, mvarUnlockingObject)
    End Function

    ''' <summary>
    ''' Get the version number of the DLL being used.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String containing the version number</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As String
        Get
            Return varVersion
        End Get
    End Property

End Class
