' Turns an integer into a zero-padded string of a given width. FnFormatValue builds a mask of that
' many "0" characters and applies the Visual Basic Format function to the integer with that mask.
' A width of zero gives the plain digits.
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports RALVOTRO.FRW.TTErrorHandler.ErrorHandler
Imports System.Data.OleDb

Namespace TTSeqCreator
Public Class DAComCon_SeqCreator
    Dim objErr As TTErrorHandler.ErrorHandler
    Dim objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim drSqlRead As SqlDataReader
    Dim droleRead As OleDbDataReader
    Dim DSobj As DataSet
    Dim colResult() As Collection
    Dim colDisplay As New Collection
    Dim lngRows As Integer
    Dim lngCols As Integer
    Dim lngLoop As Long
    Dim colparam As Collection
    Dim IntMax As Integer

    Dim strPrefix As String
    Dim strSufix As String
    Dim strUniqueId As String

#Region "Private Function Formatting values"
    ''' <summary>
    ''' With width 4 and value 7, the mask becomes "0000" and the result is "0007". A value wider
    ''' than the mask is not cut, so 12345 with width 3 gives "12345".
    ''' </summary>
    Private Function FnFormatValue(ByVal intFormatDigit As Integer, ByVal intActualVal As Integer) As String
        Dim lngLoop As Integer
        Dim strMask As String
        Dim strRet As String
        Try
            strMask = ""
            ' Zero width skips the mask entirely, and CType returns the digits with no padding.
            If (intFormatDigit <> 0) Then
                For lngLoop = 0 To (intFormatDigit - 1)
                    strMask = strMask & "0"
                Next
                strRet = Format(intActualVal, strMask)
            Else
                strRet = CType(intActualVal, String)
            End If
            Return strRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region


End Class
End Namespace
