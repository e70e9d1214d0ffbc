Imports System.Data.SqlClient
Imports System.Data.OleDb

Namespace Global.TTDataAccess.FRW.TTDataAccess
    ''' <summary>
    ''' Runs a stored procedure with one value on the connection configured in CBS_Config, opening
    ''' and closing that connection itself.
    ''' </summary>
    Public Class DAComCon
        Public Function FuncSPRtnDS(ByVal strValue As String, ByVal strProcName As String) As DataSet
            Dim objDBsys As New RALVOTRO.FRW.CBS_Config.CBS_Config
            Dim objDB As New DataAccess
            Dim colParam As New Collection
            Dim intDBType As Integer = objDBsys.GetDBType
            colParam.Add(strValue)
            ' Any other type, or a failed open, returns an empty DataSet.
            If intDBType = DataAccess.UdtDataAccessType.SQL Then
                Dim cnSQL As New SqlConnection
                Try
                    If objDB.FuncOpenConnection(objDBsys.GetCnStr, cnSQL) Then
                        Return objDB.FuncSPRtnDS(cnSQL, strProcName, colParam)
                    End If
                Finally
                    cnSQL.Close()
                End Try
            ElseIf intDBType = DataAccess.UdtDataAccessType.OLE Then
                Dim cnOLE As New OleDbConnection
                Try
                    If objDB.FuncOpenConnection(objDBsys.GetCnStr, cnOLE) Then
                        Return objDB.FuncSPRtnDS(cnOLE, strProcName, colParam)
                    End If
                Finally
                    cnOLE.Close()
                End Try
            End If
            Return New DataSet
        End Function
    End Class
End Namespace
