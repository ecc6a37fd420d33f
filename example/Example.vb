' The library's caller:
'   balance REG_ID AUTH_KEY SERIAL_KEY
'   update REG_ID BALANCE
'   send TOKEN REG_ID AUTH_KEY SERIAL_KEY MOBILE_NOS MESSAGE [FILE_PATH]
Module modExample
    Sub Main(ByVal strArgs() As String)
        Dim objMessenger As New MILEBEXMessengerLib
        Select Case strArgs(0)
            Case "balance"
                Console.WriteLine(objMessenger.CheckAvailableBalance(strArgs(1), strArgs(2), strArgs(3)))
            Case "update"
                objMessenger.UpdateBalance(CInt(strArgs(1)), CInt(strArgs(2)))
            Case "send"
                Dim strFilePath As String = If(strArgs.Length > 7, strArgs(7), "")
                Dim strResponse As String = objMessenger.SendMessageViaURL("", strArgs(1), "1", "1", "2", "1", strArgs(5), strArgs(6), Path.GetFileName(strFilePath), strFilePath, strArgs(2), strArgs(3), strArgs(4))
                Console.WriteLine(objMessenger.RequestResult.ToString & ": " & strResponse)
        End Select
    End Sub
End Module
