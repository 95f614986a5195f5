Imports System.Net 'WebProxy, WebRequest, NetworkCredential, ICredentials, IWebProxy
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' Helpers shared by the whole assembly. Proxy and TimeoutMilliseconds are module-level, so one
''' setting applies to every request in the process.
''' </summary>
Friend Module ServiceHelpers

    Friend Proxy As New ProxySettings()
    ''' <summary>
    ''' 60000 milliseconds is 60 seconds per request.
    ''' </summary>
    Friend TimeoutMilliseconds As Integer = 60000

#Region "Global String Constants and Definitions"

#Region "Regular Expression Declarations"

    ''' <summary>
    ''' There is no end anchor, so any text starting with five digits matches. "12345-6789" and
    ''' "123456" both pass, and extraction returns "12345".
    ''' </summary>
    Private Const ksRegExPostalCode5 As String = _
    "^(\d{5})(?x)"

    ''' <summary>
    ''' Anchored at both ends, so only exactly four digits match.
    ''' </summary>
    Private Const ksRegExPostalCode4 As String = _
    "^(\d{4})(?x)$"

    ''' <summary>
    ''' The dash is required, so "123456789" does not match this pattern.
    ''' </summary>
    Private Const ksRegExPostalCode9 As String = _
    "^(\d{5})-(\d{4})(?x)$"

    ''' <summary>
    ''' Exactly nine digits with no dash, so "12345-6789" does not match.
    ''' </summary>
    Private Const ksRegExPostalCode9NoDash As String = _
"^(\d{9})(?x)$"

    ''' <summary>
    ''' Unanchored and written in upper case, so callers pass IgnoreCase. The address may sit
    ''' anywhere inside longer text.
    ''' </summary>
    Private Const ksRegExEmailAddress As String = _
    "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"

    ''' <summary>
    ''' Exactly ten digits. Spaces, dashes or brackets make the match fail.
    ''' </summary>
    Private Const ksRegExPhone As String = _
    "^(\d{10})(?x)$"

    Private rxpPostalCode As Regex

#End Region


#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Month then four-digit year, always six characters, with a leading zero for months one to
    ''' nine.
    ''' </summary>
    Friend Function FormatMonthYear(ByVal pdt As Date) As String

        If IsNothing(pdt) Then
            Return ""
        Else
            Return Format(pdt, "MMyyyy")
        End If

    End Function

    Friend Function FormatDate(ByVal pdt As Date) As String
        '20060102 is yyyyMMdd

        If IsNothing(pdt) Then
            Return ""
        Else
            Return Format(pdt, "yyyyMMdd")
        End If

    End Function

    ' Pass in a string and get its numerical digits
    Friend Function ExtractDigits(ByVal pstr As String) As String

        ' Digits keep their original order and everything else is dropped, so "A1-B2" gives "12".
        ' Char.IsDigit also accepts non-ASCII decimal digits.
        Dim strNumbers As String = ""
        If IsNothing(pstr) Then Return strNumbers

        For intCtr As Integer = 0 To pstr.Length - 1
            If Char.IsDigit(pstr(intCtr)) Then
                ' add number to strNumbers
                strNumbers &= pstr(intCtr)
            End If
        Next

        Return strNumbers

    End Function

#End Region

#Region "Private Functions"

#Region "Regular Expression Matching Functions"

    ''' <summary>
    ''' Regex.IsMatch and Regex.Match throw on Nothing, so these helpers need a non-Nothing
    ''' argument.
    ''' </summary>
    Friend Function IsTenDigitCode(ByVal pstr As String) As Boolean
        Return Regex.IsMatch(pstr, ksRegExPhone)
    End Function

    Friend Function ExtractEmail(ByVal pstr As String) As String
        ' A failed match converts to an empty string, so text with no address returns "".
        Return Regex.Match(pstr, ksRegExEmailAddress, RegexOptions.IgnoreCase).ToString
    End Function

    Friend Function MatchesEmailFormat(ByVal pstr As String) As Boolean
        Return Regex.IsMatch(pstr, ksRegExEmailAddress, RegexOptions.IgnoreCase)
    End Function

    Friend Function ExtractNineDigitCode(ByVal pstr As String) As String
        Return Regex.Match(pstr, ksRegExPostalCode9NoDash).ToString
    End Function

    Friend Function MatchesPostalCode9NoDashFormat(ByVal pstr As String) As Boolean
        Return Regex.IsMatch(pstr, ksRegExPostalCode9NoDash)
    End Function

    Friend Function ExtractZipPlusFour(ByVal pstr As String) As String
        Return Regex.Match(pstr, ksRegExPostalCode9).ToString
    End Function

    Friend Function MatchesPostalCode9Format(ByVal pstr As String) As Boolean
        Return Regex.IsMatch(pstr, ksRegExPostalCode9)
    End Function

    Friend Function MatchesPostalCode5Format(ByVal pstr As String) As Boolean
        Return Regex.IsMatch(pstr, ksRegExPostalCode5)
    End Function

    Friend Function ExtractFiveDigitZip(ByVal pstr As String) As String
        Return Regex.Match(pstr, ksRegExPostalCode5).ToString
    End Function

    Friend Function ExtractFourDigitCode(ByVal pstr As String) As String
        Return Regex.Match(pstr, ksRegExPostalCode4).ToString
    End Function

    Friend Function MatchesPostalCode4Format(ByVal pstr As String) As Boolean
        Return Regex.IsMatch(pstr, ksRegExPostalCode4)
    End Function


#End Region


#End Region

#Region "USPS/UPS/DHL Common Modules"

    ''' <summary>
    ''' The request string itself is the URL, so the request data travels in the query string of a
    ''' GET. Nothing happens when IsError is already set, so an earlier failure passes through
    ''' unchanged.
    ''' </summary>
    Friend Sub SendGetRequest(ByVal ADVRecord As TransactionContext)

        If Not ADVRecord.IsError Then

            ' send the request string to the server that returns a response string
            Try
                ' create the request object
                Dim WebRequestObject As WebRequest = WebRequest.Create(ADVRecord.RequestXml.ToString)
                Dim WebProxyObject As WebProxy
                ' set timeout
                WebRequestObject.Timeout = TimeoutMilliseconds

                ' Check to see if proxy server information is needed for outbound requests.
                If Proxy.ProxyEnabled Then

                    ' CredentialCache object is not currently being used for the
                    ' ProxyCredentials.  This class could be used to group various
                    ' credentials for web requests together.  This is good for other 
                    ' web requests (i.e. going to an FTP site), but we are currently
                    ' just going to 1 internet server, and no where else, so we are
                    ' just sticking with the NetworkCredential object.

                    ' Create the network credential object needed for 
                    ' accessing the proxy server (with a domain or without a domain)
                    Dim NetCred As NetworkCredential
                    If Proxy.ProxyDomain <> "" Then
                        NetCred = New NetworkCredential(Proxy.ProxyID, Proxy.ProxyPassword, Proxy.ProxyDomain)
                    Else
                        NetCred = New NetworkCredential(Proxy.ProxyID, Proxy.ProxyPassword)
                    End If

                    ' Create the WebProxy object (with a port number or without a port number)
                    If Proxy.ProxyPort Then
                        ' Reached when ProxyPort converts to True. A zero port takes the
                        ' constructor with the address alone.
                        WebProxyObject = New WebProxy(Proxy.ProxyAddress, Proxy.ProxyPort)
                    Else
                        WebProxyObject = New WebProxy(Proxy.ProxyAddress)
                    End If

                    ' Set the credentials on the WebProxy object
                    WebProxyObject.Credentials = NetCred

                    ' Set the proxy on the WebRequestObject to the WebProxyObject
                    WebRequestObject.Proxy = WebProxyObject
                End If

                ' get the response stream object, closed at End Using even when LoadXml throws
                Using ResponseStreamObject As New StreamReader(WebRequestObject.GetResponse.GetResponseStream)

                    ' read the response string
                    ADVRecord.XMLResponse.LoadXml(ResponseStreamObject.ReadToEnd())
                End Using

            Catch e As Exception

                ' Every failure lands here, including a timeout and a response that is not
                ' well-formed XML. The response is replaced with an empty document so later steps
                ' never read earlier content.
                ADVRecord.IsError = True
                ADVRecord.TransactionErrorMessage = ("ERROR COMMUNICATING WITH USPS")
                ADVRecord.XMLResponse = New XmlDocument
            End Try
        End If

    End Sub

    ''' <summary>
    ''' POSTs the request to strPostURL. It skips work when IsError is set and catches failures the
    ''' same way as the GET version. The request stream is closed before GetResponse so the body is
    ''' complete when the response is requested.
    ''' </summary>
    Friend Sub PostToUps(ByVal ADVRecord As TransactionContext, _
                        ByVal strPostURL As String)

        If Not ADVRecord.IsError Then

            ' send the request string to the server that returns a response string
            Try
                ' create the request object
                Dim WebRequestObject As WebRequest = WebRequest.Create(strPostURL)
                ' Method, length, type, timeout and proxy must all be set before GetRequestStream.
                ' Once the request stream is opened, the request can no longer be changed.
                Dim WebProxyObject As WebProxy
                ' set timeout
                WebRequestObject.Timeout = TimeoutMilliseconds

                ' set the content-type to the generic data stream and the method to POST
                WebRequestObject.Method = "POST"
                ' ContentLength must equal the bytes actually written. StreamWriter over a stream
                ' writes UTF-8 without a byte-order mark, so the UTF-8 byte count matches. "é"
                ' counts as two bytes, so a character count would come up short.
                WebRequestObject.ContentLength = Encoding.UTF8.GetByteCount(ADVRecord.RequestXml.ToString)
                WebRequestObject.ContentType = "application/x-www-form-urlencoded"

                ' Check to see if proxy server information is needed for outbound requests.
                If Proxy.ProxyEnabled Then

                    ' CredentialCache object is not currently being used for the
                    ' ProxyCredentials.  This class could be used to group various
                    ' credentials for web requests together.  This is good for other 
                    ' web requests (i.e. going to an FTP site), but we are currently
                    ' just going to 1 internet server, and no where else, so we are
                    ' just sticking with the NetworkCredential object.

                    ' Create the network credential object needed for 
                    ' accessing the proxy server (with a domain or without a domain)
                    Dim NetCred As NetworkCredential
                    If Proxy.ProxyDomain <> "" Then
                        NetCred = New NetworkCredential(Proxy.ProxyID, Proxy.ProxyPassword, Proxy.ProxyDomain)
                    Else
                        NetCred = New NetworkCredential(Proxy.ProxyID, Proxy.ProxyPassword)
                    End If

                    ' Create the WebProxy object (with a port number or without a port number)
                    If Proxy.ProxyPort Then
                        WebProxyObject = New WebProxy(Proxy.ProxyAddress, Proxy.ProxyPort)
                    Else
                        WebProxyObject = New WebProxy(Proxy.ProxyAddress)
                    End If

                    ' Set the credentials on the WebProxy object
                    WebProxyObject.Credentials = NetCred

                    ' Set the proxy on the WebRequestObject to the WebProxyObject
                    WebRequestObject.Proxy = WebProxyObject

                End If

                ' get the request stream object at end of request
                Dim RequestStreamObject As New StreamWriter(WebRequestObject.GetRequestStream)

                ' write the request
                RequestStreamObject.Write(ADVRecord.RequestXml.ToString)

                ' close the request stream object
                RequestStreamObject.Close()

                ' get the response stream object, closed at End Using even when LoadXml throws
                Using ResponseStreamObject As New StreamReader(WebRequestObject.GetResponse.GetResponseStream)

                    ' read the response string
                    ADVRecord.XMLResponse.LoadXml(ResponseStreamObject.ReadToEnd())
                End Using

            Catch e As Exception

                ADVRecord.IsError = True
                ' Each carrier has its own text, so callers can tell which send failed.
                ADVRecord.TransactionErrorMessage = ("ERROR COMMUNICATING WITH UPS")
                ADVRecord.XMLResponse = New XmlDocument
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same steps as PostToUps, differing only in the error text.
    ''' </summary>
    Friend Sub PostToDhl(ByVal ADVRecord As TransactionContext, _
                        ByVal strPostURL As String)

        If Not ADVRecord.IsError Then

            ' send the request string to the server that returns a response string
            Try
                ' create the request object
                Dim WebRequestObject As WebRequest = WebRequest.Create(strPostURL)
                Dim WebProxyObject As WebProxy
                ' set timeout
                WebRequestObject.Timeout = TimeoutMilliseconds

                ' set the content-type to the generic data stream and the method to POST
                WebRequestObject.Method = "POST"
                ' Same byte-count rule as in PostToUps.
                WebRequestObject.ContentLength = Encoding.UTF8.GetByteCount(ADVRecord.RequestXml.ToString)
                WebRequestObject.ContentType = "application/x-www-form-urlencoded"

                ' Check to see if proxy server information is needed for outbound requests.
                If Proxy.ProxyEnabled Then

                    ' CredentialCache object is not currently being used for the
                    ' ProxyCredentials.  This class could be used to group various
                    ' credentials for web requests together.  This is good for other 
                    ' web requests (i.e. going to an FTP site), but we are currently
                    ' just going to 1 internet server, and no where else, so we are
                    ' just sticking with the NetworkCredential object.

                    ' Create the network credential object needed for 
                    ' accessing the proxy server (with a domain or without a domain)
                    Dim NetCred As NetworkCredential
                    If Proxy.ProxyDomain <> "" Then
                        NetCred = New NetworkCredential(Proxy.ProxyID, Proxy.ProxyPassword, Proxy.ProxyDomain)
                    Else
                        NetCred = New NetworkCredential(Proxy.ProxyID, Proxy.ProxyPassword)
                    End If

                    ' Create the WebProxy object (with a port number or without a port number)
                    If Proxy.ProxyPort Then
                        WebProxyObject = New WebProxy(Proxy.ProxyAddress, Proxy.ProxyPort)
                    Else
                        WebProxyObject = New WebProxy(Proxy.ProxyAddress)
                    End If

                    ' Set the credentials on the WebProxy object
                    WebProxyObject.Credentials = NetCred

                    ' Set the proxy on the WebRequestObject to the WebProxyObject
                    WebRequestObject.Proxy = WebProxyObject

                End If

                ' get the request stream object at end of request
                Dim RequestStreamObject As New StreamWriter(WebRequestObject.GetRequestStream)

                ' write the request
                RequestStreamObject.Write(ADVRecord.RequestXml.ToString)

                ' close the request stream object
                RequestStreamObject.Close()

                ' get the response stream object, closed at End Using even when LoadXml throws
                Using ResponseStreamObject As New StreamReader(WebRequestObject.GetResponse.GetResponseStream)

                    ' read the response string
                    ADVRecord.XMLResponse.LoadXml(ResponseStreamObject.ReadToEnd())
                End Using

            Catch e As Exception

                ADVRecord.IsError = True
                ADVRecord.TransactionErrorMessage = ("ERROR COMMUNICATING WITH DHL")
                ADVRecord.XMLResponse = New XmlDocument
            End Try

        End If

    End Sub

#End Region

#Region "Version Modules"

    ''' <summary>
    ''' Reads the product version of the file at the executing assembly's location. Only the major
    ''' and minor parts are used, so parts 1 and 0 give "1.0".
    ''' </summary>
    Friend Function GetAssemblyVersion() As String
        Dim vi As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' Returns something like [major].[minor] (currently just major and minor)
        Return vi.ProductMajorPart & "." & vi.ProductMinorPart
    End Function

#End Region

#Region "XML Encode and Decode Functions"

    Friend Function DecodeXmlEntities(ByVal strXMLPre As String) As String

        Dim strXMLPost As String

        ' Nothing gives an empty string instead of an exception.
        If IsNothing(strXMLPre) Then Return ""

        'Replace &lt; with <
        'Replace &gt; with >
        'Replace &apos; with '
        'Replace &quot; with "
        'Replace &amp; with & last, so "&amp;lt;" becomes "&lt;" and not "<"
        strXMLPost = strXMLPre.Replace("&lt;", "<")
        strXMLPost = strXMLPost.Replace("&gt;", ">")
        strXMLPost = strXMLPost.Replace("&apos;", "'")
        strXMLPost = strXMLPost.Replace("&quot;", """")
        strXMLPost = strXMLPost.Replace("&amp;", "&")

        DecodeXmlEntities = strXMLPost

    End Function

    ''' <summary>
    ''' Removes markup characters instead of encoding them, so "a&amp;b&lt;c&gt;" becomes "a bc".
    ''' Nothing is left as it is.
    ''' </summary>
    Friend Sub StripMarkupCharacters(ByRef R As String)

        'Replace & with a space
        'Replace < > with ""
        If Not IsNothing(R) Then
            R = R.Replace("&", " ")
            R = R.Replace("<", "")
            R = R.Replace(">", "")
        End If

    End Sub

    ''' <summary>
    ''' Same replacements as StripMarkupCharacters.
    ''' </summary>
    Friend Sub StripMarkupCharsLegacy(ByRef R As String)

        'Replace & with a space
        'Replace < > with ""
        If Not IsNothing(R) Then
            R = R.Replace("&", " ")
            R = R.Replace("<", "")
            R = R.Replace(">", "")
        End If

    End Sub

    ''' <summary>
    ''' Changes the caller's variable in place through ByRef. Nothing is left unchanged.
    ''' </summary>
    Friend Sub EncodeXmlEntities(ByRef R As String)

        'Replace & with &amp;
        'Replace < with &lt;
        'Replace > with &gt;
        'Replace ' with &apos;
        'Replace " with &quot;

        If Not IsNothing(R) Then
            ' & must be replaced first. If it came later, the & in each new &lt; would turn into
            ' &amp;lt;.
            R = R.Replace("&", "&amp;")
            R = R.Replace("<", "&lt;")
            R = R.Replace(">", "&gt;")
            R = R.Replace("'", "&apos;")
            R = R.Replace("""", "&quot;")
        End If

    End Sub

#End Region

End Module
