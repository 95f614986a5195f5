' The proxy and timeout settings are shared by the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Calls the library as a caller does, through UPSAddressValidationService, on the checks that run
''' before anything is sent.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' This is Friend Shared so that ValidationTests builds its records with it too.
    ''' </summary>
    Friend Shared Function Record(ByVal City As String, ByVal State As String, ByVal PostalCode As String) As AddressValidationRecord
        Dim result As New AddressValidationRecord
        result.City = City
        result.State = State
        result.PostalCode = PostalCode
        Return result
    End Function

    ''' <summary>
    ''' All three account fields are filled but nothing is unlocked. Calls therefore get past the
    ''' account checks and stop at a record check, a proxy check or "DLL HAS NOT BEEN UNLOCKED".
    ''' </summary>
    Private Shared Function AccountService() As UPSAddressValidationService
        Dim service As New UPSAddressValidationService
        service.UPSUserID = "USER"
        service.UPSAccessLicenseNumber = "LICENSE"
        service.UPSPassword = "PASSWORD"
        Return service
    End Function

    <Fact>
    Public Sub UnlockRefusesEveryKey()
        Dim service As New UPSAddressValidationService
        For Each key As String In {Nothing, "", "   ", "ONEPART", "TWO_PARTS"}
            Assert.False(service.UnlockComponent(key))
            Assert.False(service.IsUnlocked)
        Next
    End Sub

    <Fact>
    Public Sub MissingAccountFieldsAreReportedInOrder()
        Dim service As New UPSAddressValidationService
        Dim good As AddressValidationRecord = Record("Atlanta", "GA", "30303")
        Assert.Equal("INVALID UPS USER ID IN LICENSE OBJECT", service.ValidateCityStateZip(good).TransactionErrorMessage)
        service.UPSUserID = " USER "
        Assert.Equal("INVALID UPS ACCESS LICENSE NUMBER IN LICENSE OBJECT", service.ValidateCityStateZip(good).TransactionErrorMessage)
        service.UPSAccessLicenseNumber = "LICENSE"
        Assert.Equal("INVALID UPS PASSWORD IN LICENSE OBJECT", service.ValidateCityStateZip(good).TransactionErrorMessage)
        service.UPSPassword = "   "
        Assert.Equal("INVALID UPS PASSWORD IN LICENSE OBJECT", service.ValidateCityStateZip(good).TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub EnabledProxyNeedsIDPasswordAndAddress()
        Dim service As UPSAddressValidationService = AccountService()
        Dim good As AddressValidationRecord = Record("Atlanta", "GA", "30303")
        Try
            service.ProxyID = ""
            service.ProxyPassword = ""
            service.ProxyAddress = ""
            service.ProxyEnabled = True
            Assert.Equal("PROXY ID IS REQUIRED WHEN PROXY IS ENABLED", service.ValidateCityStateZip(good).TransactionErrorMessage)
            service.ProxyID = "PROXYUSER"
            Assert.Equal("PROXY PASSWORD IS REQUIRED WHEN PROXY IS ENABLED", service.ValidateCityStateZip(good).TransactionErrorMessage)
            service.ProxyPassword = "PROXYPASSWORD"
            Assert.Equal("PROXY ADDRESS IS REQUIRED", service.ValidateCityStateZip(good).TransactionErrorMessage)
            service.ProxyAddress = "127.0.0.1"
            Assert.Equal("DLL HAS NOT BEEN UNLOCKED", service.ValidateCityStateZip(good).TransactionErrorMessage)
        Finally
            service.ProxyEnabled = False
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionTimeoutTakesFiveToOneHundredSeconds()
        Dim service As New UPSAddressValidationService
        ' This is a new instance, yet the value is saved and restored in Finally, because the
        ' timeout is shared by the whole process.
        Dim before As Integer = service.ConnectionTimeout
        Try
            service.ConnectionTimeout = 5
            Assert.Equal(5, service.ConnectionTimeout)
            service.ConnectionTimeout = 100
            Assert.Equal(100, service.ConnectionTimeout)
            For Each ignored As Integer In {4, 101, 0, -1}
                service.ConnectionTimeout = ignored
                Assert.Equal(100, service.ConnectionTimeout)
            Next
        Finally
            service.ConnectionTimeout = before
        End Try
    End Sub

    <Fact>
    Public Sub RecordIsCheckedBeforeTheUnlockState()
        Dim service As UPSAddressValidationService = AccountService()
        Assert.Equal("INVALID CITY", service.ValidateCityStateZip(Record(" ", "GA", "30303")).TransactionErrorMessage)
        Assert.Equal("INVALID STATE", service.ValidateCityStateZip(Record("Atlanta", "", "30303")).TransactionErrorMessage)
        Assert.Equal("INVALID POSTAL CODE", service.ValidateCityStateZip(Record("Atlanta", "GA", "3030")).TransactionErrorMessage)
        Dim locked As AddressValidationResponse = service.ValidateCityStateZip(Record("Atlanta", "GA", "30303-1234"))
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", locked.TransactionErrorMessage)
        Assert.False(locked.TransactionSuccessful)
        Assert.Empty(locked.ValidationDetails)
    End Sub

    <Fact>
    Public Sub VersionIsTheAssemblyMajorAndMinor()
        Dim built As Version = GetType(UPSAddressValidationService).Assembly.GetName().Version
        Assert.Equal(built.Major & "." & built.Minor, New UPSAddressValidationService().Version)
    End Sub

End Class
