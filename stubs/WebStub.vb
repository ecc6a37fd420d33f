' Stand-in for the push API (POST /app/api/v2/push) and the messaging portal (GET /tally_reg/api.php) that
' MILEBEXMessengerLib calls: an HttpListener on 127.0.0.1:8085 whose answers are computed from each request.
' The portal stands in for a billing service: a balance is 0 (unpaid) until update_balance sets it.
Module modWebStub
    Private __objBalances As New Dictionary(Of String, Integer)

    Sub Main()
        Dim objListener As New HttpListener
        objListener.Prefixes.Add("http://127.0.0.1:8085/")
        objListener.Start()
        Do
            Dim objContext As HttpListenerContext = objListener.GetContext
            Dim strAnswer As String
            Try
                Select Case objContext.Request.Url.AbsolutePath
                    Case "/app/api/v2/push" : strAnswer = "{""status"":" & __Push(objContext.Request) & "}"
                    Case "/tally_reg/api.php" : strAnswer = __Portal(objContext.Request.QueryString)
                    Case Else : Throw New ArgumentException("No such page")
                End Select
            Catch ex As Exception
                objContext.Response.StatusCode = 400
                strAnswer = ex.Message
            End Try
            Dim bytAnswer() As Byte = Encoding.UTF8.GetBytes(strAnswer)
            objContext.Response.OutputStream.Write(bytAnswer, 0, bytAnswer.Length)
            objContext.Response.Close()
        Loop
    End Sub

    ' Answers the status code of enmPAStatusCode; on 100 each item is delivered as a line of outbox.txt.
    Private Function __Push(ByVal objRequest As HttpListenerRequest) As Integer
        Dim strLines As String = ""
        Try
            Dim objJSON As Dictionary(Of String, Object)
            Using sr As New StreamReader(objRequest.InputStream)
                objJSON = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(sr.ReadToEnd)
            End Using
            If __Value(objJSON, "token") = "" Then Return 401
            Dim strMedia As String = __Value(objJSON, "globalmedia")
            For Each objItem As Dictionary(Of String, Object) In objJSON("data")
                If Not Regex.IsMatch(__Value(objItem, "number"), "^[0-9]{10,15}$") Then Return 406
                If __Value(objItem, "message") = "" AndAlso strMedia = "" Then Return 407
                strLines &= __Value(objItem, "number") & vbTab & __Value(objItem, "message") & vbTab & strMedia & vbLf
            Next
        Catch ex As Exception
            Return 410
        End Try
        File.AppendAllText("outbox.txt", strLines)
        Return 100
    End Function

    Private Function __Portal(ByVal objQuery As NameValueCollection) As String
        Select Case objQuery("action")
            Case "get_balance"
                If objQuery("user_pass_key") = "" OrElse objQuery("user_serial_key") = "" Then Return "Invalid user"
                Return If(__objBalances.ContainsKey(objQuery("reg_id")), __objBalances(objQuery("reg_id")), 0)
            Case "update_balance"
                __objBalances(objQuery("reg_id")) = CInt(objQuery("balance"))
                Return __objBalances(objQuery("reg_id"))
            Case Else
                Throw New ArgumentException("Unknown action")
        End Select
    End Function

    Private Function __Value(ByVal objJSON As Dictionary(Of String, Object), ByVal strKey As String) As String
        Return If(objJSON.ContainsKey(strKey), CStr(objJSON(strKey)), "")
    End Function
End Module
