''' <summary>
''' Validates through the stand-in server of stubs/UpsServer, started in this process and named by
''' UPS_AV_URL. The unlock check cannot be passed, so each test sets the unlocked state itself.
''' </summary>
Public Class ValidationTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run in order before New, so the port is picked before the server is built
    ''' on it. xUnit makes a new instance per test, so each test gets its own server and port.
    ''' </summary>
    Private ReadOnly mvarPort As Integer = FreePort()
    ''' <summary>
    ''' The ampersand in "P&amp;SS" exercises XML escaping of the password on the way out.
    ''' </summary>
    Private ReadOnly mvarServer As New AddressValidationServer(mvarPort, "LICENSE", "USER", "P&SS", "PROXYUSER", "PROXYPASSWORD")

    Public Sub New()
        mvarServer.Start()
        ' The library reads UPS_AV_URL to find the server. The variable is process-wide, which is
        ' one reason tests run one at a time.
        Environment.SetEnvironmentVariable("UPS_AV_URL", "http://127.0.0.1:" & mvarPort & "/")
    End Sub

    ''' <summary>
    ''' Setting the variable to Nothing removes it, so the next test starts without it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mvarServer.Stop()
        Environment.SetEnvironmentVariable("UPS_AV_URL", Nothing)
    End Sub

    ''' <summary>
    ''' Binding to port 0 makes the OS choose a free port. It is read and released, and callers use
    ''' it either for a server or as a port with nothing listening.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' A service with the stand-in's account, set to the state a good key leaves it in.
    ''' </summary>
    Private Shared Function UnlockedService(Optional ByVal Password As String = " P&SS ") As UPSAddressValidationService
        Dim service As New UPSAddressValidationService
        service.UPSUserID = "USER"
        service.UPSAccessLicenseNumber = "LICENSE"
        service.UPSPassword = Password
        ' These private fields are found by name, so renaming mvarUnlockingObject,
        ' mvarLicenseUnlocked or mvarDLLUnlocked makes GetField return Nothing and every test here
        ' fails.
        Dim manager As Object = GetType(UPSAddressValidationService).GetField("mvarUnlockingObject", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service)
        manager.GetType().GetField("mvarLicenseUnlocked", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(manager, True)
        manager.GetType().GetField("mvarDLLUnlocked", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(manager, False)
        Return service
    End Function

    <Fact>
    Public Sub PlaceMatchedOnAllThreePartsHasConfidenceOne()
        Dim response As AddressValidationResponse = UnlockedService().ValidateCityStateZip(ServiceTests.Record("Springfield", "il", "62704-1234"))
        Assert.True(response.TransactionSuccessful)
        Assert.False(response.AddressNeedsCorrectingFlag)
        Assert.Equal("", response.TransactionWarningMessage)
        Dim detail As AddressValidationDetail = Assert.Single(response.ValidationDetails)
        Assert.Equal({"SPRINGFIELD", "IL", "62701", "62796"}, {detail.City, detail.State, detail.PostalCodeRangeLow, detail.PostalCodeRangeHigh})
        Assert.Equal(1.0, detail.Confidence)
        ' The ampersand is escaped as &amp; and the password's spaces are gone.
        Assert.Contains("<AccessLicenseNumber>LICENSE</AccessLicenseNumber><UserId>USER</UserId><Password>P&amp;SS</Password>", response.RequestXMLDoc)
        Assert.Contains("<PostalCode>62704</PostalCode>", response.RequestXMLDoc)
        Assert.Contains("<PostalCodeHighEnd>62796</PostalCodeHighEnd>", response.ResponseXMLDoc)

        ' Sent again by the same service, the account and the record go out as the caller gave them.
        Dim service As UPSAddressValidationService = UnlockedService()
        Dim record As AddressValidationRecord = ServiceTests.Record("O'Fallon", "IL", "62269")
        service.ValidateCityStateZip(record)
        Dim again As AddressValidationResponse = service.ValidateCityStateZip(record)
        Assert.True(again.TransactionSuccessful)
        ' The apostrophe is escaped as &apos; in the second request.
        Assert.Contains("<City>O&apos;FALLON</City>", again.RequestXMLDoc)
        Assert.Equal({"O'FALLON", "P&SS"}, {record.City, service.UPSPassword})
    End Sub

    <Fact>
    Public Sub PartialMatchesNeedCorrecting()
        ' The server's quality has a decimal point, whatever the caller's culture.
        Dim before As CultureInfo = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")
        Dim wrongState As AddressValidationResponse
        Try
            ' The IL place matches city and postal code, and an MA Springfield place matches city
            ' and state, so each scores 2 of 3. The stable Order By keeps file order, IL first.
            ' The warning names STATE, the part the first choice misses.
            wrongState = UnlockedService().ValidateCityStateZip(ServiceTests.Record("Springfield", "MA", "62704"))
        Finally
            CultureInfo.CurrentCulture = before
        End Try
        Assert.True(wrongState.TransactionSuccessful)
        ' The best choice scoring below 3 produces a warning, which the library reports as
        ' AddressNeedsCorrectingFlag True.
        Assert.True(wrongState.AddressNeedsCorrectingFlag)
        Assert.Equal("NO EXACT MATCH, THE BEST CHOICE DIFFERS IN STATE", wrongState.TransactionWarningMessage)
        Assert.Equal({"IL", "MA"}, wrongState.ValidationDetails.Select(Function(d) d.State))
        Assert.All(wrongState.ValidationDetails, Sub(d) Assert.Equal(0.6667, d.Confidence))

        ' Atlanta, GA matches on city and state, but 30501 lies outside that place's range, so the
        ' warning names POSTAL CODE.
        Dim outOfRange As AddressValidationResponse = UnlockedService().ValidateCityStateZip(ServiceTests.Record("Atlanta", "GA", "30501"))
        Assert.True(outOfRange.AddressNeedsCorrectingFlag)
        Assert.Equal("NO EXACT MATCH, THE BEST CHOICE DIFFERS IN POSTAL CODE", outOfRange.TransactionWarningMessage)
    End Sub

    <Fact>
    Public Sub NoPlaceIsAnError()
        ' No place scores 2 or more, so the server answers Success with no results. The library
        ' turns that empty answer into a failed transaction.
        Dim response As AddressValidationResponse = UnlockedService().ValidateCityStateZip(ServiceTests.Record("Nowhere", "ZZ", "99999"))
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("ERROR IN XML RESPONSE, NO CHOICES WERE PROVIDED BY UPS", response.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub ServerFailureGivesItsCodeAndMessage()
        ' The wrong password makes the server send its 10002 Failure. The library copies the code
        ' and description, and ResponseXMLDoc keeps the raw reply.
        Dim response As AddressValidationResponse = UnlockedService("WRONG").ValidateCityStateZip(ServiceTests.Record("Atlanta", "GA", "30303"))
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("10002", response.TransactionErrorCode)
        Assert.Equal("THE ACCESS LICENSE NUMBER, USER ID OR PASSWORD IS WRONG", response.TransactionErrorMessage)
        Assert.Contains("<ErrorSeverity>Hard</ErrorSeverity>", response.ResponseXMLDoc)
    End Sub

    <Fact>
    Public Sub NoServerIsACommunicationError()
        ' The probe port is released with nothing listening, so the connection is refused. Dispose
        ' clears the variable afterwards.
        Environment.SetEnvironmentVariable("UPS_AV_URL", "http://127.0.0.1:" & FreePort() & "/")
        Dim response As AddressValidationResponse = UnlockedService().ValidateCityStateZip(ServiceTests.Record("Atlanta", "GA", "30303"))
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("ERROR COMMUNICATING WITH UPS", response.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub ServerThatNeverAnswersTimesOut()
        ' The listener accepts connections at the OS level but never reads or answers, so the
        ' request hangs until the 5-second timeout. The 4 to 20 second range allows for slack.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Dim service As UPSAddressValidationService = UnlockedService()
        Try
            Environment.SetEnvironmentVariable("UPS_AV_URL", "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/")
            service.ConnectionTimeout = 5
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Assert.Equal("ERROR COMMUNICATING WITH UPS", service.ValidateCityStateZip(ServiceTests.Record("Atlanta", "GA", "30303")).TransactionErrorMessage)
            Assert.InRange(clock.Elapsed.TotalSeconds, 4, 20)
        Finally
            ' Sets the process-wide timeout back to 60 so later tests do not inherit 5.
            service.ConnectionTimeout = 60
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ProxyCarriesTheRequestWithItsCredentials()
        ' The direct URL points at a port with nothing listening, so success can only come through
        ' the proxy. The test server then sees an absolute URL and checks the Basic
        ' Proxy-Authorization header. A wrong proxy password gets 407, reported as a communication
        ' error.
        Environment.SetEnvironmentVariable("UPS_AV_URL", "http://127.0.0.1:" & FreePort() & "/")
        Dim service As UPSAddressValidationService = UnlockedService()
        Try
            service.ProxyEnabled = True
            service.ProxyAddress = "127.0.0.1"
            service.ProxyPort = mvarPort
            service.ProxyID = "PROXYUSER"
            service.ProxyPassword = "PROXYPASSWORD"
            Assert.True(service.ValidateCityStateZip(ServiceTests.Record("Atlanta", "GA", "30303")).TransactionSuccessful)
            service.ProxyPassword = "WRONG"
            Assert.Equal("ERROR COMMUNICATING WITH UPS", service.ValidateCityStateZip(ServiceTests.Record("Atlanta", "GA", "30303")).TransactionErrorMessage)
        Finally
            service.ProxyEnabled = False
        End Try
    End Sub

End Class
