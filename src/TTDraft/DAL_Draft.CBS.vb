' Fetches draft records for one screen within a time window and returns them as a DataSet.
' FnGetDraftByDate calls FnInitComp to load the database type and connection string. It then opens
' either a SQL or an OLE connection to match that type and runs the "GetDraftByDate" stored
' procedure through the DataAccess helper. The type, connection string and connections are
' instance fields reused on every call, so concurrent calls on one instance would share them.
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports RALVOTRO.FRW.CBS_Config.CBS_Config
Imports RALVOTRO.FRW.TTDeveloper.StrManip
Namespace TTDraft
    Public Class DAL_Draft
        ''' <summary>
        ''' Configuration source that FnInitComp reads for the database type and connection string.
        ''' </summary>
        Dim objDBsys As New CBS_Config.CBS_Config
        ''' <summary>
        ''' Set by FnInitComp; decides which connection branch runs, both when querying and when
        ''' closing.
        ''' </summary>
        Dim P_strType As String
        Dim P_cnStr As String
        ''' <summary>
        ''' Replaced with a fresh connection on each SQL query and set to Nothing afterwards, so it
        ''' never carries over between calls.
        ''' </summary>
        Dim cnSQL As New SqlConnection
        Dim cnOLE As New OleDbConnection
        Dim objdev As New TTDeveloper.StrManip
        Dim objDB As New DataAccess
        Dim objTxn As New DAComCon
        Dim drSqlRead As SqlDataReader
        Dim droleRead As OleDbDataReader
        Dim drSqlReaddel As SqlDataReader
        Dim droleReaddel As OleDbDataReader
        Dim DSobj As DataSet
        Dim StrRet(2), StrLclRet(2) As String
        Dim intRet As Integer
        Dim colparam As Collection
        Dim colparamName As Collection
        Dim colResult() As Collection
        Dim colDisplay As New Collection
        Dim lngRows As Long
        Dim lngCols As Long
        Dim lngLoop As Long

#Region "Public Functions"

        ''' <summary>
        ''' Rereads both settings from configuration on each call, so every query uses the current
        ''' values; any failure is rethrown unchanged.
        ''' </summary>
        Public Function FnInitComp()
            Try
                P_strType = objDBsys.GetDBType
                P_cnStr = objDBsys.GetCnStr
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
        Public Function FnGetDraftByDate(ByVal ScreenId As String, ByVal fromTimeStamp As String, ByVal toTimeStamp As String) As DataSet
            Try
                Dim DSobjSel As New DataSet
                ' Values go in unnamed, in the order screen id, start timestamp, end timestamp.
                colparam = New Collection
                colparam.Add(ScreenId)
                colparam.Add(fromTimeStamp)
                colparam.Add(toTimeStamp)
                ' Must run before the type checks below, because they compare against the value
                ' loaded here.
                FnInitComp()
                With objDB
                    ' If the type matches neither branch, no query runs and the empty DataSet
                    ' created above is returned.
                    If (P_strType = DataAccess.UdtDataAccessType.SQL) Then
                        cnSQL = New SqlConnection
                        ' When the connection does not open, the stored procedure is skipped and
                        ' the empty DataSet is returned.
                        If .FuncOpenConnection(P_cnStr, cnSQL) Then
                            DSobjSel = .FuncSPRtnDS(cnSQL, "GetDraftByDate", colparam)
                        End If
                    ElseIf (P_strType = DataAccess.UdtDataAccessType.OLE) Then
                        cnOLE = New OleDbConnection
                        If .FuncOpenConnection(P_cnStr, cnOLE) Then
                            DSobjSel = .FuncSPRtnDS(cnOLE, "GetDraftByDate", colparam)
                        End If
                    End If
                End With
                ' The Finally block still runs after this Return, closing the connection before
                ' the caller receives the DataSet.
                Return DSobjSel
            Catch ex As Exception
                Throw
            Finally
                DSobj = Nothing
                ' Branches on the same type as the query, so only the connection that was actually
                ' used is closed and released.
                If (P_strType = DataAccess.UdtDataAccessType.SQL) Then
                    If Not cnSQL Is Nothing Then cnSQL.Close()
                    cnSQL = Nothing
                ElseIf (P_strType = DataAccess.UdtDataAccessType.OLE) Then
                    If Not cnOLE Is Nothing Then cnOLE.Close()
                    cnOLE = Nothing
                End If
            End Try
        End Function
#End Region


    End Class
End Namespace
