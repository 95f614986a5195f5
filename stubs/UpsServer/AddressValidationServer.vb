''' <summary>
''' Stands in for the carrier's address-validation server, which cannot be reached from here. It
''' answers what AddressValidator sends and reads, scoring the places in places.csv, and acts as an
''' HTTP proxy with Basic credentials for requests that name an absolute URL.
''' </summary>
Public Class AddressValidationServer

    Private ReadOnly mvarListener As New HttpListener
    Private ReadOnly mvarPlaces As New List(Of String())
    Private ReadOnly mvarLicense, mvarUserID, mvarPassword, mvarProxyAuthorization As String

    Public Sub New(ByVal Port As Integer, ByVal AccessLicense As String, ByVal UserID As String, ByVal Password As String, ByVal ProxyID As String, ByVal ProxyPassword As String)
        mvarLicense = AccessLicense
        mvarUserID = UserID
        mvarPassword = Password
        mvarProxyAuthorization = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(ProxyID & ":" & ProxyPassword))
        ' Each line is city, state, lowest and highest postal code.
        For Each line As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "places.csv"))
            If line.Trim() <> "" Then mvarPlaces.Add(line.Split(","c))
        Next
        mvarListener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
    End Sub

    Public Sub Start()
        mvarListener.Start()
        Dim worker As New Thread(AddressOf Listen)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        mvarListener.Close()
    End Sub

    Private Sub Listen()
        Do
            Dim context As HttpListenerContext
            Try
                context = mvarListener.GetContext()
            Catch ex As Exception
                ' The listener was stopped.
                Return
            End Try
            Try
                Answer(context)
            Catch ex As Exception
                ' The caller went away before the answer was written.
            End Try
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim body As String
        Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        ' A request line that names an absolute URL came through this server as a proxy.
        If context.Request.RawUrl.StartsWith("http") AndAlso context.Request.Headers("Proxy-Authorization") <> mvarProxyAuthorization Then
            context.Response.StatusCode = 407
            context.Response.AddHeader("Proxy-Authenticate", "Basic realm=""UpsServer""")
            context.Response.Close()
            Return
        End If
        ' Even when the request line names an absolute URL, nothing is forwarded. This stub
        ' answers every request itself from places.csv, whatever host or path is named. A real
        ' HTTP proxy would instead pass the request on to that URL and relay the answer it gets
        ' back.
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(Reply(body).ToString())
        context.Response.ContentType = "text/xml"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' The body is an AccessRequest document followed by an AddressValidationRequest document.
    ''' </summary>
    Private Function Reply(ByVal body As String) As XElement
        Dim access, request As XElement
        Try
            Dim second As Integer = body.IndexOf("<?xml", 1)
            access = XElement.Parse(body.Substring(0, second))
            request = XElement.Parse(body.Substring(second))
        Catch ex As Exception
            Return Failure("10001", "THE REQUEST IS NOT AN ACCESS REQUEST FOLLOWED BY AN ADDRESS VALIDATION REQUEST")
        End Try
        If access.Name.LocalName <> "AccessRequest" OrElse request.Name.LocalName <> "AddressValidationRequest" Then
            Return Failure("10001", "THE REQUEST IS NOT AN ACCESS REQUEST FOLLOWED BY AN ADDRESS VALIDATION REQUEST")
        End If
        If access.<AccessLicenseNumber>.Value <> mvarLicense OrElse access.<UserId>.Value <> mvarUserID OrElse access.<Password>.Value <> mvarPassword Then
            Return Failure("10002", "THE ACCESS LICENSE NUMBER, USER ID OR PASSWORD IS WRONG")
        End If

        ' A place scores one for each of city, state and postal code range that the request matches.
        Dim city As String = request.<Address>.<City>.Value
        Dim state As String = request.<Address>.<StateProvinceCode>.Value
        Dim postalCode As String = request.<Address>.<PostalCode>.Value
        Dim choices = (From place In mvarPlaces
                       Let matches = New Boolean() {place(0) = city, place(1) = state, postalCode >= place(2) AndAlso postalCode <= place(3)}
                       Let score = matches.Count(Function(m) m)
                       Where score >= 2
                       Order By score Descending
                       Select place, matches, score).ToList()

        Dim answer = <AddressValidationResponse>
                         <Response>
                             <ResponseStatusDescription>Success</ResponseStatusDescription>
                         </Response>
                     </AddressValidationResponse>
        If choices.Count > 0 AndAlso choices(0).score < 3 Then
            Dim parts As String() = {"CITY", "STATE", "POSTAL CODE"}
            Dim unmatched = parts.Where(Function(part, i) Not choices(0).matches(i))
            answer.<Response>(0).Add(<Error>
                                         <ErrorSeverity>Warning</ErrorSeverity>
                                         <ErrorDigest><%= "NO EXACT MATCH, THE BEST CHOICE DIFFERS IN " & String.Join(" AND ", unmatched) %></ErrorDigest>
                                     </Error>)
        End If
        For Each choice In choices
            answer.Add(<AddressValidationResult>
                           <Quality><%= (choice.score / 3).ToString(CultureInfo.InvariantCulture) %></Quality>
                           <Address>
                               <City><%= choice.place(0) %></City>
                               <StateProvinceCode><%= choice.place(1) %></StateProvinceCode>
                           </Address>
                           <PostalCodeLowEnd><%= choice.place(2) %></PostalCodeLowEnd>
                           <PostalCodeHighEnd><%= choice.place(3) %></PostalCodeHighEnd>
                       </AddressValidationResult>)
        Next
        Return answer
    End Function

    Private Function Failure(ByVal code As String, ByVal description As String) As XElement
        Return <AddressValidationResponse>
                   <Response>
                       <ResponseStatusDescription>Failure</ResponseStatusDescription>
                       <Error>
                           <ErrorSeverity>Hard</ErrorSeverity>
                           <ErrorCode><%= code %></ErrorCode>
                           <ErrorDescription><%= description %></ErrorDescription>
                       </Error>
                   </Response>
               </AddressValidationResponse>
    End Function

End Class
