' PAStatus: the push API's answer, as JavaScriptSerializer reads it in __GetPickyAssistResponse; only its status is read.
Public Class PAStatus
    Private __intStatus As Integer

    Public Property status() As Integer
        Get
            Return __intStatus
        End Get
        Set(ByVal value As Integer)
            __intStatus = value
        End Set
    End Property
End Class
