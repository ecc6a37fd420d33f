''' <summary>
''' Holds settings read once from the application config, with built-in defaults for the three
''' endpoints, plus guard functions that callers run before reading a DataSet. The IsValidDataSet
''' overloads require a non-Nothing DataSet with at least one table (the first, or one found by
''' name) and, unless DoNotCheckCount is True, at least one row. IsValidDataTable also requires the
''' named table to have columns.
''' </summary>
Module modGeneral
    ''' <summary>
    ''' AppSettings returns Nothing for a missing key, so a missing key leaves this Nothing.
    ''' </summary>
    Public ReadOnly CONNECTION_STRING As String = ConfigurationManager.AppSettings("ConnectionString")
    Public Const CONNECTION_PROVIDER As String = ""
    ''' <summary>
    ''' The default is used only when the key is absent; a key present but blank keeps its empty
    ''' value.
    ''' </summary>
    Public ReadOnly PICKY_ASSIST_URL As String = If(ConfigurationManager.AppSettings("PickyAssistURL"), "https://pickyassist.com/app/api/v2/push")
    Public ReadOnly PORTAL_URL As String = If(ConfigurationManager.AppSettings("PortalURL"), "https://www.messaging-portal.example/tally_reg/api.php")
    Public ReadOnly FTP_SERVER As String = If(ConfigurationManager.AppSettings("FTPServer"), "203.0.113.10")
    Public ReadOnly FTP_USER_NAME As String = ConfigurationManager.AppSettings("FTPUserName")
    Public ReadOnly FTP_PASSWORD As String = ConfigurationManager.AppSettings("FTPPassword")

    Public Function IsValidDataSet(ByVal dsData As DataSet, Optional ByVal DoNotCheckCount As Boolean = False) As Boolean
        IsValidDataSet = False
        If Not dsData Is Nothing Then
            If dsData.Tables.Count > 0 Then
                If DoNotCheckCount = True Then
                    IsValidDataSet = True
                ElseIf DoNotCheckCount = False Then
                    ' Only the first table counts: if Tables(0) is empty, the result is False even
                    ' when later tables have rows.
                    If dsData.Tables(0).Rows.Count > 0 Then IsValidDataSet = True
                End If
            End If
        End If
    End Function

    Public Function IsValidDataSet(ByVal dsData As DataSet, ByVal TableName As String, Optional ByVal DoNotCheckCount As Boolean = False) As Boolean
        IsValidDataSet = False
        If Not dsData Is Nothing Then
            If dsData.Tables.Count > 0 Then
                If dsData.Tables.Contains(TableName) Then
                    If DoNotCheckCount = True Then
                        IsValidDataSet = True
                    ElseIf DoNotCheckCount = False Then
                        If dsData.Tables(TableName).Rows.Count > 0 Then IsValidDataSet = True
                    End If
                End If
            End If
        End If
    End Function

    Public Function IsValidDataTable(ByVal dsData As DataSet, ByVal TableName As String) As Boolean
        IsValidDataTable = False
        If Not dsData Is Nothing Then
            If dsData.Tables.Count > 0 Then
                If dsData.Tables.Contains(TableName) Then
                    If dsData.Tables(TableName).Columns.Count > 0 Then
                        ' Returns True only when the table has both columns and rows; there is no
                        ' switch to skip the row check here.
                        If dsData.Tables(TableName).Rows.Count > 0 Then IsValidDataTable = True
                    End If
                End If
            End If
        End If
    End Function
End Module
