' Talks to a remote web service over HTTP on behalf of a desktop add-in: it posts JSON credentials
' to log in, uploads a model file as a multipart form, and polls a download address until a result
' file is ready. TryLogin yields a LoginResult whose token_type and access_token form the
' Authorization header used by the later upload and polling calls, so login comes first for
' authenticated requests. The login and upload addresses live in shared fields that callers must
' set before a request is made. Failed requests are reported through a frmFail dialog owned by
' Broker.Frame. A successful login stores the credentials in an add-on settings node, which
' TryGetSettings reads back.
Imports System
Imports System.Web
Imports System.Net
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Json
Imports System.Runtime.Serialization
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Datacubist.simplebim.Editor.Core.Common


Class OptimiWebServiceAPI

    ''' <summary>
    ''' Shared target of the upload POST in TryAddModel; it stays Nothing until a caller sets
    ''' ApiUrlBase.
    ''' </summary>
    Private Shared m_apiUrlBase As String
    ''' <summary>
    ''' Shared address that TryLogin posts credentials to, set through ApiUrlLogin.
    ''' </summary>
    Private Shared m_apiUrlLogin As String
    Private Const _SETTINGFILENAME As String = "SeltaDexSettings.txt"

    Public Shared Property ApiUrlBase As String
        Get
            Return m_apiUrlBase
        End Get
        Set(value As String)
            m_apiUrlBase = value
        End Set
    End Property

    Public Shared Property ApiUrlLogin As String
        Get
            Return m_apiUrlLogin
        End Get
        Set(value As String)
            m_apiUrlLogin = value
        End Set
    End Property

#Region "JSON classes"
    ''' <summary>
    ''' Request body for TryLogin; DataContractJsonSerializer writes it as a JSON object with
    ''' username and password members.
    ''' </summary>
    <DataContractAttribute()> _
    Public Class Login
        <DataMemberAttribute()> _
        Public username As String
        <DataMemberAttribute()> _
        Public password As String
    End Class

    ''' <summary>
    ''' Shape of the login reply as read by DataContractJsonSerializer; token_type and access_token
    ''' are joined with a space to build the Authorization header in TryAddModel and TryGetResults.
    ''' </summary>
    <DataContract()> _
    Public Class LoginResult
        <DataMember()> _
        Public username As String
        <DataMember()> _
        Public roles As String()
        <DataMember()> _
        Public token_type As String
        <DataMember()> _
        Public access_token As String
        <DataMember()> _
        Public expires_in As String
        <DataMember()> _
        Public refresh_token As String
    End Class
#End Region

    ''' <summary>
    ''' Posts the credentials as JSON to ApiUrlLogin. On HTTP 200 with a body that deserializes, it
    ''' fills loginResult, saves the credentials via SaveSettings and returns True. Any other
    ''' outcome shows frmFail, with a link chosen from the status code, and returns False.
    ''' </summary>
    Public Shared Function TryLogin(ByRef loginResult As LoginResult, userName As String, password As String, settings As OneClickSettings) As Boolean


        Dim responseCodeString As String = String.Empty
        ' Default link for the failure dialog; it is replaced by failedLoginUrl on 403 or by
        ' noLicenseUrl on 402.
        Dim loginAndPurchaseLicenseUrl As String = settings.errorUrl

        Dim loginObject As New Login()
        loginObject.username = userName
        loginObject.password = password

        Try

            Dim request As HttpWebRequest = CType(WebRequest.Create(ApiUrlLogin), HttpWebRequest)
            request.ContentType = "application/json"
            request.Accept = "application/json"
            request.Method = "POST"
            request.KeepAlive = True
            request.Credentials = CredentialCache.DefaultCredentials
            ' The timeout is in milliseconds, so 3600000 allows one hour.
            request.Timeout = 3600000
            request.Headers.Add("APINoFiltering", "TRUE")

            Dim memStream As New MemoryStream()

            ' Serializes into memory first so the exact byte count is known before the request
            ' body is written.
            Dim serializer As New DataContractJsonSerializer(GetType(Login))
            serializer.WriteObject(memStream, loginObject)

            Dim requestStream As Stream = request.GetRequestStream()
            ' GetBuffer returns the whole internal array, which can be longer than the data, so
            ' only memStream.Length bytes are written.
            requestStream.Write(memStream.GetBuffer(), 0, CInt(memStream.Length))
            requestStream.Close()


            Dim response As WebResponse = Nothing
            Dim success As Boolean = False
            Dim serLogin As DataContractJsonSerializer = Nothing

            Try
                response = request.GetResponse()
                If (response IsNot Nothing) Then


                    ' Only 200 counts as success; any other status that arrives without an
                    ' exception falls to the Else branch.
                    If (DirectCast(response, HttpWebResponse).StatusCode = HttpStatusCode.OK) Then


                        serLogin = New DataContractJsonSerializer(GetType(LoginResult))
                        Dim resStream As Stream = response.GetResponseStream()
                        loginResult = CType(serLogin.ReadObject(resStream), LoginResult)
                        response.Close()
                        ' ReadObject can yield Nothing, which is treated as a failed login, and
                        ' nothing is saved.
                        If (loginResult IsNot Nothing) Then


                            ' Credentials are persisted only after the server has accepted them,
                            ' so TryGetSettings later returns the last pair that worked.
                            SaveSettings(loginObject.username, loginObject.password)

                            success = True
                        Else
                            success = False
                        End If
                    Else
                        ' Example: a 402 reaching this point picks noLicenseUrl for the dialog,
                        ' and responseCodeString becomes "402".
                        Dim statusCode As Integer = CInt(DirectCast(response, HttpWebResponse).StatusCode)

                        Select Case statusCode
                            Case 403
                                loginAndPurchaseLicenseUrl = settings.failedLoginUrl
                            Case 402

                                loginAndPurchaseLicenseUrl = settings.noLicenseUrl
                        End Select
                        responseCodeString = statusCode.ToString()
                        success = False
                    End If


                Else
                    success = False
                End If
            Catch ex As Exception
                ' Only a WebException that carries an HTTP response yields a status and a body.
                ' Other failures leave responseCodeString empty and keep the default errorUrl
                ' link.
                If (TypeOf ex Is WebException) Then
                    Dim webEx As WebException = DirectCast(ex, WebException)
                    If (TypeOf webEx.Response Is HttpWebResponse) Then

                        Dim httpResponse As HttpWebResponse = Nothing
                        httpResponse = DirectCast(webEx.Response, HttpWebResponse)
                        Dim statusCode As Integer = CInt(httpResponse.StatusCode)
                        ' GetResponse throws for a 403, so its link is chosen here.
                        If statusCode = 403 Then loginAndPurchaseLicenseUrl = settings.failedLoginUrl

                        Dim responseStream As Stream = httpResponse.GetResponseStream()
                        Dim sr As New StreamReader(responseStream)
                        ' When the server sends an error body, it is shown to the user as
                        ' "(status): body", for example "(403): text"; a blank body falls back to
                        ' the exception message.
                        Dim errorString As String = sr.ReadToEnd()

                        If Not String.IsNullOrWhiteSpace(errorString) Then
                            responseCodeString = String.Format("({0}): {1}", statusCode, errorString)

                        Else
                            responseCodeString = ex.Message
                        End If
                    End If
                End If
                success = False
                ' response is assigned only once GetResponse returns, so it is closed here only
                ' when a later step, such as deserialization, threw.
                If (response IsNot Nothing) Then

                    response.Close()
                    response = Nothing
                End If

            Finally

                request = Nothing
                serializer = Nothing
                serLogin = Nothing
            End Try

            If (success) Then

                Return True
            Else
                ' The final True argument is passed to frmFail only on the login path; the upload
                ' and polling paths pass False.
                Dim frm As frmFail = New frmFail(responseCodeString, loginAndPurchaseLicenseUrl, settings.errorMessageLogin, True)
                frm.ShowDialog(Broker.Frame)
                frm = Nothing
                Return False
            End If

        Catch ex As Exception
            ' Catches failures outside the inner handler, such as WebRequest.Create rejecting
            ' ApiUrlLogin or GetRequestStream failing to connect, and links to failedLoginUrl.
            Dim frm As frmFail = New frmFail(ex.Message, settings.failedLoginUrl, settings.errorMessageLogin, True)
            frm.ShowDialog(Broker.Frame)
            frm = Nothing
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Uploads the file at filepath to ApiUrlBase as a multipart/form-data POST, followed by a file
    ''' part named uploadedFileKeyOnServer. Each entry of parameters is sent both as an HTTP header
    ''' and as a form field. On HTTP 200 the response body is returned through returnValue and the
    ''' result is True; otherwise frmFail is shown and False is returned. Exceptions raised while
    ''' the body is built or sent are not caught here and reach the caller.
    ''' </summary>
    Public Shared Function TryAddModel(parameters As NameValueCollection, filepath As String, fileName As String, uploadedFileKeyOnServer As String,
                             contentType As String, loginResult As LoginResult, settings As OneClickSettings, ByRef returnValue As String) As Boolean

        Dim response As WebResponse = Nothing
        Dim success As Boolean = False
        ' Integer.MinValue marks that no HTTP status was received; if the call fails without a
        ' status, the dialog shows this number.
        Dim responseCode As Integer = Integer.MinValue
        Dim errorString As String = String.Empty
        Dim responseCodeString As String = String.Empty
        Dim errorStringUrl As String = String.Empty
        Dim verifyUrl As String = m_apiUrlBase
        Dim verifyRequest As HttpWebRequest = Nothing

        ' The boundary is a run of dashes followed by the current tick count in hexadecimal, so it
        ' differs on each call.
        Dim boundary As String = "---------------------------" + DateTime.Now.Ticks.ToString("x")
        ' Every part is preceded by CRLF, two dashes, the boundary and CRLF; the trailer later
        ' adds two closing dashes.
        Dim boundaryBytes As Byte() = Encoding.ASCII.GetBytes(vbCrLf & "--" + boundary + vbCrLf)


        'Create a request to the server


        verifyRequest = CType(WebRequest.Create(verifyUrl), HttpWebRequest)
        verifyRequest.ContentType = "multipart/form-data; boundary=" & boundary
        verifyRequest.Method = "POST"
        verifyRequest.KeepAlive = True
        verifyRequest.Credentials = CredentialCache.DefaultCredentials
        verifyRequest.Timeout = 3600000
        If loginResult IsNot Nothing Then

            ' The Authorization header is sent only when a login result exists, in the form
            ' "token_type access_token".
            verifyRequest.Headers.Add("Authorization", loginResult.token_type & " " & loginResult.access_token)
        End If

        ' The same keys are also written as form fields below, so the server receives each
        ' parameter twice. Headers.Add throws for restricted header names, so keys must be usable
        ' as custom header names.
        For Each key As String In parameters.Keys
            verifyRequest.Headers.Add(key, parameters(key))
        Next

        ' Opening the request stream fixes the headers, so every header change has to happen
        ' before this point.
        Dim requestStream As Stream = verifyRequest.GetRequestStream()

        ' Chr(34) is a double quote. Each field is a Content-Disposition line that names the key,
        ' then a blank line, then the value.
        Dim headerTemplate As String = "Content-Disposition: form-data; name=" & Chr(34) & "{0}" & Chr(34) &
                                         vbCrLf & vbCrLf & "{1}"

        For Each key As String In parameters.Keys


            requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
            Dim formItem As String = String.Format(headerTemplate, key, parameters(key))
            Dim formItemBytes As Byte() = Encoding.UTF8.GetBytes(formItem)
            requestStream.Write(formItemBytes, 0, formItemBytes.Length)
        Next key

        ' Write boundary.
        requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)

        ' Write file from Request.Files collection.
        Dim fileHeaderTemplate As String = "Content-Disposition: form-data; name=" & Chr(34) &
            "{0}" & Chr(34) & "; filename=" & Chr(34) & "{1}" & Chr(34) & vbCrLf & "Content-Type: {2}" &
            vbCrLf & vbCrLf

        ' Example: key "file", name "a.ifc" and type "application/octet-stream" give a
        ' Content-Disposition line with name and filename, a Content-Type line, and a blank line
        ' before the raw bytes.
        Dim fileItem As String = String.Format(fileHeaderTemplate, uploadedFileKeyOnServer, fileName, contentType)
        Dim fileItemBytes As Byte() = Encoding.UTF8.GetBytes(fileItem)
        requestStream.Write(fileItemBytes, 0, fileItemBytes.Length)

        ' Open file stream from Request.Files collection and write its contents to our output stream.
        Dim inputStream As New FileStream(filepath, FileMode.Open, FileAccess.Read)
        ' The array bound 4095 gives 4096 elements, so the file is copied in 4096-byte chunks
        ' instead of being loaded into memory at once.
        Dim buffer(4095) As Byte
        Dim bytesRead As Integer = 0

        ' InlineAssignHelper stores the count in bytesRead and returns it, so the loop stops when
        ' Read returns 0 at the end of the file.
        Do While InlineAssignHelper(bytesRead, inputStream.Read(buffer, 0, buffer.Length)) <> 0
            requestStream.Write(buffer, 0, bytesRead)
        Loop

        inputStream.Close()

        ' Write trailer.
        Dim trailerByte As Byte() = Encoding.ASCII.GetBytes(vbCrLf & "--" + boundary + "--" & vbCrLf)
        ' The boundary ending with two extra dashes marks the end of the multipart body.
        requestStream.Write(trailerByte, 0, trailerByte.Length)

        ' Close the stream.
        requestStream.Close()

        response = Nothing
        success = False
        Try
            response = verifyRequest.GetResponse()

            ' Only 200 yields success and sets returnValue; any other status leaves returnValue
            ' untouched.
            If (DirectCast(response, HttpWebResponse).StatusCode = HttpStatusCode.OK) Then

                Dim resStream As Stream = response.GetResponseStream()
                Dim sr As New StreamReader(resStream)
                returnValue = sr.ReadToEnd()
                response.Close()

                success = True
            Else
                responseCode = CInt(DirectCast(response, HttpWebResponse).StatusCode)

            End If
        Catch ex As Exception
            ' On an HTTP error, the server's body becomes part of the message and the dialog links
            ' to settings.errorUrl; any other exception leaves both empty.
            If (TypeOf ex Is WebException) Then
                Dim webEx As WebException = DirectCast(ex, WebException)
                If (TypeOf webEx.Response Is HttpWebResponse) Then

                    Dim httpResponse As HttpWebResponse = Nothing
                    httpResponse = DirectCast(webEx.Response, HttpWebResponse)
                    responseCode = CInt(httpResponse.StatusCode)

                    Dim responseStream As Stream = httpResponse.GetResponseStream()
                    Dim sr As New StreamReader(responseStream)
                    errorStringUrl = sr.ReadToEnd()

                    If Not String.IsNullOrWhiteSpace(errorStringUrl) Then
                        responseCodeString = String.Format("({0}): {1}", responseCode, errorStringUrl)
                    Else
                        responseCodeString = ex.Message
                    End If
                    errorString = settings.errorUrl
                End If
            End If
            If (response IsNot Nothing) Then

                response.Close()
                response = Nothing
            End If

        Finally
            verifyRequest = Nothing
        End Try
        If success Then

            Return True
        Else

            ' With a server message, the dialog shows that message and the link from errorString;
            ' otherwise it shows the numeric code and settings.errorUrl. In both cases the access
            ' token is appended to the link when a login result exists.
            If (Not String.IsNullOrEmpty(responseCodeString)) Then

                If loginResult IsNot Nothing Then

                    Dim frm As frmFail = New frmFail(responseCodeString,
                                                     AddBearerToErrorURL(errorString, loginResult.access_token), settings.errorMessage, False)
                    frm.ShowDialog(Broker.Frame)
                    frm = Nothing
                    Return False
                Else
                    Dim frm As frmFail = New frmFail(responseCodeString, errorString, settings.errorMessage, False)
                    frm.ShowDialog(Broker.Frame)
                    frm = Nothing
                    Return False
                End If

            Else
                If loginResult IsNot Nothing Then

                    Dim frm As New frmFail(responseCode.ToString(), AddBearerToErrorURL(settings.errorUrl,
                                                     loginResult.access_token), settings.errorMessage, False)
                    frm.ShowDialog(Broker.Frame)
                    frm = Nothing
                    Return False
                Else

                    Dim frm As frmFail = New frmFail(responseCode.ToString(), settings.errorUrl, settings.errorMessage, False)
                    frm.ShowDialog(Broker.Frame)
                    frm = Nothing
                    Return False
                End If


            End If

        End If
    End Function


    ''' <summary>
    ''' Polls settings.getUrl, with the file and security tokens in the query string and the login's
    ''' Authorization header, until the server returns 200. That reply is saved to filepath via
    ''' DownloadFile. The loop sleeps one second before the first attempt and two seconds between
    ''' attempts, and gives up after 61 attempts. A status whose case sets checkErrorStringForReturn
    ''' stops the loop at once. responseCode holds the last non-200 status, or Integer.MinValue if
    ''' none arrived.
    ''' </summary>
    Public Shared Function TryGetResults(settings As OneClickSettings, fileToken As String, securityToken As String, filepath As String, loginResult As LoginResult, reportProgress As Boolean, ByRef responseCode As Integer) As Boolean
        Dim parametersDownload As String = String.Format("?fileToken={0}&securityToken={1}",
                                                             fileToken, securityToken)

        Dim downloadUrl As String = String.Format("{0}{1}",
                                  settings.getUrl, parametersDownload)

        Dim success As Boolean = False
        Dim response As HttpWebResponse = Nothing
        responseCode = Integer.MinValue
        Dim errorString As String = String.Empty
        Dim request As HttpWebRequest = Nothing
        Dim responseCodeString As String = String.Empty
        ' This initial pause gives the server time to work before the first poll.
        System.Threading.Thread.Sleep(1000)
        Try
            Dim pollingCount As Integer = 0
            Do While (True)

                If (reportProgress) Then
                    ' Each poll moves the progress bar one step; after success, the rest of the
                    ' way to 100 is filled in at once.
                    Datacubist.simplebim.Developer.Core.Application.Progress.Info = "Polling for the results"
                    Datacubist.simplebim.Developer.Core.Application.Progress.Forward(1)

                End If
                Try
                    request = TryCast(WebRequest.Create(downloadUrl), HttpWebRequest)

                    request.Method = "GET"

                    request.KeepAlive = True
                    request.Timeout = 3600000
                    request.Headers.Add("Authorization", loginResult.token_type & " " & loginResult.access_token)
                    ' TryCast leaves response as Nothing if the reply is not HTTP; error statuses
                    ' arrive through the Catch below via WebException.Response.
                    response = TryCast(request.GetResponse(), HttpWebResponse)

                Catch ex As Exception
                    If (TypeOf ex Is WebException) Then
                        Dim webEx As WebException = DirectCast(ex, WebException)
                        If (TypeOf webEx.Response Is HttpWebResponse) Then
                            response = DirectCast(webEx.Response, HttpWebResponse)

                        End If
                    End If
                End Try
                If (response IsNot Nothing) Then

                    If response.StatusCode = HttpStatusCode.OK Then
                        ' A 200 ends polling whatever DownloadFile returns, and DownloadFile's
                        ' result becomes this method's result.
                        success = DownloadFile(response, filepath)
                        Exit Do

                    Else
                        responseCode = CInt(response.StatusCode)
                        Dim resStream As Stream = response.GetResponseStream()
                        Dim sr As New StreamReader(resStream)
                        errorString = sr.ReadToEnd()
                        response.Close()

                        Dim checkErrorStringForReturn As Boolean = False
                        ' A 404, or any code not listed, keeps polling; every other listed code
                        ' sets checkErrorStringForReturn and stops the loop. Example: three 404
                        ' replies followed by a 200 download the file on the fourth attempt.
                        Select Case (responseCode)
                            Case 200

                                responseCodeString = "success.Sends the results file in response"
                                checkErrorStringForReturn = True
                            Case 400

                                responseCodeString = "Missing necessary parameters"
                                checkErrorStringForReturn = True
                            Case 401

                                responseCodeString = "Unauthorized"
                                checkErrorStringForReturn = True
                            Case 403

                                responseCodeString = "Forbidden"
                                checkErrorStringForReturn = True
                            Case 404

                                responseCodeString = "response Not ready yet"
                            Case 500

                                responseCodeString = "response calculation failed"
                                checkErrorStringForReturn = True
                            Case 410

                                responseCodeString = "response Not found"
                                checkErrorStringForReturn = True
                            Case Else

                                responseCodeString = "Unhandled response code"
                        End Select
                        If Not String.IsNullOrWhiteSpace(responseCodeString) Then
                            ' Each branch of the Select sets a non-blank description, so every
                            ' non-200 reply is logged with its code and body.
                            Datacubist.simplebim.Developer.Core.Application.ReportDebug(String.Format("{0}: {1}", responseCode, errorString))

                        End If
                        ' A non-blank server body replaces the fixed description, for example
                        ' "(500): text"; otherwise the description from the Select is what the
                        ' dialog shows.
                        If Not String.IsNullOrWhiteSpace(errorString) Then
                            responseCodeString = String.Format("({0}): {1}", responseCode, errorString)

                        End If

                        If (checkErrorStringForReturn) Then
                            Exit Do
                        End If
                    End If


                ElseIf (response IsNot Nothing) Then
                    response.Close()

                End If
                pollingCount = pollingCount + 1

                ' After 61 attempts, about 121 seconds of sleeping in total (1 plus 60 times 2),
                ' polling stops as a failure.
                If pollingCount > 60 Then
                    success = False

                    Exit Do
                End If

                System.Threading.Thread.Sleep(2000)

            Loop

        Catch ex As Exception
            request = Nothing
            If (response IsNot Nothing) Then

                response.Close()
                response = Nothing
            End If
        Finally

            request = Nothing
            If (response IsNot Nothing) Then

                response.Close()
                response = Nothing
            End If
        End Try
        If success Then

            If (reportProgress) Then
                Datacubist.simplebim.Developer.Core.Application.Progress.Info = "Rendering the results"
                ' Advances the bar from CurrentPosition to 100; for example, it takes 40 steps
                ' when the bar stands at 60.
                For i As Integer = 0 To (100 - Datacubist.simplebim.Developer.Core.Application.Progress.CurrentPosition) - 1

                    Datacubist.simplebim.Developer.Core.Application.Progress.Forward(1)
                Next

            End If
        Else
            ' The link on a failed poll always carries the access token appended by
            ' AddBearerToErrorURL.
            Dim frm As New frmFail(responseCodeString, AddBearerToErrorURL(settings.errorUrl, loginResult.access_token), settings.errorMessage, False)
            frm.ShowDialog(Broker.Frame)
            frm = Nothing
        End If
        Return success
    End Function

    ''' <summary>
    ''' Appends the token with '&amp;', so url is expected to contain a query string already; for
    ''' example, a url ending in ?id=1 becomes ?id=1&amp;bearerToken=TOKEN.
    ''' </summary>
    Private Shared Function AddBearerToErrorURL(url As String, bearer As String) As String
        Return String.Format("{0}&bearerToken={1}", url, bearer)

    End Function

    ''' <summary>
    ''' Copies the response body into a file at filePath, which File.Create creates or overwrites,
    ''' and returns True once the copy finishes. A Nothing response returns False. An exception is
    ''' reported through ReportError and also ends in False.
    ''' </summary>
    Private Shared Function DownloadFile(response As WebResponse, filePath As String) As Boolean
        Dim streamRes As Stream = Nothing
        Dim outputStream As Stream = Nothing
        Try

            If response IsNot Nothing Then


                streamRes = response.GetResponseStream()
                outputStream = System.IO.File.Create(filePath)
                ' New Byte(1024) has 1025 elements, because VB array bounds give the upper index.
                Dim bufferRead As Byte() = New Byte(1024) {}
                Dim nRead As Integer = 0
                Do
                    ' The last Read returns 0, so the final Write writes nothing before the loop
                    ' ends.
                    nRead = streamRes.Read(bufferRead, 0, bufferRead.Length)
                    outputStream.Write(bufferRead, 0, nRead)


                Loop While nRead > 0

                If (response IsNot Nothing) Then

                    response.Close()
                    response = Nothing
                End If

                If (outputStream IsNot Nothing) Then

                    outputStream.Close()
                    outputStream = Nothing
                End If
                Return True


            Else
                Return False
            End If
        Catch ex As Exception

            Datacubist.simplebim.Developer.Core.Application.ReportError(ex.Message)
        Finally

            ' On the normal path, both references have already been set to Nothing, so these
            ' closes act only after an exception.
            If response IsNot Nothing Then

                response.Close()
            End If
            If outputStream IsNot Nothing Then

                outputStream.Close()
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Assigns value to target and returns it, so an assignment can sit inside an expression, as in
    ''' the read loop of TryAddModel.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Writes the credentials to the add-on's settings node, creating the node if needed; the
    ''' password is stored with the platform's EncryptionType.Machine option.
    ''' </summary>
    Friend Shared Sub SaveSettings(userName As String, password As String)


        Dim addonSettingsNode As Datacubist.simplebim.Developer.Core.Settings.SettingsNode
        Dim addonName As String = "SeltaDex®"
        ' TryGetSettings looks the node up by the same Constants.ADDON_GUID, so the two methods
        ' must use the same value.
        Dim adonGuid As Guid = New Guid(Constants.ADDON_GUID)

        addonSettingsNode = Datacubist.simplebim.Editor.Core.Common.Settings.GetOrAddAddonSettingsNode(addonName, adonGuid)

        addonSettingsNode.SetOrAddValue("Username", userName)
        addonSettingsNode.SetOrAddValue("Password", password, Datacubist.simplebim.Developer.Core.Settings.EncryptionType.Machine)
    End Sub

    ''' <summary>
    ''' Reads back the pair saved by SaveSettings. If the node is not found, userName and password
    ''' keep the values passed in; a missing key falls back to the String.Empty default.
    ''' </summary>
    Friend Shared Sub TryGetSettings(ByRef userName As String, ByRef password As String)

        Dim addonSettingsNode As Datacubist.simplebim.Developer.Core.Settings.SettingsNode = Nothing
        Dim adonGuid As Guid = New Guid(Constants.ADDON_GUID)

        Dim success As Boolean = Datacubist.simplebim.Editor.Core.Common.Settings.TryGetAddonSettingsNode(adonGuid, addonSettingsNode)

        If (success) Then
            userName = addonSettingsNode.GetStringValue("Username", String.Empty).Value
            password = addonSettingsNode.GetStringValue("Password", String.Empty).Value
        End If

    End Sub

End Class
