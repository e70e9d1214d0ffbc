' Reads customer signature data through a stored procedure, choosing a SQL Server or OLE DB
' connection per call. Callers set the settings through the properties, then call FuncInitComp,
' which builds the error handler and data-access object from them; getSignature uses both, so
' FuncInitComp must come first. getSignature picks the connection from its own DBType argument,
' not from propDBType, and opens and closes it within the call. Every failure follows one pattern:
' describe it through the error handler, log it unless it is marked handled, then raise it again
' by number.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

Namespace TTSignature
Public Class TTSignature

    Public Enum udtDBType
        SQL = 0
        OLE = 1
    End Enum

    'Storage Type
    Public Enum udtStorageType
        Database = 1
        File = 2
    End Enum

    ''' <summary>
    ''' Holds an enum despite the str prefix; it is passed on to the data-access object, but
    ''' getSignature does not read it.
    ''' </summary>
    Private P_strType As udtDBType
    Private P_cnStr As String
    Private P_strApp As String
    Private P_strpath As String
    Private P_blnlog As Boolean
    Private P_StorageType As udtStorageType

    Dim cnSQL As New SqlConnection
    Dim cnOLE As New OleDbConnection
    Private drSqlRead As SqlDataReader
    Private droleRead As OleDbDataReader
    Private objErr As TTErrorHandler.ErrorHandler
    Private objDB As Global.TTDataAccess.FRW.TTDataAccess.DataAccess

    Property propDBType() As udtDBType
        Get
            Return P_strType
        End Get
        Set(ByVal Value As udtDBType)
            P_strType = Value
        End Set
    End Property

    Property propAppPath() As String
        Get
            Return P_strpath
        End Get
        Set(ByVal Value As String)
            P_strpath = Value
        End Set
    End Property

    Property propAppName() As String
        Get
            Return P_strApp
        End Get
        Set(ByVal Value As String)
            P_strApp = Value
        End Set
    End Property

    Property propErrLog() As Boolean
        Get
            Return P_blnlog
        End Get
        Set(ByVal Value As Boolean)
            P_blnlog = Value
        End Set
    End Property

    Property propCnnString() As String
        Get
            Return P_cnStr
        End Get
        Set(ByVal Value As String)
            P_cnStr = Value
        End Set
    End Property

    Public Function FuncInitComp()
        Try
            objErr = New TTErrorHandler.ErrorHandler
            objErr.PropAppName = P_strApp
            objErr.PropAppPath = P_strpath
            objErr.PropLogErrOpt = P_blnlog
            objDB = New Global.TTDataAccess.FRW.TTDataAccess.DataAccess
            ' Only objDB sees this type; the connection kind in getSignature comes from that
            ' method's argument.
            objDB.propDBType = P_strType
        Catch ex As Exception
            objErr.FuncErrDesc(ex, TTErrorHandler.ErrorHandler.udtErrMsg.CustomisedErrMsg)
            ' An error whose description reads "Handled" is not written to the log a second time;
            ' the number is re-raised either way.
            If Err.Description <> "Handled" Then
                objErr.FuncWriteErrLog(Err.Number, Err.Description, ex.StackTrace)
            End If
            Err.Raise(Err.Number)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Typed as String over an enum field: a numeric string such as "2" stores File, and the getter
    ''' returns the value as text. getSignature ignores it and uses its own argument.
    ''' </summary>
    Property propStorageType() As String
        Set(ByVal value As String)
            P_StorageType = value
        End Set
        Get
            Return P_StorageType
        End Get
    End Property

    ''' <summary>
    ''' AccID is always sent as the second parameter, as an empty string when omitted.
    ''' </summary>
    Public Function getSignature(ByVal StorageType As udtStorageType, ByVal CustID As String, Optional ByVal AccID As String = "", Optional ByVal DBType As udtDBType = udtDBType.SQL) As DataSet
        Try
            Dim colparam As New Collection
            Dim DSobj As New DataSet
            colparam.Add(CustID)
            colparam.Add(AccID)

            ' File storage has no branch body, so the empty DataSet from above is returned.
            If StorageType = udtStorageType.Database Then
                With objDB
                    If DBType = udtDBType.SQL Then
                        cnSQL = New SqlConnection
                        If .FuncOpenConnection(P_cnStr, cnSQL) Then
                            DSobj = .FuncSPRtnDS(cnSQL, "GET_SIGNATURE", colparam)
                        End If
                    ElseIf DBType = udtDBType.OLE Then
                        cnOLE = New OleDbConnection
                        If .FuncOpenConnection(P_cnStr, cnOLE) Then
                            DSobj = .FuncSPRtnDS(cnOLE, "GET_SIGNATURE", colparam)
                        End If
                    End If
                End With
            ElseIf StorageType = udtStorageType.File Then
            End If
            Return DSobj
        Catch ex As Exception
            objErr.FuncErrDesc(ex, TTErrorHandler.ErrorHandler.udtErrMsg.CustomisedErrMsg)
            If Err.Description <> "Handled" Then
                objErr.FuncWriteErrLog(Err.Number, Err.Description, ex.StackTrace)
            End If
            Err.Raise(Err.Number)
        Finally
            ' Any DBType other than SQL closes the OLE DB connection.
            ' File storage opens none, so a connection already let go by an earlier call is skipped.
            If DBType = udtDBType.SQL Then
                If Not cnSQL Is Nothing Then cnSQL.Close()
                cnSQL = Nothing
            Else
                If Not cnOLE Is Nothing Then cnOLE.Close()
                cnOLE = Nothing
            End If
        End Try
    End Function

End Class

End Namespace
