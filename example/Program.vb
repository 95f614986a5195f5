' A short caller of the library:
' dotnet run --project example -- CITY STATE POSTALCODE [KEY]
' The account comes from UPS_USER_ID, UPS_PASSWORD and UPS_ACCESS_LICENSE_NUMBER.
Module Program

    ''' <summary>
    ''' Fewer than three arguments ends the process with exit code 2. A fourth argument, when given,
    ''' is taken as the unlock key.
    ''' </summary>
    Sub Main(ByVal args As String())
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: Example CITY STATE POSTALCODE [KEY]")
            Environment.Exit(2)
        End If
        Dim service As New UPSAddressValidationService
        ' The result is not checked. ServiceTests shows UnlockComponent returning False for an
        ' empty key and for every other key it tries. A refused unlock therefore shows up later as
        ' the response's error message, not here.
        service.UnlockComponent(If(args.Length > 3, args(3), ""))
        ' An unset variable gives Nothing. ServiceTests shows a missing account field reported as
        ' TransactionErrorMessage rather than thrown.
        service.UPSUserID = Environment.GetEnvironmentVariable("UPS_USER_ID")
        service.UPSPassword = Environment.GetEnvironmentVariable("UPS_PASSWORD")
        service.UPSAccessLicenseNumber = Environment.GetEnvironmentVariable("UPS_ACCESS_LICENSE_NUMBER")

        Dim record As New AddressValidationRecord
        record.City = args(0)
        record.State = args(1)
        record.PostalCode = args(2)
        ' In the cases the tests exercise, errors come back in the response fields rather than as
        ' exceptions. That is why all of them are printed below.
        Dim response As AddressValidationResponse = service.ValidateCityStateZip(record)

        Console.WriteLine("TransactionSuccessful: " & response.TransactionSuccessful)
        Console.WriteLine("TransactionErrorCode: " & response.TransactionErrorCode)
        Console.WriteLine("TransactionErrorMessage: " & response.TransactionErrorMessage)
        Console.WriteLine("TransactionWarningMessage: " & response.TransactionWarningMessage)
        Console.WriteLine("AddressNeedsCorrectingFlag: " & response.AddressNeedsCorrectingFlag)
        ' Prints one line per choice the server returned. A response that failed before sending
        ' has an empty ValidationDetails, so nothing is printed here.
        For Each detail As AddressValidationDetail In response.ValidationDetails
            Console.WriteLine(detail.City & ", " & detail.State & " " & detail.PostalCodeRangeLow & "-" & detail.PostalCodeRangeHigh & " confidence " & detail.Confidence)
        Next
    End Sub

End Module
