Imports System.Net
Imports System.IO
Imports System.Web.Script.Serialization

Public Class MILEBEXMessengerLib
    ''' <summary>
    ''' Settings are held in private fields for the life of the instance: the write-only properties
    ''' and SendMessageViaURL fill them, and SendMessage and its helpers read and overwrite them.
    ''' </summary>
    Private __intProviderType As enmProviderType
    Private __intContentType As enmContentType
    Private __intMethodType As enmMethodType
    ''' <summary>
    ''' The outcome of the last operation. __CheckBalance, __GetPickyAssistResponse and the guards
    ''' in SendMessage all write it, and RequestResult reads it.
    ''' </summary>
    Private __intResult As enmRequestResult
    Private __strURL As String
    Private __strJSONBody As String
    ''' <summary>
    ''' Human-readable text for the last outcome, normally one of the MSG_ constants, or error text
    ''' built from an exception.
    ''' </summary>
    Private __strResponse As String
    Private __strMobileNo As String
    Private __strMessage As String
    Private __strFileName As String
    ''' <summary>
    ''' Holds the local path of the file to send. During SendMessage it is temporarily replaced by
    ''' the uploaded file's web address and then restored before returning.
    ''' </summary>
    Private __strFilePath As String
    Private __strToken As String
    Private __strSerialKey As String
    Private __intAppType As enmAppType
    Private __strFinalMessage As String
    Private __intRegistrationID As Integer
    Private __strAuthKey As String
    ''' <summary>
    ''' Message credit fetched by __CheckBalance. Each send is charged one unit per recipient
    ''' number, then written back by __UpdateBalance.
    ''' </summary>
    Private __intBalance As Integer
    Private __intCountryCode As Integer
    ''' <summary>
    ''' Shared request object. __CreateWebRequest builds it, and __CheckBalance, __UpdateBalance and
    ''' __SaveLog then read it, so those calls must not overlap on one instance.
    ''' </summary>
    Private __objRequest As HttpWebRequest
    Private __strPushId As String
    ''' <summary>
    ''' Flags set by __SendRequest and __GetResponse and checked by SendMessage to decide which step
    ''' failed.
    ''' </summary>
    Private __IsRequestSent As Boolean
    Private __IsResponseReceived As Boolean
    Private __strJsonNoReply As String

    ''' <summary>
    ''' Fixed texts stored in __strResponse and returned through RequestResponse or
    ''' SendMessageViaURL.
    ''' </summary>
    Private Const MSG_SUCCESS = "Success"
    Private Const MSG_UNKNOWN_FAILURE = "Unknown Error Sending Message"
    Private Const MSG_PAGE_NOT_FOUND = "Page Not Found"
    Private Const MSG_TIMEOUT = "Timeout Error"
    Private Const MSG_AUTH_FAIL = "Authorization Failed"
    Private Const MSG_EMPTY_NUMBER = "Mobiled Number Not Found"
    Private Const MSG_BALANCE_NOT_AVAILABLE = "Insufficient Balance"
    Private Const MSG_CAN_NOT_CONNECT_PHONE = "Could Not Connet WhatsApp Number"
    Private Const MSG_API_NOT_ACTIVE = "API Is Not Active For This Plan"
    Private Const MSG_INVALID_MOBILE = "Invalid Mobile No."
    Private Const MSG_EMPTY_MESSAGE = "Could Not Find Message Text"
    Private Const MSG_PROJECT_NOT_ACTIVE = "Project Not Active"
    Private Const MSG_INVALID_USER = "Do Not Matched User Details"
    Private Const MSG_INVALID_REQUEST = "Invalid Request"
    Private Const MSG_FILE_NOT_FOUND = "Unable to find file/document"
#Region " Enumerations "
    Public Enum enmProviderType
        ptPickyAssist = 1
    End Enum

    ''' <summary>
    ''' ctJSON is the only value mapped to a Content-Type header. Any other value leaves the header
    ''' unset.
    ''' </summary>
    Public Enum enmContentType
        ctJSON = 1
    End Enum
    Public Enum enmMethodType
        mtGet = 1
        mtPost = 2
    End Enum
    ''' <summary>
    ''' Values returned by SendMessage and exposed through RequestResult. Some come from the balance
    ''' check and the upload step, others from the provider's reply.
    ''' </summary>
    Public Enum enmRequestResult
        Success = 1
        UnknownFailure = 2
        ErrorSendingMessage = 3
        InsufficientBalance = 4
        PageNotFound = 5
        TimeOut = 6
        BadRequest = 7
        UnAuthorized = 8
        EmptyNumberList = 9
        UnableToCommunicateWithYourPhone = 10
        APIIsNotActiveForThisPlan = 11
        InvalidMobileNumber = 12
        MessageCanNotbeEmpty = 13
        ProjectIsNotActive = 14
        InvalidUser = 15
        InvalidRequest = 16
        FailToUpload = 17
    End Enum
    Public Enum enmDocType
        Images = 1
        GIF = 2
        Video = 3
        Audio = 4
        PDF = 5
        Documents = 6
    End Enum
    ''' <summary>
    ''' The numeric value is written into the JSON body as the "application" field, for example
    ''' WhatsAppBusiness gives "application" : "2".
    ''' </summary>
    Public Enum enmAppType
        WhatsAppPersonal = 1
        WhatsAppBusiness = 2
        SMS = 3
        CallConference = 4
    End Enum
    ''' <summary>
    ''' Mirrors the numeric "status" field in the provider's JSON reply, which
    ''' __GetPickyAssistResponse translates into enmRequestResult.
    ''' </summary>
    Private Enum enmPAStatusCode
        Success = 100
        AuthenticationFailed = 401
        EmptyNumberList = 402
        InsufficientBalance = 403
        UnableToCommunicateWithYourPhone = 404
        APIIsNotActiveForThisPlan = 405
        InvalidMobileNumber = 406
        MessageCanNotbeEmpty = 407
        ProjectIsNotActive = 408
        InvalidUser = 409
        InvalidRequest = 410
    End Enum
#End Region
#Region " Properties "
    ''' <summary>
    ''' Sent as the "token" field of every JSON body built here. It is inserted without escaping.
    ''' </summary>
    Public WriteOnly Property Token() As String
        Set(ByVal value As String)
            __strToken = value
        End Set
    End Property
    Public WriteOnly Property ProviderType() As enmProviderType
        Set(ByVal value As enmProviderType)
            __intProviderType = value
        End Set
    End Property
    ''' <summary>
    ''' Whatever is set here is overwritten with the fixed provider address when a message is sent.
    ''' </summary>
    Public WriteOnly Property URL() As String
        Set(ByVal value As String)
            __strURL = value
        End Set
    End Property
    Public WriteOnly Property ContentType() As enmContentType
        Set(ByVal value As enmContentType)
            __intContentType = value
        End Set
    End Property
    Public WriteOnly Property MethodType() As enmMethodType
        Set(ByVal value As enmMethodType)
            __intMethodType = value
        End Set
    End Property
    ''' <summary>
    ''' A non-blank value is sent verbatim and bypasses the body that __SendThroughPickyAssist would
    ''' otherwise build from Message, MobileNo and FilePath.
    ''' </summary>
    Public WriteOnly Property JSONBody() As String
        Set(ByVal value As String)
            __strJSONBody = value
        End Set
    End Property
    Public ReadOnly Property RequestResult() As enmRequestResult
        Get
            Return __intResult
        End Get
    End Property
    Public ReadOnly Property RequestResponse() As String
        Get
            Return __strResponse
        End Get
    End Property
    ''' <summary>
    ''' Comma-separated list of recipients. The number of entries after splitting is what
    ''' SendMessage checks against and deducts from the balance.
    ''' </summary>
    Public WriteOnly Property MobileNo() As String
        Set(ByVal value As String)
            __strMobileNo = value
        End Set
    End Property
    ''' <summary>
    ''' A blank message makes __SendThroughPickyAssist build the media body instead of the text
    ''' body.
    ''' </summary>
    Public WriteOnly Property Message() As String
        Set(ByVal value As String)
            __strMessage = value
        End Set
    End Property
    Public WriteOnly Property AppType() As enmAppType
        Set(ByVal value As enmAppType)
            __intAppType = value
        End Set
    End Property
    Public WriteOnly Property SerialKey() As String
        Set(ByVal value As String)
            __strSerialKey = value
        End Set
    End Property
    ''' <summary>
    ''' Used three ways: as the text in each media entry, as the last segment of the uploaded file's
    ''' web address, and as the remote name deleted afterwards. It must therefore match the name of
    ''' the file at FilePath.
    ''' </summary>
    Public WriteOnly Property FileName() As String
        Set(ByVal value As String)
            __strFileName = value
        End Set
    End Property
    ''' <summary>
    ''' A non-blank value triggers the upload step in SendMessage.
    ''' </summary>
    Public WriteOnly Property FilePath() As String
        Set(ByVal value As String)
            __strFilePath = value
        End Set
    End Property
    Public WriteOnly Property RegistrationID() As Integer
        Set(ByVal value As Integer)
            __intRegistrationID = value
        End Set
    End Property
    Public WriteOnly Property AuthKey() As String
        Set(ByVal value As String)
            __strAuthKey = value
        End Set
    End Property
    ''' <summary>
    ''' 0 is treated as 91 by __PrepareMobileNo. Any code other than 0 or 91 leaves numbers
    ''' untouched.
    ''' </summary>
    Public WriteOnly Property CountryCode() As Integer
        Set(ByVal value As Integer)
            __intCountryCode = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the comma-joined JSON objects for the text body's "data" array. For MobileNo
    ''' "9876543210,9123456789" and Message "Hi" with CountryCode 0 it yields {"number" :
    ''' "919876543210","message" : "Hi"},{"number" : "919123456789","message" : "Hi"}.
    ''' </summary>
    Private ReadOnly Property FinalMessage() As String
        Get
            Dim strJSON As String = ""
            Dim strCurrentMobileNo As String
            ' Only the whole list is trimmed. Each entry keeps any surrounding spaces, and a null
            ' MobileNo throws here.
            Dim strNos() As String = __strMobileNo.Trim.Split(",")
            For Each strCurrentMobileNo In strNos
                strJSON &= "{" & _
                    String.Format("""{0}"" : ""{1}""", "number", __PrepareMobileNo(strCurrentMobileNo)) & "," & _
                    String.Format("""{0}"" : ""{1}""", "message", HttpUtility.JavaScriptStringEncode(__strMessage)) & "},"
            Next
            ' Drops the trailing comma left by the loop. Split always returns at least one
            ' element, so the string is never empty at this point.
            strJSON = Mid(strJSON, 1, Len(strJSON) - 1)
            Return strJSON
        End Get
    End Property
    ''' <summary>
    ''' Same construction as FinalMessage, but the per-number "message" is the raw FileName, not
    ''' JavaScript-escaped, for the media body.
    ''' </summary>
    Private ReadOnly Property FinalFilePath() As String
        Get
            Dim strJSON As String = ""
            Dim strCurrentMobileNo As String
            Dim strNos() As String = __strMobileNo.Trim.Split(",")
            For Each strCurrentMobileNo In strNos
                strJSON &= "{" & _
                    String.Format("""{0}"" : ""{1}""", "number", __PrepareMobileNo(strCurrentMobileNo)) & "," & _
                    String.Format("""{0}"" : ""{1}""", "message", __strFileName) & "},"
            Next
            strJSON = Mid(strJSON, 1, Len(strJSON) - 1)
            Return strJSON
        End Get
    End Property

#End Region
    ''' <summary>
    ''' String-only entry point: it copies every argument into the fields, runs SendMessage and
    ''' returns the response text. Any conversion failure, such as CInt("abc") for the registration
    ''' ID, lands in the Catch and returns the unknown-failure text with ErrorSendingMessage.
    ''' </summary>
    Public Function SendMessageViaURL(ByVal strURL As String, ByVal strToken As String, ByVal strProviderType As String, ByVal strContentType As String, ByVal strMethodType As String, ByVal strAppType As String, ByVal strMobileNo As String, ByVal strMessage As String, ByVal strFileName As String, ByVal strFilePath As String, ByVal strRegistrationID As String, ByVal strAuthKey As String, ByVal strSerialKey As String) As String
        Try
            Me.__strURL = strURL
            Me.__strToken = strToken
            Me.__intProviderType = CInt(strProviderType)
            Me.__intContentType = CInt(strContentType)
            Me.__intMethodType = CInt(strMethodType)
            Me.__intAppType = CInt(strAppType)
            Me.__strMobileNo = strMobileNo
            Me.__strMessage = strMessage
            Me.__intRegistrationID = CInt(strRegistrationID)
            Me.__strAuthKey = strAuthKey
            Me.__strFileName = strFileName
            Me.__strFilePath = strFilePath
            Me.__strSerialKey = strSerialKey
            ' strMessage is reused to carry the result text back to the caller once the message
            ' has been sent.
            Me.__intResult = SendMessage()
            strMessage = Me.__strResponse
        Catch ex As Exception
            Me.__intResult = enmRequestResult.ErrorSendingMessage
            strMessage = MILEBEXMessengerLib.MSG_UNKNOWN_FAILURE
        End Try
        Return strMessage
    End Function
    ''' <summary>
    ''' Runs the full send: balance check, optional file upload, building and posting the request,
    ''' reading the reply, charging the balance and removing the uploaded file. Every outcome is
    ''' left in __intResult and __strResponse, and the result code is also returned.
    ''' </summary>
    Public Function SendMessage() As enmRequestResult
        Dim IsFailed As Boolean
        ' Keeps the caller's local path so it can be put back at the end, because the upload step
        ' replaces the field with a web address.
        Dim strFilePath As String = Me.__strFilePath
        Try
            Dim strMobileNos() As String = Me.__strMobileNo.Trim.Split(",")
            ' Fills __intBalance, and on some replies __intResult, which the branches below then
            ' test.
            Me.__CheckBalance()
            If Me.__intResult = enmRequestResult.InvalidUser Then
                Return Me.__intResult
            ElseIf Me.__intBalance < 1 Then
                Me.__intResult = enmRequestResult.InsufficientBalance
                Me.__strResponse = MILEBEXMessengerLib.MSG_BALANCE_NOT_AVAILABLE
                Return Me.__intResult
            ElseIf strMobileNos.Count > Me.__intBalance Then
                Me.__intResult = enmRequestResult.InsufficientBalance
                Me.__strResponse = MILEBEXMessengerLib.MSG_BALANCE_NOT_AVAILABLE
                Return Me.__intResult
            Else
                ' The upload only runs when a file path is given. A plain text message skips
                ' straight to the request.
                If Me.__strFilePath IsNot Nothing AndAlso Me.__strFilePath.Trim.Length > 0 Then
                    If Me.__FTPFileUpload(Me.__strFilePath) Then
                        ' From here until the restore at the end, __strFilePath holds the web
                        ' address that the media body sends as "globalmedia".
                        Me.__strFilePath = "http://" & FTP_SERVER & "/tally/whatsapp/Files/" & Me.__strFileName
                    Else
                        Me.__intResult = enmRequestResult.FailToUpload
                        Me.__strResponse = MILEBEXMessengerLib.MSG_FILE_NOT_FOUND
                        Return Me.__intResult
                    End If
                End If

                ' Returns Nothing and leaves __IsRequestSent untouched when the body could not be
                ' written or the provider type is unknown.
                Dim objHttpWebRequest = Me.__SendRequest()
                If Me.__IsRequestSent = True Then
                    ' __GetPickyAssistResponse sets __intResult as a side effect. The Success test
                    ' below relies on that.
                    Me.__strResponse = Me.__GetResponse(objHttpWebRequest, IsFailed)
                    If Me.__IsResponseReceived = True Then
                        If Me.__intResult = enmRequestResult.Success Then
                            ' Deducts one unit per recipient locally, then __UpdateBalance pushes
                            ' the new figure to the portal and may replace it with the portal's
                            ' reply.
                            Me.__intBalance = Me.__intBalance - strMobileNos.Count
                            Me.__UpdateBalance()
                        End If
                        ' Here the field holds the web address set after a successful upload, so
                        ' the remote copy is deleted whether or not the provider reported success.
                        If Me.__strFilePath IsNot Nothing AndAlso Me.__strFilePath.Trim.Length > 0 Then
                            Me.__FTPFileDelete(Me.__strFileName)
                        End If
                    Else
                        MsgBox("Could not receive response")
                    End If


                Else
                    Me.__intResult = enmRequestResult.ErrorSendingMessage
                    Me.__strResponse = MSG_UNKNOWN_FAILURE
                    MsgBox("Could not sent request")
                End If

            End If
        Catch ex As Exception
            Me.__intResult = enmRequestResult.ErrorSendingMessage
            Me.__strResponse = MSG_UNKNOWN_FAILURE
        End Try
        ' Restores the local path on every path that reaches here. The early Returns above skip
        ' it, but none of them run after the upload has changed the field.
        Me.__strFilePath = strFilePath
        Return Me.__intResult
    End Function
    ''' <summary>
    ''' Fetches the current balance for the given credentials. A bad registration ID or any error in
    ''' the lookup yields 0.
    ''' </summary>
    Public Function CheckAvailableBalance(ByVal strRegistrationID As String, ByVal strAuthKey As String, ByVal strSerialKey As String) As Integer
        Try
            Me.__intRegistrationID = CInt(strRegistrationID)
            Me.__strAuthKey = strAuthKey
            Me.__strSerialKey = strSerialKey
            Me.__CheckBalance()
        Catch ex As Exception
            Me.__intBalance = 0
        End Try
        Return Me.__intBalance
    End Function
    ''' <summary>
    ''' Overwrites the portal balance with the given figure. Unlike the other public methods,
    ''' failures are rethrown to the caller.
    ''' </summary>
    Public Sub UpdateBalance(ByVal intRegistrationID As Integer, ByVal intBalance As Integer)
        Try
            Me.__intRegistrationID = intRegistrationID
            Me.__intBalance = intBalance
            Me.__UpdateBalance()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Dispatches on the provider type. No return type is declared, so it returns Object, which
    ''' SendMessage passes on to __GetResponse.
    ''' </summary>
    Private Function __SendRequest()
        Try

            Select Case Me.__intProviderType
                Case enmProviderType.ptPickyAssist
                    ' The request counts as sent only if a request object came back, meaning the
                    ' body was fully written.
                    __SendRequest = Me.__SendThroughPickyAssist
                    Me.__IsRequestSent = __SendRequest IsNot Nothing
                Case Else

            End Select

        Catch ex As Exception
            __SendRequest = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Creates the HTTP request, writes the JSON body to it and returns it without reading the
    ''' reply. Any failure, including opening the request stream, returns Nothing.
    ''' </summary>
    Private Function __SendThroughPickyAssist() As HttpWebRequest
        Try
            Dim httpRequest As HttpWebRequest
            Dim strContentType As String
            Select Case Me.__intContentType
                Case enmContentType.ctJSON : strContentType = "application/json"
            End Select

            ' The target is always the fixed provider address, whatever was set through URL.
            Me.__strURL = PICKY_ASSIST_URL
            httpRequest = HttpWebRequest.Create(Me.__strURL)
            httpRequest.ContentType = strContentType
            ' Any method value other than mtPost becomes GET, but a body is still written below.
            httpRequest.Method = IIf(Me.__intMethodType = enmMethodType.mtPost, "POST", "GET")

            Using streamWriter As StreamWriter = New StreamWriter(httpRequest.GetRequestStream)
                Dim strJSONBody As String = Me.__strJSONBody
                ' A caller-supplied JSONBody wins. The bodies below are built only when it is
                ' blank.
                If strJSONBody Is Nothing OrElse strJSONBody.Trim.Length = 0 Then
                    ' No message text means a media send: an empty "globalmessage", the uploaded
                    ' file's address as "globalmedia", and FinalFilePath entries carrying the file
                    ' name.
                    If Me.__strMessage Is Nothing OrElse Me.__strMessage.Trim.Length = 0 Then
                        strJSONBody = "{" & _
                                  String.Format("""{0}"" : ""{1}""", "token", Me.__strToken) & "," & _
                                  String.Format("""{0}"" : ""{1}""", "application", Me.__intAppType) & "," & _
                                     String.Format("""{0}"" : ""{1}""", "globalmessage", "") & "," & _
                                                String.Format("""{0}"" : ""{1}""", "globalmedia", Me.__strFilePath) & "," & _
                                  String.Format("""{0}"" : {1}", "data", "[" & Me.FinalFilePath & "]") & _
                                  "}"
                    Else
                        ' Text send: the escaped message appears both as "globalmessage" and in
                        ' each per-number entry from FinalMessage.
                        strJSONBody = "{" & _
                            String.Format("""{0}"" : ""{1}""", "token", Me.__strToken) & "," & _
                            String.Format("""{0}"" : ""{1}""", "application", Me.__intAppType) & "," & _
                         String.Format("""{0}"" : ""{1}""", "globalmessage", HttpUtility.JavaScriptStringEncode(Me.__strMessage)) & "," & _
                      String.Format("""{0}"" : {1}", "data", "[" & Me.FinalMessage & "]") & _
                      "}"
                    End If
                End If
                streamWriter.Write(strJSONBody)
                streamWriter.Flush()
                streamWriter.Close()
            End Using
            Return httpRequest

        Catch ex As Exception

            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Dispatches on the provider type, returns the reply text as Object, and marks the response as
    ''' received even when the inner call reported a failure.
    ''' </summary>
    Private Function __GetResponse(ByVal httpRequest As HttpWebRequest, ByRef IsFailed As Boolean)
        Dim strResponse As String = ""
        Try

            Select Case Me.__intProviderType
                Case enmProviderType.ptPickyAssist
                    strResponse = __GetPickyAssistResponse(httpRequest, IsFailed)
                    ' __GetPickyAssistResponse catches its own exceptions, so this flag is set for
                    ' every ptPickyAssist call that reaches it.
                    Me.__IsResponseReceived = True
                Case Else

            End Select


        Catch ex As Exception
            strResponse = ex.Message
        End Try

        Return strResponse

    End Function
    ''' <summary>
    ''' Reads the provider reply and maps it to __intResult and a message text. IsFailed is set when
    ''' the HTTP status or an exception indicates failure. A 200 reply can still end up as a
    ''' non-success result through its JSON "status" field.
    ''' </summary>
    Private Function __GetPickyAssistResponse(ByVal httpRequest As HttpWebRequest, ByRef IsFailed As Boolean)
        Dim myHttpWebResponse As HttpWebResponse
        Dim strResponse As String
        Dim intPAStatusCode As Integer
        Dim objJSON As New JavaScriptSerializer()
        IsFailed = False
        ' Pre-set so that any exception path below leaves ErrorSendingMessage as the result.
        Me.__intResult = enmRequestResult.ErrorSendingMessage
        Try

            Try
                ' HttpWebRequest.GetResponse throws WebException for error status codes. The
                ' rethrow sends those to the WebException catch below, which captures the error
                ' body.
                myHttpWebResponse = httpRequest.GetResponse
            Catch ex As Exception
                MsgBox(ex.Message)
                Throw
            End Try


            Using sr As StreamReader = New StreamReader(myHttpWebResponse.GetResponseStream)
                strResponse = sr.ReadToEnd()
            End Using
            ' Only statuses that GetResponse returned without throwing reach this mapping. Any
            ' such code other than 200 sets IsFailed.
            If myHttpWebResponse.StatusCode <> HttpStatusCode.OK Then
                IsFailed = True
                Select Case myHttpWebResponse.StatusCode
                    Case HttpStatusCode.NotFound : __intResult = enmRequestResult.PageNotFound : strResponse = MSG_PAGE_NOT_FOUND
                    Case HttpStatusCode.BadGateway : __intResult = enmRequestResult.BadRequest : strResponse = MSG_INVALID_REQUEST
                    Case HttpStatusCode.GatewayTimeout : __intResult = enmRequestResult.TimeOut : strResponse = MSG_TIMEOUT
                    Case HttpStatusCode.Unauthorized : __intResult = enmRequestResult.UnAuthorized : strResponse = MSG_AUTH_FAIL
                    Case Else : __intResult = enmRequestResult.UnknownFailure : strResponse = MSG_UNKNOWN_FAILURE
                End Select

            Else
                ' The body is parsed as PAStatus and only its status value is used. For example, a
                ' reply with status 403 maps to InsufficientBalance with the balance text.
                intPAStatusCode = objJSON.Deserialize(Of PAStatus)(strResponse).status
                Select Case intPAStatusCode
                    Case enmPAStatusCode.Success : Me.__intResult = enmRequestResult.Success : strResponse = MSG_SUCCESS
                    Case enmPAStatusCode.AuthenticationFailed : Me.__intResult = enmRequestResult.UnAuthorized : strResponse = MSG_AUTH_FAIL
                    Case enmPAStatusCode.EmptyNumberList : Me.__intResult = enmRequestResult.EmptyNumberList : strResponse = MSG_EMPTY_NUMBER
                    Case enmPAStatusCode.InvalidMobileNumber : Me.__intResult = enmRequestResult.InvalidMobileNumber : strResponse = MSG_INVALID_MOBILE
                    Case enmPAStatusCode.InsufficientBalance : Me.__intResult = enmRequestResult.InsufficientBalance : strResponse = MSG_BALANCE_NOT_AVAILABLE
                    Case enmPAStatusCode.UnableToCommunicateWithYourPhone : Me.__intResult = enmRequestResult.UnableToCommunicateWithYourPhone : strResponse = MSG_CAN_NOT_CONNECT_PHONE
                    Case enmPAStatusCode.APIIsNotActiveForThisPlan : Me.__intResult = enmRequestResult.APIIsNotActiveForThisPlan : strResponse = MSG_API_NOT_ACTIVE
                    Case enmPAStatusCode.MessageCanNotbeEmpty : Me.__intResult = enmRequestResult.MessageCanNotbeEmpty : strResponse = MSG_EMPTY_MESSAGE
                    Case enmPAStatusCode.ProjectIsNotActive : Me.__intResult = enmRequestResult.ProjectIsNotActive : strResponse = MSG_PROJECT_NOT_ACTIVE
                    Case enmPAStatusCode.InvalidUser : Me.__intResult = enmRequestResult.InvalidUser : strResponse = MSG_INVALID_USER
                    Case enmPAStatusCode.InvalidRequest : Me.__intResult = enmRequestResult.InvalidRequest : strResponse = MSG_INVALID_REQUEST
                    Case Else : Me.__intResult = enmRequestResult.UnknownFailure : strResponse = MSG_UNKNOWN_FAILURE
                End Select

            End If
        Catch webEx As WebException When webEx.Response IsNot Nothing
            ' Returns the exception message plus the raw error body so the caller can see what the
            ' provider said. __intResult stays ErrorSendingMessage.
            Using httpResponse As HttpWebResponse = DirectCast(webEx.Response, HttpWebResponse)
                Using data As Stream = httpResponse.GetResponseStream
                    Dim reader = New StreamReader(data)
                    Dim text = reader.ReadToEnd()
                    strResponse = String.Format("Error: [{0}]", webEx.Message) & vbCrLf & vbCrLf & String.Format("Response received:{0}{1}", vbCrLf, text)
                    IsFailed = True
                End Using
            End Using
        Catch ex As Exception
            ' Covers failures without a response body, such as connection errors or a reply that
            ' cannot be deserialized.
            strResponse = String.Format("Error: [{0}]", ex.Message)
            IsFailed = True
        End Try
        Return strResponse
    End Function
    ''' <summary>
    ''' Adds the country prefix to 10-digit numbers. With CountryCode 0 or 91, "9876543210" becomes
    ''' "919876543210". Other lengths and other country codes are returned unchanged.
    ''' </summary>
    Private Function __PrepareMobileNo(ByVal strMobileNo As String) As String
        Try
            Select Case Me.__intCountryCode
                Case 0
                    ' Permanently switches the field from 0 to 91, so later numbers on this
                    ' instance take the Case 91 branch.
                    Me.__intCountryCode = 91
                    If strMobileNo.Trim.Length = 10 Then
                        Me.__intCountryCode = IIf(Me.__intCountryCode = 0, 91, Me.__intCountryCode)
                        strMobileNo = Me.__intCountryCode.ToString & strMobileNo
                    End If
                Case 91
                    If strMobileNo.Trim.Length = 10 Then
                        Me.__intCountryCode = IIf(Me.__intCountryCode = 0, 91, Me.__intCountryCode)
                        strMobileNo = Me.__intCountryCode.ToString & strMobileNo
                    End If
                Case Else
                    strMobileNo = strMobileNo
            End Select
            Return strMobileNo
        Catch ex As Exception
            Return strMobileNo
        End Try
    End Function
    ''' <summary>
    ''' Posts a fixed notice as "globalmessage" to every number in MobileNo. The reply is read and
    ''' discarded, and every failure is swallowed.
    ''' </summary>
    Private Sub __SendNoReplyMessage()
        Dim httpRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse
        Dim strContentType As String
        Try
            Try
                Select Case Me.__intContentType
                    Case enmContentType.ctJSON : strContentType = "application/json"
                End Select

                Me.__strURL = "https://pickyassist.com/app/api/v2/push"
                httpRequest = HttpWebRequest.Create(Me.__strURL)
                httpRequest.ContentType = strContentType
                httpRequest.Method = IIf(Me.__intMethodType = enmMethodType.mtPost, "POST", "GET")
                Using streamWriter As StreamWriter = New StreamWriter(httpRequest.GetRequestStream)

                    ' The body is stored in the shared JSONBody field. A later
                    ' __SendThroughPickyAssist on the same instance would therefore send this body
                    ' verbatim instead of building its own.
                    Me.__strJSONBody = "{" & _
                             String.Format("""{0}"" : ""{1}""", "token", Me.__strToken) & "," & _
                             String.Format("""{0}"" : ""{1}""", "application", Me.__intAppType) & "," & _
                                String.Format("""{0}"" : ""{1}""", "globalmessage", "This is *No Reply Number*, so please do not reply on this number.") & "," & _
                             String.Format("""{0}"" : {1}", "data", "[" & Me.FinalMessage & "]") & _
                             "}"


                    streamWriter.Write(Me.__strJSONBody)
                    streamWriter.Flush()
                    streamWriter.Close()
                End Using
                ' A failed GetResponse leaves myHttpWebResponse unset, so reading it below throws
                ' and ends in the outer Catch.
                Try

                    myHttpWebResponse = httpRequest.GetResponse
                Catch ex As Exception
                End Try
                Using xsr As StreamReader = New StreamReader(myHttpWebResponse.GetResponseStream)
                    xsr.ReadToEnd()
                End Using

            Catch ex As Exception
                httpRequest = Nothing
            End Try
        Catch ex2 As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Asks the portal for the remaining balance. The reply is plain text: anything containing
    ''' "user" marks the credentials as invalid, a numeric reply becomes the balance, and a zero or
    ''' non-numeric reply is reported as insufficient.
    ''' </summary>
    Private Sub __CheckBalance()
        Try
            Dim strURL As String
            Dim strResponse As String
            strURL = PORTAL_URL & "?" & _
                     "action=get_balance"
            ' The credentials are appended as query parameters without URL-encoding.
            strURL = strURL & "&reg_id=" & Me.__intRegistrationID & _
                     "&user_pass_key=" & Me.__strAuthKey & _
                     "&user_serial_key=" & Me.__strSerialKey
            Me.__CreateWebRequest(strURL, "GET")
            Using r As HttpWebResponse = __objRequest.GetResponse
                Using objStream As Stream = r.GetResponseStream
                    Using sr As StreamReader = New StreamReader(objStream)
                        strResponse = sr.ReadToEnd
                    End Using
                End Using
            End Using
            If strResponse.Contains("user") Then
                Me.__intResult = enmRequestResult.InvalidUser
                Me.__intBalance = 0
            ElseIf Val(strResponse) = 0 Then
                Me.__intResult = enmRequestResult.InsufficientBalance
                Me.__strResponse = MSG_INVALID_USER
            Else
                ' CInt needs the whole reply to be numeric. "25 credits" passes Val above as 25
                ' but throws here, which the Catch turns into a balance of 0.
                Me.__intBalance = CInt(strResponse)
            End If

        Catch ex As Exception
            ' Network or parse failures zero the balance but leave __intResult as it was.
            Me.__intBalance = 0
        End Try
    End Sub
    ''' <summary>
    ''' Sends the locally computed balance to the portal. A nonzero numeric reply is adopted as the
    ''' new balance, so the portal's figure wins when it returns one.
    ''' </summary>
    Private Sub __UpdateBalance()
        Try
            Dim strURL As String
            Dim strResponse As String
            strURL = PORTAL_URL & "?" & _
                     "action=update_balance"
            strURL = strURL & "&" & "reg_id=" & Me.__intRegistrationID & _
                     "&" & "balance=" & Me.__intBalance
            Me.__CreateWebRequest(strURL, "GET")
            Using r As HttpWebResponse = __objRequest.GetResponse
                Using objStream As Stream = r.GetResponseStream
                    Using sr As StreamReader = New StreamReader(objStream)
                        strResponse = sr.ReadToEnd
                    End Using
                End Using

            End Using
            ' A zero or non-numeric reply keeps the locally computed value.
            If Val(strResponse) <> 0 Then
                Me.__intBalance = CInt(strResponse)
            End If
        Catch ex As Exception
            Me.__intBalance = 0
        End Try
    End Sub
    ''' <summary>
    ''' Builds the shared request used by the portal calls. Callers must call GetResponse on
    ''' __objRequest right after this, because the next call replaces it.
    ''' </summary>
    Private Sub __CreateWebRequest(ByVal URL As String, ByVal Method As String)
        __objRequest = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
        __objRequest.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.0; en-US; rv:1.9.0.5) Gecko/2008120122 Firefox/3.0.5"
        __objRequest.ContentType = "application/x-www-form-urlencoded"
        __objRequest.Accept = "*/*"
        ' Redirects are not followed, so a redirect reply is read as the body instead of the
        ' target page.
        __objRequest.AllowAutoRedirect = False
        __objRequest.ProtocolVersion = HttpVersion.Version11
        __objRequest.KeepAlive = False
        __objRequest.Timeout = 1000000000
        __objRequest.ReadWriteTimeout = 1000000000
        __objRequest.Method = Method
    End Sub
    ''' <summary>
    ''' Reports one send to the portal as a GET query containing the registration ID, current time,
    ''' recipients, response text and message type. The reply is read and ignored, and errors are
    ''' swallowed.
    ''' </summary>
    Private Sub __SaveLog()
        Try
            Dim strURL As String
            strURL = "http://www.messaging-portal.example/tally_reg/api.php?" & _
                     "action=get_balance"
            ' Values are concatenated unencoded. In VB a Nothing file name compares equal to "",
            ' so it is logged as Text.
            strURL = strURL & "&reg_id=" & Me.__intRegistrationID & _
                     "&from_date=" & Now & _
                     "&request_to=" & Me.__strMobileNo & _
                     "&status=" & Me.__strResponse & _
                     "&msgtype=" & IIf(Me.__strFileName = "", "Text", "Document")
            Me.__CreateWebRequest(strURL, "GET")

            Using r As HttpWebResponse = __objRequest.GetResponse

                Using objStream As Stream = r.GetResponseStream
                    Using objStreamReader As New StreamReader(objStream)
                        objStreamReader.ReadToEnd()
                    End Using
                End Using

            End Using
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Uploads the local file at strFileName into the Files folder under the root folder on port 21
    ''' and returns whether login succeeded. SendMessage builds the media address from FileName
    ''' under tally/whatsapp/Files, so that name and this folder must stay in step.
    ''' </summary>
    Private Function __FTPFileUpload(ByVal strFileName As String) As Boolean
        Try
            Dim strFTPServer As String
            Dim strFTPRootFolder As String
            Dim strFTPUserName As String
            Dim strFTPPassword As String
            Dim intPort As Integer
            Dim objFTP As clsFTP
            Dim IsLoggedIn As Boolean
            strFTPUserName = FTP_USER_NAME
            strFTPPassword = FTP_PASSWORD

            strFTPServer = FTP_SERVER

            strFTPRootFolder = "/httpdocs/tally/whatsapp"
            intPort = 21
            ' A login that throws is retried once with a fresh connection. A login that simply
            ' returns False is not retried and makes the function return False.
            Try
                objFTP = New clsFTP(strFTPServer, strFTPRootFolder, strFTPUserName, strFTPPassword, intPort)
                If objFTP.Login = True Then
                    IsLoggedIn = True
                End If
            Catch ex As Exception
                Try
                    objFTP = New clsFTP(strFTPServer, strFTPRootFolder, strFTPUserName, strFTPPassword, intPort)
                    If objFTP.Login = True Then
                        IsLoggedIn = True
                    End If
                Catch ex1 As Exception
                    MsgBox(ex.Message)
                    Return False
                End Try
            End Try

            If IsLoggedIn = True Then
                Try
                    ' Upload errors show a message box and return False, so SendMessage reports
                    ' FailToUpload.
                    objFTP.CurrentDirectory = strFTPRootFolder & "/Files/"
                    Try
                        objFTP.UploadFile(strFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        Return False
                    End Try


                    objFTP.CloseConnection()
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Return False
                End Try
            End If
            ' True only when login succeeded and the upload and close raised no exception.
            Return IsLoggedIn
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Removes the uploaded file from the same Files folder after sending. It repeats the upload's
    ''' login-and-retry pattern, but every failure is silently ignored.
    ''' </summary>
    Private Sub __FTPFileDelete(ByVal strFileName As String)
        Try

            Dim strFTPServer As String
            Dim strFTPRootFolder As String
            Dim strFTPUserName As String
            Dim strFTPPassword As String
            Dim intPort As Integer
            Dim objFTP As clsFTP
            Dim IsLoggedIn As Boolean
            strFTPUserName = FTP_USER_NAME
            strFTPPassword = FTP_PASSWORD

            strFTPServer = FTP_SERVER
            strFTPRootFolder = "/httpdocs/tally/whatsapp"
            intPort = 21
            Try
                objFTP = New clsFTP(strFTPServer, strFTPRootFolder, strFTPUserName, strFTPPassword, intPort)
                If objFTP.Login = True Then
                    IsLoggedIn = True
                End If
            Catch ex As Exception
                Try
                    objFTP = New clsFTP(strFTPServer, strFTPRootFolder, strFTPUserName, strFTPPassword, intPort)
                    If objFTP.Login = True Then
                        IsLoggedIn = True
                    End If
                Catch ex1 As Exception

                End Try
            End Try

            ' When both login attempts fail, nothing is deleted and the remote file stays in
            ' place.
            If IsLoggedIn = True Then
                Try
                    objFTP.CurrentDirectory = strFTPRootFolder & "/Files/"
                    Try
                        objFTP.DeleteFile(strFileName)
                    Catch ex As Exception

                    End Try


                    objFTP.CloseConnection()
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
