Imports System.Xml
''' <summary>
''' Builds the request, posts it, and turns the reply into an AddressValidationResponse. Errors are
''' passed along through TransactionContext.IsError.
''' </summary>
Friend Class AddressValidator
    Private Const mconstWebServiceNameAddressValidation As String = "https://www.ups.com/ups.app/xml/AV"

    ''' <summary>
    ''' The body is two XML documents back to back, AccessRequest first and then
    ''' AddressValidationRequest, each with its own declaration. Together they are not one
    ''' well-formed document, so the body is built as text.
    ''' </summary>
    Private Sub BuildAddressValidationRequestMessage(ByVal mvarCredentialsObject As UpsLicense, ByVal ValidationRecord As AddressValidationRecord, ByVal myRequest As TransactionContext)
        ' Encode any embedded <, >, &, ' and " chars in copies, so the account and the record keep
        ' the text the caller gave and a second call sends the same values.
        Dim strAccessLicenseNumber As String = mvarCredentialsObject.UPSAccessLicenseNumber
        Dim strUserID As String = mvarCredentialsObject.UPSUserID
        Dim strPassword As String = mvarCredentialsObject.UPSPassword
        Dim strCity As String = ValidationRecord.City
        Dim strState As String = ValidationRecord.State
        ServiceHelpers.EncodeXmlEntities(strAccessLicenseNumber)
        ServiceHelpers.EncodeXmlEntities(strUserID)
        ServiceHelpers.EncodeXmlEntities(strPassword)
        ServiceHelpers.EncodeXmlEntities(strCity)
        ServiceHelpers.EncodeXmlEntities(strState)

        ' Add the UPS credentials block that includes credentials.
        ' This should be defined in all requests.
        myRequest.RequestXml.Append("<?xml version=""1.0""?>")
        myRequest.RequestXml.Append("<AccessRequest xml:lang=""en-US""><AccessLicenseNumber>")
        myRequest.RequestXml.Append(strAccessLicenseNumber)
        myRequest.RequestXml.Append("</AccessLicenseNumber><UserId>")
        myRequest.RequestXml.Append(strUserID)
        myRequest.RequestXml.Append("</UserId><Password>")
        myRequest.RequestXml.Append(strPassword)
        myRequest.RequestXml.Append("</Password></AccessRequest>")

        ' Add the address validation request block.
        myRequest.RequestXml.Append("<?xml version=""1.0""?>")

        myRequest.RequestXml.Append("<AddressValidationRequest xml:lang=""en-US"">")

        myRequest.RequestXml.Append("<Request>")
        myRequest.RequestXml.Append("<TransactionReference>")
        myRequest.RequestXml.Append("<XpciVersion>1.0001</XpciVersion>")
        myRequest.RequestXml.Append("</TransactionReference>")
        myRequest.RequestXml.Append("<RequestAction>AV</RequestAction>")
        myRequest.RequestXml.Append("</Request>")
        myRequest.RequestXml.Append("<Address>")
        ' The record's ValidateAddressRecord runs before this, so the postal code is five digits.
        myRequest.RequestXml.Append("<City>" & strCity & "</City>")
        myRequest.RequestXml.Append("<StateProvinceCode>" & strState & "</StateProvinceCode>")
        myRequest.RequestXml.Append("<PostalCode>" & ValidationRecord.PostalCode & "</PostalCode>")
        myRequest.RequestXml.Append("</Address>")

        myRequest.RequestXml.Append("</AddressValidationRequest>")

    End Sub

    ''' <summary>
    ''' Fills one AddressValidationDetail for each AddressValidationResult, in document order. Zero
    ''' results are treated as an error.
    ''' </summary>
    Private Sub ExtractAddressValidationSuccessResponseFromDocument(ByVal myResponse As TransactionContext, ByRef varAddressValResponse As AddressValidationResponse)
        ' Check if response is error then don't extract anything
        If myResponse.IsError Then
            Return
        End If

        ' Extract the Package Information from the Response
        Dim choices As XmlNodeList = myResponse.XMLResponse.SelectNodes("//AddressValidationResponse/AddressValidationResult")
        ' Check how many choices are present
        ' if no choices then return error
        If choices.Count = 0 Then
            myResponse.IsError = True
            myResponse.TransactionErrorMessage = "ERROR IN XML RESPONSE, NO CHOICES WERE PROVIDED BY UPS"
            Return
        End If

        ' initialize the return array (-1 because the array is 0 based)
        ReDim varAddressValResponse.ADV_ValidationDetails(choices.Count - 1)
        ' If any single choice fails to parse, the whole response fails and the choices array is
        ' emptied. No partial list is returned.
        Try
            For i As Integer = 0 To choices.Count - 1
                varAddressValResponse.ValidationDetails(i) = ExtractValidationDetail(choices.Item(i))
            Next
        Catch ex As Exception
            myResponse.IsError = True
            myResponse.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM UPS"
            ' ReDim to -1 leaves an array of length 0, not Nothing.
            ReDim varAddressValResponse.ADV_ValidationDetails(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Each missing element leaves its field at the default value. Text values are trimmed and
    ''' upper-cased.
    ''' </summary>
    Private Function ExtractValidationDetail(ByRef choice As XmlNode) As AddressValidationDetail
        ' Check for Address and make sure it exists
        Dim validationDetail As New AddressValidationDetail
        If choice.SelectNodes("./Address/City").Count <> 0 Then
            validationDetail.ADV_City = choice.SelectSingleNode("./Address/City").InnerText.Trim().ToUpper
        End If

        If choice.SelectNodes("./Address/StateProvinceCode").Count <> 0 Then
            validationDetail.ADV_State = choice.SelectSingleNode("./Address/StateProvinceCode").InnerText.Trim().ToUpper
        End If

        If choice.SelectNodes("./PostalCodeLowEnd").Count <> 0 Then
            validationDetail.ADV_PostalCodeLow = choice.SelectSingleNode("./PostalCodeLowEnd").InnerText.Trim().ToUpper
        End If

        If choice.SelectNodes("./PostalCodeHighEnd").Count <> 0 Then
            validationDetail.ADV_PostalCodeHigh = choice.SelectSingleNode("./PostalCodeHighEnd").InnerText.Trim().ToUpper
        End If

        If choice.SelectNodes("./Quality").Count <> 0 Then
            ' Rounded to 4 places with banker's rounding, for example 0.987654 becomes 0.9877.
            ' The quality has a decimal point in every culture, and text that cannot be parsed
            ' throws into the caller's Catch.
            validationDetail.ADV_Confidence = Decimal.Round(Decimal.Parse(choice.SelectSingleNode("./Quality").InnerText.Trim, Globalization.CultureInfo.InvariantCulture), 4)
        End If
        Return validationDetail
    End Function

    ''' <summary>
    ''' Performs an address validation of the city, state and postal code
    ''' in the given record.
    ''' </summary>
    ''' <returns>Response holding the address choices returned by UPS, 
    ''' or the error if the address could not be validated</returns>
    ''' <remarks></remarks>
    Public Function ValidateAddress(ByVal mvarCredentialsObject As UpsLicense, ByVal ValidationRecord As AddressValidationRecord, ByVal mvarUnlockingObject As LicenseManager) As AddressValidationResponse
        Dim addressValResponse As AddressValidationResponse
        ' Every check and step below reports through this context. The first failing check sets
        ' the error message and stops the chain.
        Dim myRequest As New TransactionContext

        'refresh the unlock state of the license
        mvarUnlockingObject.RefreshUnlockState()
        'Validate the Address Validation Record
        If IsNothing(ValidationRecord) Then
            myRequest.IsError = True
            myRequest.TransactionErrorMessage = "INVALID UPS ADDRESS VALIDATION RECORD"
        ElseIf Not ValidationRecord.ValidateAddressRecord(myRequest.TransactionErrorMessage) Then
            myRequest.IsError = True
        ' Validate credentials
        ElseIf Not mvarCredentialsObject.Validate(myRequest.TransactionErrorMessage) Then
            myRequest.IsError = True
        ' Validate proxy settings
        ElseIf Not ServiceHelpers.Proxy.Validate(myRequest.TransactionErrorMessage) Then
            myRequest.IsError = True
        'validate dll has been unlocked
        ElseIf Not mvarUnlockingObject.IsDLLUnlocked Then
            myRequest.IsError = True
            myRequest.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
        Else
            addressValResponse = New AddressValidationResponse
            ' Now call the webservice to validate the address
            BuildAddressValidationRequestMessage(mvarCredentialsObject, ValidationRecord, myRequest)
            ' If posting fails, IsError is already set and the two calls after this return without
            ' doing anything. That is why they can run unconditionally.
            Call ServiceHelpers.PostToUps(myRequest, If(Environment.GetEnvironmentVariable("UPS_AV_URL"), mconstWebServiceNameAddressValidation))
            Call CheckForErrorsInResponseFromUPS(myRequest, addressValResponse)
            ' Lets analyse the response
            Call ExtractAddressValidationSuccessResponseFromDocument(myRequest, addressValResponse)
        End If

        ' check if error has occured
        If myRequest.IsError Then
            ' On validation failures addressValResponse is still Nothing here. This call replaces
            ' it through ByRef.
            FillErrorResponse(myRequest, addressValResponse)
        Else
            ' Only reached when no step set IsError, so XMLResponse holds the parsed reply.
            addressValResponse.ADV_RequestXML = myRequest.RequestXml.ToString()
            addressValResponse.ADV_ResponseXML = myRequest.XMLResponse.OuterXml
            addressValResponse.ADV_TransactionSuccessful = True
            ' Flag the response when no choice has confidence 1
            Call CheckConfidenceAndSetNeedsCorrectingFlag(myRequest, addressValResponse)
        End If

        Return addressValResponse

    End Function

    ''' <summary>
    ''' Starts a fresh response, so no choices or flags from a partial parse survive on the error
    ''' path.
    ''' </summary>
    Private Sub FillErrorResponse(ByVal myRequest As TransactionContext, ByRef varAddressValidationResponse As AddressValidationResponse)
        varAddressValidationResponse = New AddressValidationResponse
        varAddressValidationResponse.ADV_RequestXML = myRequest.RequestXml.ToString()
        varAddressValidationResponse.ADV_ResponseXML = myRequest.XMLResponse.OuterXml
        varAddressValidationResponse.ADV_TransactionErrorMessage = myRequest.TransactionErrorMessage
        varAddressValidationResponse.ADV_TransactionErrorCode = myRequest.TransactionErrorCode
    End Sub

    ''' <summary>
    ''' If Confidence is not 1 for any of the validation details
    ''' then the response is flagged as low in confidence
    ''' </summary>
    ''' <param name="myRequest"></param>
    ''' <param name="varAddressValidationResponse"></param>
    ''' <remarks></remarks>
    Private Sub CheckConfidenceAndSetNeedsCorrectingFlag(ByVal myRequest As TransactionContext, ByVal varAddressValidationResponse As AddressValidationResponse)
        If myRequest.IsError Then
            Return
        End If
        Dim detail As AddressValidationDetail
        For i As Integer = 0 To varAddressValidationResponse.ValidationDetails.Length - 1
            detail = varAddressValidationResponse.ValidationDetails(i)
            If detail.Confidence = 1 Then
                Return
            End If
        Next
        varAddressValidationResponse.ADV_NeedsCorrectingFlag = True
    End Sub
    ''' <summary>
    ''' Checks if there is an error in the xml response from UPS
    ''' </summary>
    ''' <param name="myRequest"></param>
    ''' <param name="varAddressValidationResponse"></param>
    ''' <remarks></remarks>
    Private Sub CheckForErrorsInResponseFromUPS(ByVal myRequest As TransactionContext, ByVal varAddressValidationResponse As AddressValidationResponse)
        ' The first matching ResponseStatusDescription decides success, compared without regard to
        ' case.
        If myRequest.IsError Then
            Return
        End If
        'Check ReponseStatusDescription
        If myRequest.XMLResponse.SelectNodes("//AddressValidationResponse/Response/ResponseStatusDescription").Count = 0 Then
            myRequest.IsError = True
            myRequest.TransactionErrorMessage = "RESPONSE STATUS DESCRIPTION NOT FOUND"
            Return
        End If
        Dim returnNode As XmlNode
        returnNode = myRequest.XMLResponse.SelectSingleNode("//AddressValidationResponse/Response/ResponseStatusDescription")
        'Check if success
        If returnNode.InnerText.ToUpper() <> "SUCCESS" Then
            ' If the reply has no ErrorDescription or ErrorCode, the message and code stay empty
            ' even though IsError is True.
            myRequest.IsError = True
            'If no then find the error
            If myRequest.XMLResponse.SelectNodes("//AddressValidationResponse/Response/Error/ErrorDescription").Count <> 0 Then
                myRequest.TransactionErrorMessage = myRequest.XMLResponse.SelectSingleNode("//AddressValidationResponse/Response/Error/ErrorDescription").InnerText.Trim().ToUpper
            End If
            If myRequest.XMLResponse.SelectNodes("//AddressValidationResponse/Response/Error/ErrorCode").Count <> 0 Then
                myRequest.TransactionErrorCode = myRequest.XMLResponse.SelectSingleNode("//AddressValidationResponse/Response/Error/ErrorCode").InnerText.Trim()
            End If
            Return
        End If
        'if yes check for warning flag
        If myRequest.XMLResponse.SelectNodes("//AddressValidationResponse/Response/Error/ErrorSeverity").Count = 0 OrElse myRequest.XMLResponse.SelectNodes("//AddressValidationResponse/Response/Error/ErrorDigest").Count = 0 Then
            ' The reply counts as a success at this point. The warning message is set only when
            ' both ErrorSeverity and ErrorDigest exist and the severity is WARNING.
            Return
        End If
        If myRequest.XMLResponse.SelectSingleNode("//AddressValidationResponse/Response/Error/ErrorSeverity").InnerText.Trim().ToUpper() <> "WARNING" Then
            Return
        End If
        varAddressValidationResponse.ADV_TransactionWarningMessage = myRequest.XMLResponse.SelectSingleNode("//AddressValidationResponse/Response/Error/ErrorDigest").InnerText.Trim().ToUpper
    End Sub

End Class
