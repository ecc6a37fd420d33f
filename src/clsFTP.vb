' clsFTP: the project's own FTP client, with only the members that MILEBEXMessengerLib calls;
' System.Net.FtpWebRequest does each transfer on a connection of its own, closed when it is done.
Public Class clsFTP
    Private __strServer As String
    Private __strRootFolder As String
    Private __strUserName As String
    Private __strPassword As String
    Private __intPort As Integer
    Private __strCurrentDirectory As String

    Public Sub New(ByVal strServer As String, ByVal strRootFolder As String, ByVal strUserName As String, ByVal strPassword As String, ByVal intPort As Integer)
        __strServer = strServer
        __strRootFolder = strRootFolder
        __strUserName = strUserName
        __strPassword = strPassword
        __intPort = intPort
        ' Uploads and deletes work in the root folder until CurrentDirectory is changed.
        __strCurrentDirectory = strRootFolder
    End Sub

    ''' <summary>
    ''' Is appended straight after the port in every request URL, so it must begin with a slash; a
    ''' trailing slash does no harm because UploadFile and DeleteFile trim it.
    ''' </summary>
    Public Property CurrentDirectory() As String
        Get
            Return __strCurrentDirectory
        End Get
        Set(ByVal value As String)
            __strCurrentDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' Only checks the credentials by asking for the root folder's working directory; a
    ''' WebException that carries a server reply, such as a refused login, gives False, while one
    ''' without a reply, such as an unreachable host, is not caught.
    ''' </summary>
    Public Function Login() As Boolean
        Try
            __CreateRequest(__strRootFolder, WebRequestMethods.Ftp.PrintWorkingDirectory).GetResponse.Close()
            Return True
        Catch ex As WebException When ex.Response IsNot Nothing
            Return False
        End Try
    End Function

    Public Sub UploadFile(ByVal strLocalPath As String)
        ' The target is the current directory plus the local file's name, so "/a/" and
        ' "C:\tmp\doc.txt" give "/a/doc.txt".
        Dim objRequest As FtpWebRequest = __CreateRequest(__strCurrentDirectory.TrimEnd("/") & "/" & Path.GetFileName(strLocalPath), WebRequestMethods.Ftp.UploadFile)
        Using objStream As Stream = objRequest.GetRequestStream
            Dim bytFile() As Byte = File.ReadAllBytes(strLocalPath)
            objStream.Write(bytFile, 0, bytFile.Length)
        End Using
        ' The upload only completes, and a server error only surfaces, when the response is
        ' fetched after the stream is closed.
        objRequest.GetResponse.Close()
    End Sub

    Public Sub DeleteFile(ByVal strFileName As String)
        ' Takes a bare name in the current directory, not a local path as UploadFile does.
        __CreateRequest(__strCurrentDirectory.TrimEnd("/") & "/" & strFileName, WebRequestMethods.Ftp.DeleteFile).GetResponse.Close()
    End Sub

    Public Sub CloseConnection()
        ' Each request above closes its own connection (KeepAlive off), so none is left to close here.
    End Sub

    Private Function __CreateRequest(ByVal strPath As String, ByVal strMethod As String) As FtpWebRequest
        Dim objRequest As FtpWebRequest = DirectCast(WebRequest.Create("ftp://" & __strServer & ":" & __intPort & strPath), FtpWebRequest)
        objRequest.Credentials = New NetworkCredential(__strUserName, __strPassword)
        objRequest.Method = strMethod
        objRequest.KeepAlive = False
        Return objRequest
    End Function
End Class
