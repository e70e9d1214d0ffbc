Namespace CBS_Config
    ''' <summary>
    ''' Database settings of the calling program: DBType (0 SQL Server, 1 OLE DB) and CnStr.
    ''' </summary>
    Public Class CBS_Config
        Dim objConfig As New TTConfig.clsConfiguration

        Public Function GetDBType() As Integer
            Return CInt(objConfig.FnGetConfigDet("DBType"))
        End Function

        Public Function GetCnStr() As String
            Return objConfig.FnGetConfigDet("CnStr")
        End Function
    End Class
End Namespace
