' Turns error codes into display messages by reading a language-specific resource text, falling
' back to the caller's description when that text is empty.
Namespace TTErrorHandler
<Serializable()> _
Public Class TTException
    Inherits BaseApplicationException

    Private Sub New()
    End Sub
    Private Shared ObjDeveloper As New RALVOTRO.FRW.TTDeveloper.StrManip

    Public Shared Function GetErrMsg(ByVal Errcode As Integer, ByVal ErrDesc As String, ByVal lang As String) As String
        Dim TTErrMsg As String
        TTErrMsg = ObjDeveloper.FNReadResource(Errcode, lang, "MSG")

        If TTErrMsg = "" Then
            TTErrMsg = ErrDesc
        End If
        Return TTErrMsg
    End Function

    ''' <summary>
    ''' This overload skips the resource lookup and returns the exception's own message.
    ''' </summary>
    Public Shared Function GetErrMsg(ByVal Errcode As Integer, ByVal ErrDesc As String, ByVal lang As String, ByVal Ex As Exception) As String
        Return Ex.Message
    End Function

End Class
End Namespace
