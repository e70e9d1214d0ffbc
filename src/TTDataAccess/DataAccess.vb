Imports System.Data.SqlClient
Imports System.Data.OleDb

Namespace Global.TTDataAccess.FRW.TTDataAccess
    ''' <summary>
    ''' Opens SQL Server (SqlClient) or OLE DB connections and runs stored procedures on them. The
    ''' values of a parameter Collection reach the procedure by position, in the Collection's order.
    ''' </summary>
    Public Class DataAccess
        Public Enum UdtDataAccessType
            SQL = 0
            OLE = 1
        End Enum

        Public Property propDBType As UdtDataAccessType

        ''' <summary>
        ''' Opens cnSQL on cnStr. A failed open returns False instead of throwing.
        ''' </summary>
        Public Function FuncOpenConnection(ByVal cnStr As String, ByVal cnSQL As SqlConnection) As Boolean
            Try
                cnSQL.ConnectionString = cnStr
                cnSQL.Open()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function FuncOpenConnection(ByVal cnStr As String, ByVal cnOLE As OleDbConnection) As Boolean
            Try
                cnOLE.ConnectionString = cnStr
                cnOLE.Open()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function FuncSPRtnDS(ByVal cnSQL As SqlConnection, ByVal strProcName As String, ByVal colParam As Collection) As DataSet
            Dim DSobj As New DataSet
            Dim cmdSQL As New SqlCommand(strProcName, cnSQL)
            Dim intParam As Integer
            cmdSQL.CommandType = CommandType.StoredProcedure
            ' SQL Server binds stored-procedure parameters by name, so the names are read from the
            ' procedure. Parameters(0) is the return value, so the Collection's item i goes to
            ' Parameters(i).
            SqlCommandBuilder.DeriveParameters(cmdSQL)
            For intParam = 1 To colParam.Count
                cmdSQL.Parameters(intParam).Value = colParam(intParam)
            Next
            Dim daSQL As New SqlDataAdapter(cmdSQL)
            daSQL.Fill(DSobj)
            Return DSobj
        End Function

        Public Function FuncSPRtnDS(ByVal cnOLE As OleDbConnection, ByVal strProcName As String, ByVal colParam As Collection) As DataSet
            Dim DSobj As New DataSet
            Dim cmdOLE As New OleDbCommand(strProcName, cnOLE)
            Dim intParam As Integer
            cmdOLE.CommandType = CommandType.StoredProcedure
            ' OLE DB binds parameters by position, so the names only keep them apart.
            For intParam = 1 To colParam.Count
                cmdOLE.Parameters.AddWithValue("@p" & intParam, colParam(intParam))
            Next
            Dim daOLE As New OleDbDataAdapter(cmdOLE)
            daOLE.Fill(DSobj)
            Return DSobj
        End Function
    End Class
End Namespace
