' Loads the database type and connection string from configuration into instance fields, through
' FuncInitComp, for the data-access helpers held by the class.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports TTDataAccess.FRW.TTDataAccess
Imports RALVOTRO.FRW.TTErrorHandler.ErrorHandler
Imports RALVOTRO.FRW.CBS_Config.CBS_Config
Imports RALVOTRO.FRW.TTDeveloper.StrManip
Imports RALVOTRO.FRW.TTXMLMessage.clsXMLMessage

Namespace TTUnAuthorized
    Public Class TTUnAuthorized
        ''' <summary>
        ''' Both are empty until FuncInitComp runs, so it must be called before any code relies on
        ''' them.
        ''' </summary>
        Dim P_strType As String
        Dim P_cnStr As String
        Dim cnSQL As New SqlConnection
        Dim cnOLE As New OleDbConnection
        Dim objdev As New TTDeveloper.StrManip
        Dim objDB As New DataAccess
        Dim objTxn As New DAComCon
        Dim objDBsys As New CBS_Config.CBS_Config

        Dim objTDll As New TTDeveloper.StrManip
        Dim objxml As New TTXMLMessage.clsXMLMessage

        Dim StrRet(2), StrLclRet(2) As String
        Dim colparam As Collection
        Dim colparamName As Collection
        Dim dsobj As DataSet
        Dim dsDal As DataSet

        Dim intRet As Integer
        Dim drSqlRead As SqlDataReader
        Dim droleRead As OleDbDataReader
        Dim drSqlReaddel As SqlDataReader
        Dim droleReaddel As OleDbDataReader
#Region "Initializing Components"

        ''' <summary>
        ''' Reads both settings again on every call, so repeated calls pick up changed
        ''' configuration; any exception is rethrown unchanged.
        ''' </summary>
        Public Function FuncInitComp()
            Try
                P_strType = objDBsys.GetDBType
                P_cnStr = objDBsys.GetCnStr
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
#End Region


    End Class
End Namespace
