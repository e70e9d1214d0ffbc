' Fetches primary-key data and record history through stored procedures, on whichever database
' kind the configuration object reports. Each query method first calls FuncInitComp to load the
' type and connection string into shared fields. It then opens a fresh SQL Server or OLE DB
' connection in the matching shared field, fills a DataSet through the data-access helper, and
' closes and clears that connection in Finally. FnGetHistory also turns the DataSet into a status
' flag and XML text.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports TTDataAccess.FRW.TTDataAccess

Namespace TTHistory
Public Class TTHistory
    Private objDBsys As New CBS_Config.CBS_Config
    Private objTxn As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objsys As New TTDeveloper.StrManip
    ''' <summary>
    ''' FuncInitComp overwrites these on every query call; the type is compared with the data-access
    ''' type enum to choose between the two connection fields below.
    ''' </summary>
    Dim P_strType, P_cnStr As String
    Dim cnSQL As New SqlConnection
    Dim cnOLE As New OleDbConnection
    Private objDB As New Global.TTDataAccess.FRW.TTDataAccess.DataAccess
    Private colparam As Collection
    Private colparamname As Collection
    Private drSqlRead As SqlDataReader
    Private droleRead As OleDbDataReader
    Private drSqlReaddel As SqlDataReader
    Private droleReaddel As OleDbDataReader
    Private DSobj As DataSet
    Private colResult() As Collection
    Private colDisplay As New Collection
    Private lngRows As Long
    Private lngCols As Long
    Private lngLoop As Long

    ''' <summary>
    ''' Reads the type and connection string afresh from the configuration object; any failure is
    ''' rethrown unchanged, so the caller's query stops before a connection is opened.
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

    Public Function FnGetPKID(ByVal ScrID As String, ByVal tblName As String, ByVal MainVal As String) As DataSet
        Dim DSobj As New DataSet
        Try
            ' Parameters go in this fixed order; this local colparam and DSobj hide the same-named
            ' class fields.
            Dim colparam As New Collection
            colparam.Add(ScrID)
            colparam.Add(tblName)
            colparam.Add(MainVal)
            FuncInitComp()
            With objDB
                If P_strType = DataAccess.UdtDataAccessType.SQL Then
                    cnSQL = New SqlConnection
                    If .FuncOpenConnection(P_cnStr, cnSQL) Then
                        DSobj = .FuncSPRtnDS(cnSQL, "sGetPKID", colparam)
                    End If
                ElseIf P_strType = DataAccess.UdtDataAccessType.OLE Then
                    cnOLE = New OleDbConnection
                    If .FuncOpenConnection(P_cnStr, cnOLE) Then
                        DSobj = .FuncSPRtnDS(cnOLE, "sGetPKID", colparam)
                    End If
                End If
            End With
            ' If the type matches neither kind or the connection does not open, the empty DataSet
            ' created above is returned.
            Return DSobj
        Catch ex As Exception
            Throw
        Finally
            ' Closes only the connection kind chosen by the type, then drops the reference so the
            ' next call builds a new one.
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                If Not cnSQL Is Nothing Then cnSQL.Close()
                cnSQL = Nothing
            ElseIf P_strType = DataAccess.UdtDataAccessType.OLE Then
                If Not cnOLE Is Nothing Then cnOLE.Close()
                cnOLE = Nothing
            End If
        End Try
    End Function

    Public Function FnGetHistory(ByVal Pk_ID As String) As String()
        Dim DSobj As New DataSet
        ' Indexes 0 to 2 make three elements; only the first two are filled, and the third stays
        ' Nothing.
        Dim retstr(2) As String
        Try
            Dim colparam As New Collection
            colparam.Add(Pk_ID)
            FuncInitComp()
            With objDB
                If P_strType = DataAccess.UdtDataAccessType.SQL Then
                    cnSQL = New SqlConnection
                    If .FuncOpenConnection(P_cnStr, cnSQL) Then
                        DSobj = .FuncSPRtnDS(cnSQL, "SAM_SGETHIST", colparam)
                    End If
                ElseIf P_strType = DataAccess.UdtDataAccessType.OLE Then
                    cnOLE = New OleDbConnection
                    If .FuncOpenConnection(P_cnStr, cnOLE) Then
                        DSobj = .FuncSPRtnDS(cnOLE, "SAM_SGETHIST", colparam)
                    End If
                End If
            End With
            ' A result with one table gives "-1" and the XML; no tables, as when no connection
            ' opened, gives "0" and the literal text "Nothing".
            If DSobj.Tables.Count > 0 Then
                retstr(0) = "-1"
                retstr(1) = objsys.FnDSToXML(DSobj)
            Else
                retstr(0) = "0"
                retstr(1) = "Nothing"
            End If
            Return retstr
        Catch ex As Exception
            Throw
        Finally
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                If Not cnSQL Is Nothing Then cnSQL.Close()
                cnSQL = Nothing
            ElseIf P_strType = DataAccess.UdtDataAccessType.OLE Then
                If Not cnOLE Is Nothing Then cnOLE.Close()
                cnOLE = Nothing
            End If
        End Try
    End Function

End Class
End Namespace
