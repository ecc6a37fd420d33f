' Each job through MILEBEXMessengerLib, against the stand-ins that stubs/start.sh runs (see App.config).
Public Class MessengerTests
    ''' <summary>
    ''' This resolves to the stubs folder four levels above the test output. The stub appends
    ''' outbox.txt to its working directory, so this path matches only when the stub runs from that
    ''' folder.
    ''' </summary>
    Private Shared ReadOnly __strStubs As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs")
    Private Shared ReadOnly __strOutbox As String = Path.Combine(__strStubs, "outbox.txt")

    Private Function __Outbox() As String()
        Return If(File.Exists(__strOutbox), File.ReadAllLines(__strOutbox), New String() {})
    End Function

    <Fact>
    Public Sub SendsTextToEachNumberAndWritesBalanceBack()
        Dim objMessenger As New MILEBEXMessengerLib
        ' The ticks make the line unique in an outbox that keeps growing across runs. The quotes
        ' and backslash check that the text survives JSON escaping.
        Dim strMessage As String = "Say ""Hello"" \ " & Now.Ticks
        objMessenger.UpdateBalance(21, 5)
        objMessenger.Token = "tok"
        objMessenger.ProviderType = MILEBEXMessengerLib.enmProviderType.ptPickyAssist
        objMessenger.ContentType = MILEBEXMessengerLib.enmContentType.ctJSON
        objMessenger.MethodType = MILEBEXMessengerLib.enmMethodType.mtPost
        objMessenger.AppType = MILEBEXMessengerLib.enmAppType.WhatsAppPersonal
        objMessenger.RegistrationID = 21
        objMessenger.AuthKey = "k"
        objMessenger.SerialKey = "s"
        objMessenger.MobileNo = "9876543210,441234567890"
        objMessenger.Message = strMessage

        Assert.Equal(MILEBEXMessengerLib.enmRequestResult.Success, objMessenger.SendMessage())
        Assert.Equal("Success", objMessenger.RequestResponse)
        ' Assert.Contains on the array must match a whole line. The 10-digit number gains the 91
        ' prefix, the 12-digit one is kept, and the line ends in a tab because no media was sent.
        Assert.Contains("919876543210" & vbTab & strMessage & vbTab, __Outbox())
        Assert.Contains("441234567890" & vbTab & strMessage & vbTab, __Outbox())
        ' A balance of 5, less one unit for each of the 2 numbers, gives 3; a fresh instance reads
        ' it back from the portal.
        Assert.Equal(3, New MILEBEXMessengerLib().CheckAvailableBalance("21", "k", "s"))

        ' A second send on the same instance carries its own message.
        objMessenger.MobileNo = "9876543210"
        objMessenger.Message = strMessage & " again"
        Assert.Equal(MILEBEXMessengerLib.enmRequestResult.Success, objMessenger.SendMessage())
        Assert.Contains("919876543210" & vbTab & strMessage & " again" & vbTab, __Outbox())

        ' A request that can't be built (a GET carries no body) fails and keeps the balance.
        objMessenger.MethodType = MILEBEXMessengerLib.enmMethodType.mtGet
        Assert.Equal(MILEBEXMessengerLib.enmRequestResult.ErrorSendingMessage, objMessenger.SendMessage())
        ' 3, less the single number sent since, gives 2; the failed GET took nothing.
        Assert.Equal(2, objMessenger.CheckAvailableBalance("21", "k", "s"))
    End Sub

    <Fact>
    Public Sub SendsDocumentThroughFTPAndDeletesIt()
        Dim strFileName As String = "doc" & Now.Ticks & ".txt"
        Dim strFilePath As String = Path.Combine(Path.GetTempPath, strFileName)
        File.WriteAllText(strFilePath, "document")
        Dim objMessenger As New MILEBEXMessengerLib
        objMessenger.UpdateBalance(22, 5)

        ' After the four fixed values come the numbers, an empty message, the file name, the file
        ' path, the registration, the auth key and the serial key.
        Assert.Equal("Success", objMessenger.SendMessageViaURL("", "tok", "1", "1", "2", "1", "9876543210", "", strFileName, strFilePath, "22", "k", "s"))
        ' The expected line has the file name as its message and, as media, a URL under
        ' tally/whatsapp/Files.
        Assert.Contains("919876543210" & vbTab & strFileName & vbTab & "http://127.0.0.1/tally/whatsapp/Files/" & strFileName, __Outbox())
        ' The uploaded copy is gone from the stub's FTP root once the send completes.
        Assert.False(File.Exists(Path.Combine(__strStubs, "ftproot/httpdocs/tally/whatsapp/Files", strFileName)))
        Assert.Equal(4, objMessenger.CheckAvailableBalance("22", "k", "s"))

        ' Sent again on the same instance, the document goes up again from its own path.
        objMessenger.MobileNo = "9123456780"
        ' No file is given here, so the upload relies on the path kept from the earlier
        ' SendMessageViaURL call; the balance was already checked there.
        Assert.Equal(MILEBEXMessengerLib.enmRequestResult.Success, objMessenger.SendMessage())
        Assert.Contains("919123456780" & vbTab & strFileName & vbTab & "http://127.0.0.1/tally/whatsapp/Files/" & strFileName, __Outbox())
    End Sub

    <Fact>
    Public Sub ChecksAndUpdatesBalance()
        Dim objMessenger As New MILEBEXMessengerLib
        objMessenger.UpdateBalance(23, 9)

        Assert.Equal(9, objMessenger.CheckAvailableBalance("23", "k", "s"))
        ' An empty auth key makes the portal answer Invalid user, which the library reports as 0.
        Assert.Equal(0, New MILEBEXMessengerLib().CheckAvailableBalance("23", "", "s"))
    End Sub

    <Fact>
    Public Sub RefusesInvalidUserAndInsufficientBalance()
        Dim objMessenger As New MILEBEXMessengerLib
        ' This count is taken first so the end of the test can prove that the refused sends
        ' delivered nothing.
        Dim intDelivered As Integer = __Outbox().Length
        objMessenger.UpdateBalance(24, 0)
        Assert.Equal("Insufficient Balance", objMessenger.SendMessageViaURL("", "tok", "1", "1", "2", "1", "9876543210", "Hi", "", "", "24", "k", "s"))
        Assert.Equal(MILEBEXMessengerLib.enmRequestResult.InsufficientBalance, objMessenger.RequestResult)

        objMessenger = New MILEBEXMessengerLib
        objMessenger.UpdateBalance(24, 1)
        ' One unit cannot cover two numbers, so the whole send is refused rather than sent to one
        ' number only; the unchanged outbox and balance below confirm this.
        Assert.Equal("Insufficient Balance", objMessenger.SendMessageViaURL("", "tok", "1", "1", "2", "1", "9876543210,9123456780", "Hi", "", "", "24", "k", "s"))
        Assert.Equal(MILEBEXMessengerLib.enmRequestResult.InsufficientBalance, objMessenger.RequestResult)

        ' An empty auth key fails the balance check as InvalidUser, and nothing is delivered.
        objMessenger.SendMessageViaURL("", "tok", "1", "1", "2", "1", "9876543210", "Hi", "", "", "24", "", "s")
        Assert.Equal(MILEBEXMessengerLib.enmRequestResult.InvalidUser, objMessenger.RequestResult)
        Assert.Equal(intDelivered, __Outbox().Length)
        Assert.Equal(1, objMessenger.CheckAvailableBalance("24", "k", "s"))
    End Sub

    <Fact>
    Public Sub MapsPushStatusAndKeepsBalanceOnFailure()
        Dim objMessenger As New MILEBEXMessengerLib
        objMessenger.UpdateBalance(25, 5)
        ' An empty token makes the push stub answer 401, which maps to this text and result, and
        ' the balance stays at 5.
        Assert.Equal("Authorization Failed", objMessenger.SendMessageViaURL("", "", "1", "1", "2", "1", "9876543210", "Hi", "", "", "25", "k", "s"))
        Assert.Equal(MILEBEXMessengerLib.enmRequestResult.UnAuthorized, objMessenger.RequestResult)
        Assert.Equal(5, objMessenger.CheckAvailableBalance("25", "k", "s"))
    End Sub

    <Fact>
    Public Sub FTPLoginRefusesWrongPassword()
        ' The server rejects the password with a reply, so Login returns False instead of
        ' throwing.
        Assert.False(New clsFTP("127.0.0.1", "/httpdocs/tally/whatsapp", "<FTP_USER>", "wrong", 21).Login)
    End Sub
End Class
