' Reads a named sequence counter from the database through the stored procedure
' SeqInit_GetCurrentValue and formats it as a string with a prefix and a suffix. FuncInitComp must
' run first, because it loads the database type and connection string and creates the DataAccess
' helper that every other method uses. Each retrieval method passes the purpose and location as
' parameters, opens a SQL Server or OLE DB connection depending on the configured type, and reads
' only the first returned row. The methods return keyed Collections that callers read by key
' ("Value", "Changed", "ClientVal", "ErrMsg"). The connection is closed in each method's Finally
' block.
Imports System.Data.OleDb
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Data.SqlClient
Namespace TTSeqCreator
Public Class clsDAL_SeqCreator
    ''' <summary>
    ''' Supplies the database type and connection string that FuncInitComp copies into P_strType and
    ''' P_cnStr.
    ''' </summary>
    Dim objDBsys As CBS_Config.CBS_Config = New CBS_Config.CBS_Config
    ''' <summary>
    ''' P_strType chooses the SQL or OLE branch in every method, including the Finally blocks that
    ''' close the connection.
    ''' </summary>
    Dim P_strType, P_cnStr As String
    Dim cnSQL As SqlConnection
    Dim cnOLE As OleDbConnection
    Dim objErr As TTErrorHandler.ErrorHandler
    Dim objDB As DataAccess
    Dim drSqlRead As SqlDataReader
    Dim droleRead As OleDbDataReader
    Dim DSobj As DataSet
    Dim colResult() As Collection
    Dim colDisplay As Collection = New collection
    Dim lngRows, lngCols As Integer
    Dim lngLoop As Long
    Dim colparam As collection
    Dim IntMax As Integer
    Dim strPrefix As String
    Dim strSufix As String

    ''' <summary>
    ''' Copies the configured type into the DataAccess helper so that it handles the connections
    ''' passed to it by the matching provider. Any configuration error is rethrown unchanged.
    ''' </summary>
    Public Function FuncInitComp()
        Try
            P_strType = objDBsys.GetDBType
            P_cnStr = objDBsys.GetCnStr
            objDB = New DataAccess
            objDB.propDBType = CType(P_strType, DataAccess.UdtDataAccessType)
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "PROCEDURE: RETRIEVAL"
    Public Function GetCurrentValue(ByVal strPurpose As String, Optional ByVal StrLocation As String = "") As collection
        Dim colCurVal As collection = New collection
        Try
            ' The connection, parameter list and dataset are class fields, so each call replaces
            ' what the previous call left in them.
            colparam = New collection
            colparam.Add(strPurpose)
            colparam.Add(StrLocation)
            ' Create connection 
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                cnSQL = New SqlConnection
                If objDB.FuncOpenConnection(P_cnStr, cnSQL) = True Then    'Connection with SQL is successful
                    ' The procedure gets two positional parameters: the purpose and the location,
                    ' which is "" when the caller omits it.
                    DSobj = objDB.FuncSPRtnDS(cnSQL, "SeqInit_GetCurrentValue", colparam)
                    ' If no row comes back, or the connection does not open, the collection stays
                    ' empty and has no "Value" key.
                    If DSobj.Tables(0).Rows.Count > 0 Then
                        ' Joins the row's own prefix, current value and suffix into one display
                        ' string. For example, prefix "INV-", currentVal 42 and sufix "/A" give
                        ' "INV-42/A".
                        colCurVal.Add(DSobj.Tables(0).Rows(0).Item("prefix") & DSobj.Tables(0).Rows(0).Item("currentVal") & DSobj.Tables(0).Rows(0).Item("sufix"), "Value")
                        ' "Changed" is always added as an empty string next to "Value", so callers
                        ' can rely on both keys when a row exists.
                        colCurVal.Add("", "Changed")
                    End If
                End If
            ElseIf P_strType = DataAccess.UdtDataAccessType.OLE Then
                cnOLE = New OleDbConnection
                If objDB.FuncOpenConnection(P_cnStr, cnOLE) = True Then    'Connection with OLEDB is successful
                    DSobj = objDB.FuncSPRtnDS(cnOLE, "SeqInit_GetCurrentValue", colparam)
                    If DSobj.Tables(0).Rows.Count > 0 Then
                        colCurVal.Add(DSobj.Tables(0).Rows(0).Item("prefix") & DSobj.Tables(0).Rows(0).Item("currentVal") & DSobj.Tables(0).Rows(0).Item("sufix"), "Value")
                        colCurVal.Add("", "Changed")
                    End If
                End If
            End If
            ' The result is returned before Finally runs. The connection is then closed whether or
            ' not the read succeeded.
            GetCurrentValue = colCurVal
        Catch ex As Exception
            Throw
        Finally
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                cnSQL.Close()
                drSqlRead = Nothing
            Else
                cnOLE.Close()
                droleRead = Nothing
            End If
            colResult = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Works like the first GetCurrentValue, but takes the prefix and suffix from the caller and
    ''' ignores the ones stored in the row.
    ''' </summary>
    Public Function GetCurrentValue(ByVal strPurpose As String, ByVal strPrefixVal As String, ByVal strsuffixVal As String, Optional ByVal StrLocation As String = "") As collection
        Dim colCurVal As collection = New collection
        Try
            colparam = New collection
            colparam.Add(strPurpose)
            colparam.Add(StrLocation)

            ' Create connection 
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                cnSQL = New SqlConnection
                If objDB.FuncOpenConnection(P_cnStr, cnSQL) = True Then    'Connection with SQL is successful
                    DSobj = objDB.FuncSPRtnDS(cnSQL, "SeqInit_GetCurrentValue", colparam)
                    If DSobj.Tables(0).Rows.Count > 0 Then
                        ' Only the currentVal column comes from the database. For example,
                        ' arguments "PO" and "" with currentVal 7 give "PO7".
                        colCurVal.Add(strPrefixVal & DSobj.Tables(0).Rows(0).Item("currentVal") & strsuffixVal, "Value")
                        colCurVal.Add("", "Changed")
                    End If
                End If
            ElseIf P_strType = DataAccess.UdtDataAccessType.OLE Then
                cnOLE = New OleDbConnection
                If objDB.FuncOpenConnection(P_cnStr, cnOLE) = True Then    'Connection with OLEDB is successful
                    DSobj = objDB.FuncSPRtnDS(cnOLE, "SeqInit_GetCurrentValue", colparam)
                    If DSobj.Tables(0).Rows.Count > 0 Then
                        colCurVal.Add(strPrefixVal & DSobj.Tables(0).Rows(0).Item("currentVal") & strsuffixVal, "Value")
                        colCurVal.Add("", "Changed")
                    End If
                End If
            End If
            GetCurrentValue = colCurVal
        Catch ex As Exception
            Throw
        Finally
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                cnSQL.Close()
                drSqlRead = Nothing
            Else
                cnOLE.Close()
                droleRead = Nothing
            End If
            colResult = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Works out the next sequence number from the first row without writing it back. It returns
    ''' "Value", "ClientVal" and "ErrMsg", or only "Value" and "ErrMsg" when the limit is passed.
    ''' </summary>
    Public Function GetNextValue(ByRef strPurpose As String, Optional ByVal StrLocation As String = "") As collection
        Dim colNextVal As collection = New collection
        Dim CurrentVal As Integer
        Randomize()
        Try
            ' This local hides the class field of the same name, so every call starts with an
            ' empty list of column values.
            Dim colDisplay As Collection = New Collection
            colparam = New collection
            colparam.Add(strPurpose)
            colparam.Add(StrLocation)
            ' Create connection 
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                cnSQL = New SqlConnection
                If objDB.FuncOpenConnection(P_cnStr, cnSQL) = True Then    'Connection with SQL is successful
                    DSobj = objDB.FuncSPRtnDS(cnSQL, "SeqInit_GetCurrentValue", colparam)
                    If DSobj.Tables(0).Rows.Count > 0 Then
                        ' Copies every column of the first row in result order. Collection indexes
                        ' start at 1, so Item(n) below is the nth column.
                        For lngCols = 0 To DSobj.Tables(0).Columns.Count - 1
                            colDisplay.Add(DSobj.Tables(0).Rows(0).Item(lngCols))
                        Next lngCols
                    End If
                End If
            ElseIf P_strType = DataAccess.UdtDataAccessType.OLE Then
                cnOLE = New OleDbConnection
                If objDB.FuncOpenConnection(P_cnStr, cnOLE) = True Then    'Connection with OLEDB is successful
                    DSobj = objDB.FuncSPRtnDS(cnOLE, "SeqInit_GetCurrentValue", colparam)
                    If DSobj.Tables(0).Rows.Count > 0 Then
                        For lngCols = 0 To DSobj.Tables(0).Columns.Count - 1
                            colDisplay.Add(DSobj.Tables(0).Rows(0).Item(lngCols))
                        Next lngCols
                    End If
                End If
            End If
            'Check if there is a need to initialize
            If CDbl(colDisplay.Item(3)) = 0 Then
                ' A zero in column 3 means the sequence has not started, so the start value in
                ' column 2 is used as is. For example, 0 and 1 give 1.
                CurrentVal = colDisplay.Item(2)
            Else
                ' Otherwise the next number is column 3 plus the step in column 6. For example, 10
                ' + 1 gives 11.
                CurrentVal = colDisplay.Item(3) + colDisplay.Item(6)
            End If
            'Get the maximum value
            If IsDBNull(colDisplay.Item(7)) Then
                ' A null maximum becomes 0, and 0 is treated below as no upper limit.
                IntMax = 0
            Else
                IntMax = CInt(colDisplay.Item(7))
            End If
            'Check if the 4th and/or 5th index is not nothing
            If IsDBNull(colDisplay.Item(4)) Then
                ' Null prefix or suffix columns become empty strings so that the concatenation
                ' below does not fail on DBNull.
                strPrefix = ""
            Else
                strPrefix = colDisplay.Item(4)
            End If
            If IsDBNull(colDisplay.Item(5)) Then
                strSufix = ""
            Else
                strSufix = colDisplay.Item(5)
            End If

            ' Within the limit, the formatted string and the raw number are both returned. For
            ' example, 11 with maximum 20 gives "Value" = prefix & "11" & suffix and "ClientVal" =
            ' 11.
            If CurrentVal <= IntMax Then
                colNextVal.Add(strPrefix & CurrentVal & strSufix, "Value")
                colNextVal.Add(CurrentVal, "ClientVal")
                colNextVal.Add("", "ErrMsg")
            Else
                ' A maximum of 0 means unlimited, so any number is accepted. For example, 11 with
                ' a null maximum still returns 11.
                If IntMax = 0 Then
                    colNextVal.Add(strPrefix & CurrentVal & strSufix, "Value")
                    colNextVal.Add(CurrentVal, "ClientVal")
                    colNextVal.Add("", "ErrMsg")
                Else
                    ' This branch is reached only when the maximum is non-zero and lower than the
                    ' number. For example, 11 with maximum 10 returns an empty "Value" and the
                    ' message, and adds no "ClientVal" key.
                    If CurrentVal > IntMax Then
                        colNextVal.Add("", "Value")
                        colNextVal.Add("Maximum Value Exceeded", "ErrMsg")
                    Else
                        colNextVal.Add(strPrefix & colDisplay.Item(0).Item("currentval") & strSufix, "Value")
                        colNextVal.Add(CurrentVal, "ClientVal")
                        colNextVal.Add("", "ErrMsg")
                    End If
                End If
            End If
            ' If no row was read, colDisplay is empty and the Item(3) read above raises an
            ' exception, which the Catch block rethrows.
            GetNextValue = colNextVal
        Catch ex As Exception
            Throw
        Finally
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                cnSQL.Close()
                drSqlRead = Nothing
            Else
                cnOLE.Close()
                droleRead = Nothing
            End If
            colResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same calculation as the first GetNextValue, but it formats with the caller's prefix and
    ''' suffix instead of columns 4 and 5, which are not read here.
    ''' </summary>
    Public Function GetNextValue(ByRef strPurpose As String, ByVal strPrefixVal As String, ByVal strsuffixVal As String, Optional ByVal StrLocation As String = "") As collection
        Dim colNextVal As collection = New collection
        Dim CurrentVal As Integer
        Randomize()
        Try
            Dim colDisplay As Collection = New Collection
            colparam = New collection
            colparam.Add(strPurpose)
            colparam.Add(StrLocation)
            ' Create connection 
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                cnSQL = New SqlConnection
                If objDB.FuncOpenConnection(P_cnStr, cnSQL) = True Then    'Connection with SQL is successful
                    DSobj = objDB.FuncSPRtnDS(cnSQL, "SeqInit_GetCurrentValue", colparam)
                    If DSobj.Tables(0).Rows.Count > 0 Then
                        For lngCols = 0 To DSobj.Tables(0).Columns.Count - 1
                            colDisplay.Add(DSobj.Tables(0).Rows(0).Item(lngCols))
                        Next lngCols
                    End If
                End If
            ElseIf P_strType = DataAccess.UdtDataAccessType.OLE Then
                cnOLE = New OleDbConnection
                If objDB.FuncOpenConnection(P_cnStr, cnOLE) = True Then    'Connection with OLEDB is successful
                    DSobj = objDB.FuncSPRtnDS(cnOLE, "SeqInit_GetCurrentValue", colparam)
                    If DSobj.Tables(0).Rows.Count > 0 Then
                        For lngCols = 0 To DSobj.Tables(0).Columns.Count - 1
                            colDisplay.Add(DSobj.Tables(0).Rows(0).Item(lngCols))
                        Next lngCols
                    End If
                End If
            End If
            'Check if there is a need to initialize
            If CDbl(colDisplay.Item(3)) = 0 Then
                CurrentVal = colDisplay.Item(2)
            Else
                CurrentVal = colDisplay.Item(3) + colDisplay.Item(6)
            End If
            'Get the maximum value
            If IsDBNull(colDisplay.Item(7)) Then
                IntMax = 0
            Else
                IntMax = CInt(colDisplay.Item(7))
            End If

            ' The limit rules match the first overload. A maximum of 0 or null means unlimited,
            ' and a number above a non-zero maximum yields "Maximum Value Exceeded".
            If CurrentVal <= IntMax Then
                colNextVal.Add(strPrefixVal & CurrentVal & strsuffixVal, "Value")
                colNextVal.Add(CurrentVal, "ClientVal")
                colNextVal.Add("", "ErrMsg")
            Else
                If IntMax = 0 Then
                    colNextVal.Add(strPrefixVal & CurrentVal & strsuffixVal, "Value")
                    colNextVal.Add(CurrentVal, "ClientVal")
                    colNextVal.Add("", "ErrMsg")
                Else
                    If CurrentVal > IntMax Then
                        ' When the limit is exceeded, "ClientVal" is left out, so callers must
                        ' check "ErrMsg" before reading it.
                        colNextVal.Add("", "Value")
                        colNextVal.Add("Maximum Value Exceeded", "ErrMsg")
                    Else
                        colNextVal.Add(strPrefixVal & colDisplay.Item(0).Item("currentval") & strsuffixVal, "Value")
                        colNextVal.Add(CurrentVal, "ClientVal")
                        colNextVal.Add("", "ErrMsg")
                    End If
                End If
            End If
            GetNextValue = colNextVal
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection that matches the configured type. The reader fields and
            ' colResult are cleared as well, though these methods never fill them.
            If P_strType = DataAccess.UdtDataAccessType.SQL Then
                cnSQL.Close()
                drSqlRead = Nothing
            Else
                cnOLE.Close()
                droleRead = Nothing
            End If
            colResult = Nothing
        End Try
    End Function
#End Region

End Class

End Namespace
