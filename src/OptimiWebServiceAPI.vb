' Talks to a remote web service in three steps: a JSON login that returns a token, a multipart
' upload of a model file, and a polling GET that saves the processed result to disk. TryLogin has
' to succeed first, because TryAddModel and TryGetResults build their Authorization header from
' the token_type and access_token in the LoginResult it fills. The login and upload addresses come
' from the shared ApiUrlLogin and ApiUrlBase properties, which must be set before the calls. The
' results address and the error pages come from the OneClickSettings passed in. When an HTTP
' exchange does not end in 200, each Try method shows a modal frmFail dialog over Broker.Frame and
' returns False. A successful login stores the credentials through SaveSettings, and
' TryGetSettings reads them back.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Collections.Specialized

Imports Datacubist.simplebim
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Datacubist.simplebim.Editor.Desktop.Common.Classes
Imports Datacubist.simplebim.Developer.Core.Settings
Imports SimpleBimApp = Datacubist.simplebim.Developer.Core

''' <summary>
''' Every member is Shared, so the two URL fields hold one value for the whole process, and setting
''' them affects every later call.
''' </summary>
Friend Class OptimiWebServiceAPI

#Region "Paths"

    ''' <summary>
    ''' Names the add-on's folder under the temporary folder.
    ''' </summary>
    Friend Const OneClickAppId As String = "SeltaDex"

    ''' <summary>
    ''' Target of the multipart POST in TryAddModel.
    ''' </summary>
    Private Shared m_apiUrlBase As String
    ''' <summary>
    ''' Target of the JSON credential POST in TryLogin.
    ''' </summary>
    Private Shared m_apiUrlLogin As String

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

#End Region

#Region "Login"

    ''' <summary>
    ''' DataContractJsonSerializer writes this as a JSON object with the members "username" and
    ''' "password", named after the fields.
    ''' </summary>
    <DataContract()>
    Public Class Login
        <DataMember()> Public username As String
        <DataMember()> Public password As String
    End Class

    ''' <summary>
    ''' Filled from the login response by matching JSON member names to these field names. Later
    ''' requests send token_type and access_token joined by one space as the Authorization header,
    ''' for example "Bearer abc".
    ''' </summary>
    <DataContract()>
    Public Class LoginResult
        <DataMember()> Public username As String
        <DataMember()> Public roles As String()
        <DataMember()> Public token_type As String
        <DataMember()> Public access_token As String
        <DataMember()> Public expires_in As String
        <DataMember()> Public refresh_token As String
    End Class

    ''' <summary>
    ''' Posts the credentials as JSON to ApiUrlLogin and, on 200, deserializes the reply into the
    ''' ByRef loginResult and saves the credentials. Any other outcome picks an error page for the
    ''' dialog: errorUrl by default, failedLoginUrl for 403, noLicenseUrl for 402. It then returns
    ''' False.
    ''' </summary>
    Public Shared Function TryLogin(ByRef loginResult As LoginResult, ByVal userName As String, ByVal password As String, ByVal settings As OneClickSettings) As Boolean

        ' Default error page, replaced only by the 403 and 402 cases below.
        Dim url As String = settings.errorUrl

        Dim loginObj As New Login
        loginObj.username = userName

        loginObj.password = password

        Try
            Dim request As HttpWebRequest = WebRequest.Create(ApiUrlLogin)
            request.ContentType = "application/json"
            request.Accept = "application/json"
            request.Method = "POST"
            request.KeepAlive = True
            request.Credentials = CredentialCache.DefaultCredentials
            ' The timeout is in milliseconds, so 3600000 allows one hour.
            request.Timeout = 3600000
            Dim memStream As New MemoryStream()
            Dim serializer As New DataContractJsonSerializer(GetType(Login))
            serializer.WriteObject(memStream, loginObj)

            'Go thru the stream
            Dim requestStream As Stream = request.GetRequestStream()
            ' GetBuffer returns the whole internal buffer, which can be longer than the JSON
            ' written, so only memStream.Length bytes are sent.
            requestStream.Write(memStream.GetBuffer(), 0, CInt(memStream.Length))
            requestStream.Close()

            Dim response As WebResponse = Nothing

            Dim success As Boolean = False
            Dim httpError As String = String.Empty
            Dim ser As DataContractJsonSerializer
            Try
                response = request.GetResponse()

                If Not response Is Nothing Then
                    ' HttpWebRequest raises WebException for error statuses, so this Else only
                    ' sees non-OK codes that arrive without an exception.
                    If DirectCast(response, HttpWebResponse).StatusCode = HttpStatusCode.OK Then

                        ser = New DataContractJsonSerializer(GetType(LoginResult))

                        'Get the response stream into a reader
                        Dim responseStream As Stream = response.GetResponseStream()
                        ' loginResult is assigned only on this path. On every other path the
                        ' caller's variable keeps the value it had.
                        loginResult = ser.ReadObject(responseStream)
                        If loginResult IsNot Nothing Then

                            ' The credentials are persisted only after a non-null result was
                            ' deserialized.
                            SaveSettings(loginObj.username, loginObj.password)
                            success = True
                        Else
                            success = False
                        End If

                    Else
                        Dim fail = DirectCast(response, HttpWebResponse)

                        'Not Authorized to do API
                        Select Case CInt(fail.StatusCode)

                            Case CInt(HttpStatusCode.Forbidden)
                                url = settings.failedLoginUrl
                            ' 402 is matched by its number. A 403 sends the user to
                            ' failedLoginUrl, a 402 to noLicenseUrl, and any other code keeps
                            ' errorUrl.
                            Case 402
                                url = settings.noLicenseUrl
                        End Select
                        ' Here httpError holds only the code, for example "403", without a body.
                        httpError = CInt(fail.StatusCode).ToString
                        success = False

                    End If
                Else
                    success = False
                End If
            Catch e As Exception
                ' Error statuses usually end up here, with the response attached to the
                ' WebException, so their body can be read for the message.
                If (TypeOf e Is WebException) Then
                    Dim webError As WebException = e
                    If TypeOf webError.Response Is HttpWebResponse Then
                        Dim fail As HttpWebResponse = Nothing
                        fail = webError.Response
                        ' Assigning the error response here lets the cleanup below close it.
                        response = fail

                        'Not Authorized to do API
                        Dim result As Integer = CInt(fail.StatusCode)
                        Select Case result
                            Case CInt(HttpStatusCode.Forbidden)
                                url = settings.failedLoginUrl
                            Case 402
                                url = settings.noLicenseUrl
                        End Select
                        Dim errorStream As Stream = fail.GetResponseStream()
                        Dim reader As New StreamReader(errorStream)
                        Dim strJson As String = reader.ReadToEnd()

                        If Not String.IsNullOrWhiteSpace(strJson) Then
                            ' For example, code 402 with body {"error":"x"} becomes "402
                            ' {"error":"x"}".
                            httpError = String.Format("{0} {1}", result, strJson)

                        Else
                            ' An empty body falls back to the exception text. An exception that is
                            ' not a WebException with an HTTP response leaves httpError empty.
                            httpError = e.Message

                        End If
                    End If
                End If

                success = False
                If Not response Is Nothing Then
                    response.Close()
                    ' Clearing the variable keeps the Finally block from closing the same response
                    ' a second time.
                    response = Nothing
                End If
            Finally
                If Not response Is Nothing Then response.Close()
                request = Nothing
                serializer = Nothing
                ser = Nothing
            End Try

            If success Then
                Return True
            Else

                ' ShowDialog is modal, so False is returned only after the user closes the dialog.
                Dim message As New frmFail(httpError, url, settings.errorMessageLogin, True)
                message.ShowDialog(Broker.Frame)
                message = Nothing

                Return False

            End If

        Catch ex As Exception

            ' Failures outside the inner block, such as creating the request or writing its body,
            ' always point to failedLoginUrl and show the exception message.
            Dim message = New frmFail(ex.Message, settings.failedLoginUrl, settings.errorMessageLogin, True)
            message.ShowDialog(Broker.Frame)
            message = Nothing
            Return False

        End Try

    End Function

#End Region

#Region "AddModel"

    ''' <summary>
    ''' Builds a multipart/form-data body by hand: one form field per parameter, then a part named
    ''' "file" holding the file's bytes, then the closing boundary. On 200 the whole response body
    ''' is returned in returnValue. The file and request stream are used outside any Try, so their
    ''' exceptions reach the caller.
    ''' </summary>
    Public Shared Function TryAddModel(ByVal parameters As NameValueCollection,
                                       ByVal filepath As String,
                                       ByVal fileName As String,
                                       ByVal uploadedFileKeyOnServer As String,
                                       ByVal contentType As String,
                                       ByVal loginResult As LoginResult,
                                       ByVal settings As OneClickSettings,
                                       ByRef returnValue As String) As Boolean


        Dim fileStream As FileStream
        Dim boundary As String
        Dim boundaryBytes As Byte()
        Dim TRAILER As String
        Dim trailerbytes As Byte()

        ' The boundary is the current tick count in hex behind six dashes, so ticks of 255 give
        ' "------ff". It changes from call to call.
        boundary = "------" + DateTime.Now.Ticks.ToString("x")
        ' Each delimiter starts with CRLF, so writing it also ends the previous part's content.
        ' The first one produces a leading blank line before the first part.
        boundaryBytes = Encoding.ASCII.GetBytes(vbCrLf & "--" + boundary + vbCrLf)
        Dim request As HttpWebRequest = HttpWebRequest.Create(ApiUrlBase)

        'Content Type  initialization for the SPF file.
        request.ContentType = "multipart/form-data; boundary=" + boundary

        'Post method initialization for the SPF file
        request.Method = "POST"

        request.KeepAlive = True

        request.Credentials = CredentialCache.DefaultCredentials
        request.Timeout = 3600000

        If Not loginResult Is Nothing Then
            ' Without a login result the upload goes out with no Authorization header.
            request.Headers.Add("Authorization", loginResult.token_type + " " + loginResult.access_token)
        End If

        'Adding multiple values
        For Each key As String In parameters.Keys
            ' The same collection is sent twice: here as HTTP headers, and below as form fields.
            request.Headers.Add(key, parameters(key))
        Next

        ' All headers have to be set before this call, because HttpWebRequest rejects header
        ' changes once the request stream is open.
        Dim requestStream As Stream = request.GetRequestStream()

        ' For example, key "project" with value "A1" gives: Content-Disposition: form-data;
        ' name="project", a blank line, then A1 and CRLF.
        Dim formatTemplate As String = "Content-Disposition: form-data; name=""{0}""" + vbCrLf + vbCrLf + "{1}" + vbCrLf
        For Each key As String In parameters.Keys
            requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
            Dim formItem As String = String.Format(formatTemplate, key, parameters(key))
            Dim formBytes As Byte() = Encoding.UTF8.GetBytes(formItem)
            requestStream.Write(formBytes, 0, formBytes.Length)
        Next
        ' This delimiter, written after the last field, opens the file part.
        requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)

        Dim headerTemplate As String = "Content-Disposition: form-data; name=""file""; filename=""{0}""" + vbCrLf + "Content-Type: {1}" + vbCrLf + vbCrLf
        ' The part name is always "file"; the file name and the content type fill the
        ' placeholders.
        Dim header As String = String.Format(headerTemplate, fileName, contentType)
        Dim headerBytes As Byte() = Encoding.UTF8.GetBytes(header)
        requestStream.Write(headerBytes, 0, headerBytes.Length)

        fileStream = New FileStream(filepath, FileMode.Open, FileAccess.Read)
        ' Copies the file in 4096-byte blocks until Read returns 0. The file is closed even when
        ' a write fails.
        Dim buffer As Byte() = New Byte(4095) {}
        Dim bytesRead As Int32 = 0
        Try
            ' InlineAssignHelper stores the byte count in bytesRead and also returns it, so one
            ' expression both reads and tests for end of file.
            While (InlineAssignHelper(bytesRead, fileStream.Read(buffer, 0, buffer.Length))) <> 0
                requestStream.Write(buffer, 0, bytesRead)
            End While
        Finally
            fileStream.Close()
        End Try

        ' Write the trailer for the content.
        TRAILER = vbCrLf & "--" + boundary + "--" + vbCrLf
        trailerbytes = Encoding.ASCII.GetBytes(TRAILER)
        requestStream.Write(trailerbytes, 0, trailerbytes.Length)

        ' Closing the stream completes the body before GetResponse waits for the reply.
        requestStream.Close()

        Dim response As WebResponse = Nothing
        Dim success As Boolean = False
        ' Stays at Integer.MinValue when no HTTP response arrives, so the dialog then shows
        ' "-2147483648" instead of an HTTP code.
        Dim httpError As Integer = Integer.MinValue

        Try
            response = request.GetResponse()

            If DirectCast(response, HttpWebResponse).StatusCode = HttpStatusCode.OK Then

                Dim responseStream As Stream = response.GetResponseStream()
                Dim reader As New StreamReader(responseStream)
                returnValue = reader.ReadToEnd()
                success = True
            Else
                ' Reached only for success statuses other than 200, since error statuses raise
                ' WebException.
                httpError = CInt(DirectCast(response, HttpWebResponse).StatusCode)
            End If
        Catch e As Exception    'Dont throw an error just return as if the operation didnt work
            ' Only a WebException that carries an HTTP response changes httpError. Timeouts and
            ' connection failures do not.
            If TypeOf e Is WebException AndAlso TypeOf DirectCast(e, WebException).Response Is HttpWebResponse Then
                response = DirectCast(e, WebException).Response
                httpError = CInt(DirectCast(response, HttpWebResponse).StatusCode)
            End If

            If Not response Is Nothing Then
                response.Close()
                response = Nothing
            End If
        Finally
            request = Nothing
            If Not response Is Nothing Then response.Close()
        End Try

        If success Then
            Return True

        Else
            If loginResult IsNot Nothing Then
                ' With a login result, the error page gets the access token as a query parameter
                ' through AddBearerToErrorURL.
                Dim message As New frmFail(httpError.ToString, AddBearerToErrorURL(settings.errorUrl, loginResult.access_token), settings.errorMessage, False)
                message.ShowDialog(Broker.Frame)
                message = Nothing

                Return False
            Else
                Dim message As New frmFail(httpError.ToString, settings.errorUrl, settings.errorMessage, False)
                message.ShowDialog(Broker.Frame)
                message = Nothing

                Return False
            End If
        End If

    End Function

#End Region

#Region "GetResults"

    ''' <summary>
    ''' Polls settings.getUrl plus "/fileToken/securityToken" with GET until a 200 arrives, then
    ''' streams that body into filepath. Before the first attempt it waits 1 second, and between
    ''' attempts 2 seconds. responseCode receives the last non-OK status, or stays Integer.MinValue
    ''' if none arrived.
    ''' </summary>
    Public Shared Function TryGetResults(ByVal settings As OneClickSettings,
                                         ByVal fileToken As String,
                                         ByVal securityToken As String,
                                         ByVal filepath As String,
                                         ByVal loginResult As LoginResult,
                                         ByVal reportProgress As Boolean,
                                         ByRef responseCode As Integer) As Boolean

        ' For example, fileToken "abc" and securityToken "123" give "/abc/123", which is appended
        ' to getUrl.
        Dim tokenPath As String = String.Format("/{0}/{1}", fileToken, securityToken)
        Dim url As String = settings.getUrl & tokenPath
        Dim resultsFetched As Boolean = False
        Dim response As HttpWebResponse = Nothing
        responseCode = Integer.MinValue

        Dim request As HttpWebRequest = Nothing

        Dim errorText As String = String.Empty
        System.Threading.Thread.Sleep(1000)
        Try
            Dim retryCount As Integer = 0

            ' While the file is being processed, it will keep asking for the results.
            Do
                If reportProgress Then
                    ' Each attempt advances the progress bar by one step.
                    SimpleBimApp.Application.Progress.Info = "Optimi 20%" : SimpleBimApp.Application.Progress.Forward(1)
                End If

                Try
                    request = TryCast(WebRequest.Create(url), HttpWebRequest)

                    request.Method = "GET"
                    request.KeepAlive = True
                    request.Timeout = 3600000

                    request.Headers.Add("Authorization", loginResult.token_type + " " + loginResult.access_token)

                    ' Any failure without an HTTP response leaves response Nothing, so that
                    ' attempt only counts as a retry.
                    response = TryCast(request.GetResponse(), HttpWebResponse)
                Catch e As Exception
                    If (TypeOf e Is WebException) Then
                        Dim web As WebException = e

                        If TypeOf web.Response Is HttpWebResponse Then
                            response = web.Response
                        End If
                    End If
                End Try

                ' With no response, errorText keeps its previous value and the loop goes on to the
                ' retry count.
                If Not response Is Nothing Then

                    If (response.StatusCode = HttpStatusCode.OK) Then

                        ' The loop ends after a 200 whether or not the download worked, and
                        ' resultsFetched carries DownloadFile's outcome.
                        resultsFetched = DownloadFile(response, filepath)
                        Exit Do
                    Else

                        responseCode = CInt(response.StatusCode)
                        Dim responseStream As Stream = response.GetResponseStream()
                        Dim reader As New StreamReader(responseStream)
                        Dim textErrors As String = reader.ReadToEnd()
                        ' Closed and cleared, so a later attempt without a response does not
                        ' read it again.
                        response.Close()
                        response = Nothing

                        Dim fatalError As Boolean = False

                        'HTTP RESULT Code response
                        Select Case responseCode
                            Case 200
                                errorText = "Status: The process is still running."
                                fatalError = True
                            Case 400
                                errorText = "The Security Token is not valid"
                                fatalError = True

                            Case 401
                                errorText = "The security token is valid but cannot be found in the web service database"
                                fatalError = True

                            Case 403
                                errorText = "Permission was denied during add task"
                                fatalError = True
                            ' 404 and codes not listed leave fatalError False, so polling
                            ' continues for them.
                            Case 404
                                errorText = "HTTP 404 File not Found"

                            Case 500
                                errorText = "Internal server error: Optimi failed to process the file."
                                fatalError = True
                            Case 410
                                errorText = "Previous task is already running or Optimi has failed to process the file more than 7 times and will give up"
                                fatalError = True
                            Case Else
                                errorText = "Unknown response code"

                        End Select
                        ' Every branch of the Select sets non-empty text, so each non-OK response
                        ' is written to the debug log.
                        If Not String.IsNullOrWhiteSpace(errorText) Then
                            SimpleBimApp.Application.ReportDebug(String.Format("Status: {0}| {1}", responseCode, textErrors))
                        End If
                        If (Not String.IsNullOrWhiteSpace(textErrors)) Then
                            ' A non-empty body replaces the fixed text. For example, 500 with body
                            ' "failed" becomes "500 failed".
                            errorText = String.Format("{0} {1}", responseCode, textErrors)
                        End If
                        If fatalError Then
                            Exit Do
                        End If
                    End If
                End If

                retryCount += 1

                ' Exit comes when retryCount reaches 61, so at most 61 requests go out, with 60
                ' pauses of 2 seconds between them.
                If retryCount > 60 Then
                    resultsFetched = False
                    Exit Do
                End If
                System.Threading.Thread.Sleep(2000)
            Loop

        Catch e As Exception

            request = Nothing
            If response IsNot Nothing Then
                response.Close()
                response = Nothing
            End If
        Finally
            request = Nothing
            If response IsNot Nothing Then
                response.Close()
                response = Nothing
            End If

        End Try

        If Not resultsFetched Then
            ' The dialog shows the last errorText. If no attempt got an HTTP response, errorText
            ' is empty.
            Dim message = New frmFail(errorText, AddBearerToErrorURL(settings.errorUrl, loginResult.access_token), settings.errorMessage, False)
            message.ShowDialog(Broker.Frame)
            message = Nothing

            Return False
        End If

        If reportProgress Then
            SimpleBimApp.Application.Progress.Info = "Optimi 100%"
            ' Runs 100 minus CurrentPosition times to fill the bar. At position 30 that is 70
            ' steps, and at 100 or more it runs none.
            For i As Integer = 0 To 100 - SimpleBimApp.Application.Progress.CurrentPosition - 1
                SimpleBimApp.Application.Progress.Forward(1)
            Next
        End If

        ' At this point resultsFetched is True, because the False case returned above.
        Return resultsFetched

    End Function

    Private Shared Function AddBearerToErrorURL(ByVal url As String, ByVal bearer As String) As String

        Return String.Format("{0}?token={1}", url, bearer)

    End Function

    ''' <summary>
    ''' Copies the response body into filePath, creating or overwriting the file, and returns True
    ''' once Read reports the end. Exceptions go to ReportError and give False. The response is
    ''' closed on both paths.
    ''' </summary>
    Private Shared Function DownloadFile(ByVal response As WebResponse, ByVal filePath As String) As Boolean
        Dim writeStream As FileStream = Nothing
        Dim readStream As Stream = Nothing
        Dim totalSize As Integer = 0

        Try
            If response Is Nothing Then Return False
            readStream = response.GetResponseStream()

            writeStream = File.Create(filePath)

            Dim size As Integer
            ' A VB array bound is the upper index, so this buffer holds 1025 bytes.
            Dim bytes = New Byte(1024) {}
            Do
                size = readStream.Read(bytes, 0, bytes.Length)
                ' When Read returns 0, the last pass writes nothing and the loop condition ends
                ' the copy.
                writeStream.Write(bytes, 0, size)
                totalSize += size
            Loop While size > 0

            If (Not response Is Nothing) Then
                response.Close()
                response = Nothing
            End If
            ' Closing here flushes the file before True is returned. Setting both variables to
            ' Nothing keeps the Finally block from closing them again.
            If (Not writeStream Is Nothing) Then
                writeStream.Close()
                writeStream = Nothing
            End If
            Return True

        Catch e As Exception

            SimpleBimApp.Application.ReportError(e.Message)

        Finally
            If Not response Is Nothing Then response.Close()
            If Not writeStream Is Nothing Then writeStream.Close()
        End Try
        Return False

    End Function

#End Region

#Region "Settings Methods"

    ''' <summary>
    ''' Stores the credentials under the add-on settings node for this GUID, creating the node if it
    ''' is missing. The password is written with the RijndaelManaged encryption option and the
    ''' username as is.
    ''' </summary>
    Friend Shared Sub SaveSettings(ByVal userName As String, ByVal password As String)
        Dim SettingsConnectedWithOptimi As SettingsNode

        SettingsConnectedWithOptimi = Editor.Core.Common.Settings.GetOrAddAddonSettingsNode("OptimiSettings", New Guid("{AC6422F7-B42C-4e40-82D4-D7B1BC911515}"))

        SettingsConnectedWithOptimi.SetOrAddValue("username", userName)
        SettingsConnectedWithOptimi.SetOrAddValue("password", password, EncryptionType.RijndaelManaged)

    End Sub

    ''' <summary>
    ''' Reads the node that SaveSettings writes, so both methods must use the same GUID. If the node
    ''' is missing, the ByRef arguments keep their values. If a value is missing, it comes back as
    ''' an empty string.
    ''' </summary>
    Friend Shared Sub TryGetSettings(ByRef userName As String, ByRef password As String)

        Dim settingsConnectedWithOptimi As SettingsNode = Nothing
        If Editor.Core.Common.Settings.TryGetAddonSettingsNode(New Guid("{AC6422F7-B42C-4e40-82D4-D7B1BC911515}"), settingsConnectedWithOptimi) Then

            userName = settingsConnectedWithOptimi.GetStringValue("username", String.Empty).Value

            password = settingsConnectedWithOptimi.GetStringValue("password", String.Empty).Value

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Assigns value to target and returns it, which allows an assignment inside the While
    ''' condition.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

End Class
