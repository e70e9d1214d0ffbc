' Each test first writes its own rows straight into PostgreSQL through Exec and then calls a
' framework look-up that reads them back through its configured connection. Exec opens and closes
' a fresh Npgsql connection on every call, so the rows are committed before the look-up runs.
' NewKey gives each test keys that no other test or earlier run uses. No rows are deleted
' afterwards, so the assertions rely only on those unique keys and never on table counts.
Imports RALVOTRO.FRW.TTSeqCreator

''' <summary>
''' Runs the look-ups on the local PostgreSQL database (DBType 1 in App.config). Each test inserts
''' the rows it needs under keys of its own.
''' </summary>
Public Class DataTests
    Private Shared Sub Exec(ByVal strSQL As String, ByVal ParamArray values() As Object)
        Using cn As New NpgsqlConnection("Host=localhost;Database=ralvotro;Username=ralvotro;Password=ralvotro")
            cn.Open()
            Using cmd As New NpgsqlCommand(strSQL, cn)
                For Each value As Object In values
                    ' Parameters are named p1, p2 and so on in the order the values are passed,
                    ' which binds them to @p1, @p2 in the SQL. A key used several times in one
                    ' statement, such as @p1, is passed only once.
                    cmd.Parameters.AddWithValue("p" & (cmd.Parameters.Count + 1), value)
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function NewKey() As String
        ' The "N" format gives 32 hex digits with no hyphens, a new value on every call.
        Return Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub CurrencyIDsOfAUniqueIDAreListed()
        Dim strUnq As String = NewKey()
        ' The test expects the flag "-1" and the three currency IDs joined with commas in the
        ' order they were inserted.
        Exec("INSERT INTO CyUnq (UnqID, CyID) VALUES (@p1, 'USD'), (@p1, 'EUR'), (@p1, 'INR')", strUnq)
        Dim strRtn() As String = New RALVOTRO.FRW.TTDenomination.clsDenomination().FnGetCyID(strUnq)
        Assert.Equal("-1", strRtn(0))
        Assert.Equal("USD,EUR,INR", strRtn(1))
        ' A key with no rows is expected to give the flag "0" and no list.
        strRtn = New RALVOTRO.FRW.TTDenomination.clsDenomination().FnGetCyID(NewKey())
        Assert.Equal("0", strRtn(0))
        Assert.Null(strRtn(1))
    End Sub

    <Fact>
    Public Sub DraftsOfAScreenBetweenTwoTimesAreListed()
        Dim strScreen As String = NewKey()
        ' The rows sit just before, exactly on and just after both bounds, and one extra row
        ' belongs to another screen, so the test checks the bounds and the screen filter together.
        Exec("INSERT INTO Draft (ScreenId, DraftTime, DraftData) VALUES (@p1, '2026-12-01 09:59', 'early'), " &
             "(@p1, '2026-12-01 10:00', 'first'), (@p1, '2026-12-01 11:00', 'last'), (@p1, '2026-12-01 11:01', 'late'), " &
             "(@p2, '2026-12-01 10:30', 'other screen')", strScreen, NewKey())
        Dim ds As DataSet = New RALVOTRO.FRW.TTDraft.DAL_Draft().FnGetDraftByDate(strScreen, "2026-12-01 10:00", "2026-12-01 11:00")
        ' Both bounds are inclusive: the 10:00 and 11:00 rows are kept, while 09:59, 11:01 and the
        ' other screen's row are left out.
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Assert.Equal("first", CStr(ds.Tables(0).Rows(0)("DraftData")))
        Assert.Equal("last", CStr(ds.Tables(0).Rows(1)("DraftData")))
    End Sub

    <Fact>
    Public Sub RecordKeyAndItsHistoryAreFound()
        Dim strPK As String = NewKey()
        Exec("INSERT INTO RecordKey (ScrID, TblName, MainVal, PK_ID) VALUES ('CUST', 'Customer', @p1, @p1)", strPK)
        Exec("INSERT INTO History (PK_ID, ChangedBy, Detail) VALUES (@p1, 'u1', 'created'), (@p1, 'u2', 'renamed')", strPK)
        Dim objHist As New RALVOTRO.FRW.TTHistory.TTHistory
        Dim ds As DataSet = objHist.FnGetPKID("CUST", "Customer", strPK)
        Assert.Equal(strPK, CStr(ds.Tables(0).Rows(0)("PK_ID")))
        ' The same screen and key under a different table name find no row.
        Assert.Equal(0, objHist.FnGetPKID("CUST", "Account", strPK).Tables(0).Rows.Count)

        Dim strHist() As String = objHist.FnGetHistory(strPK)
        Assert.Equal("-1", strHist(0))
        ' FnGetHistory returns a flag and an XML string, and FnXMLToDS turns that XML back into a
        ' table for checking.
        Dim dsHist As DataSet = New RALVOTRO.FRW.TTDeveloper.StrManip().FnXMLToDS(strHist(1))
        Assert.Equal(2, dsHist.Tables(0).Rows.Count)
        Assert.Equal("renamed", CStr(dsHist.Tables(0).Rows(1)("Detail")))
        ' A key without history still returns its (empty) table.
        Assert.Equal("-1", objHist.FnGetHistory(NewKey())(0))
    End Sub

    ''' <summary>
    ''' The sequence row always gets the prefix REF and the suffix /26. Passing DBNull.Value for
    ''' objMax stores no maximum.
    ''' </summary>
    Private Shared Function AddSequence(ByVal intStart As Integer, ByVal intCurrent As Integer, ByVal intIncr As Integer, ByVal objMax As Object) As String
        Dim strPurpose As String = NewKey()
        Exec("INSERT INTO SeqInit (Purpose, StartVal, currentVal, prefix, sufix, IncrBy, MaxVal) VALUES (@p1, @p2, @p3, 'REF', '/26', @p4, @p5)",
             strPurpose, intStart, intCurrent, intIncr, objMax)
        Return strPurpose
    End Function

    <Fact>
    Public Sub CurrentReferenceNumberIsRead()
        Dim strPurpose As String = AddSequence(1, 41, 1, DBNull.Value)
        Dim objSeq As New clsDAL_SeqCreator
        objSeq.FuncInitComp()
        ' The stored prefix, the current value 41 and the suffix give REF41/26. A caller's prefix
        ' and suffix replace the stored ones, which gives P-41-S.
        Assert.Equal("REF41/26", CStr(objSeq.GetCurrentValue(strPurpose)("Value")))
        Assert.Equal("P-41-S", CStr(objSeq.GetCurrentValue(strPurpose, "P-", "-S")("Value")))
        Assert.Equal(0, objSeq.GetCurrentValue(NewKey()).Count)
    End Sub

    <Fact>
    Public Sub NextReferenceNumberFollowsStartStepAndMaximum()
        Dim objSeq As New clsDAL_SeqCreator
        objSeq.FuncInitComp()
        ' Not started yet: the start value itself.
        Dim colNext As Collection = objSeq.GetNextValue(AddSequence(100, 0, 5, 1000))
        ' A current value of 0 means the sequence has not started, so the start value 100 comes
        ' back rather than 0+5.
        Assert.Equal("REF100/26", CStr(colNext("Value")))
        Assert.Equal(100, CInt(colNext("ClientVal")))
        ' Started: the current value plus the step, up to and including the maximum.
        colNext = objSeq.GetNextValue(AddSequence(1, 98, 2, 100))
        ' 98+2 = 100 equals the maximum and is still allowed.
        Assert.Equal("REF100/26", CStr(colNext("Value")))
        Assert.Equal("", CStr(colNext("ErrMsg")))
        colNext = objSeq.GetNextValue(AddSequence(1, 99, 2, 100))
        ' 99+2 = 101 exceeds the maximum of 100, so the value is empty and ErrMsg is set.
        Assert.Equal("", CStr(colNext("Value")))
        Assert.Equal("Maximum Value Exceeded", CStr(colNext("ErrMsg")))
        ' No maximum.
        colNext = objSeq.GetNextValue(AddSequence(1, 99999, 2, DBNull.Value))
        ' 99999+2 = 100001, and no maximum limits it.
        Assert.Equal(100001, CInt(colNext("ClientVal")))
        ' The caller's prefix and suffix.
        colNext = objSeq.GetNextValue(AddSequence(1, 41, 2, DBNull.Value), "P-", "-S")
        ' 41+2 = 43, wrapped in the caller's prefix and suffix.
        Assert.Equal("P-43-S", CStr(colNext("Value")))
    End Sub

    <Fact>
    Public Sub SignaturesOfACustomerOrOfOneAccountAreFetched()
        Dim strCust As String = NewKey()
        Exec("INSERT INTO Signature (CustID, AccID, Remarks) VALUES (@p1, 'SB01', 'savings'), (@p1, 'CA02', 'current')", strCust)
        Dim objSign As New TTSignature.TTSignature
        ' The connection string and type come from the same configuration that the other look-ups
        ' use.
        objSign.propCnnString = New RALVOTRO.FRW.CBS_Config.CBS_Config().GetCnStr()
        objSign.propDBType = TTSignature.TTSignature.udtDBType.OLE
        objSign.propStorageType = TTSignature.TTSignature.udtStorageType.Database
        Assert.Equal(CInt(TTSignature.TTSignature.udtStorageType.Database), CInt(objSign.propStorageType))
        objSign.FuncInitComp()
        ' With the account left out, every row of the customer is returned.
        Dim ds As DataSet = objSign.getSignature(TTSignature.TTSignature.udtStorageType.Database, strCust, , TTSignature.TTSignature.udtDBType.OLE)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        ds = objSign.getSignature(TTSignature.TTSignature.udtStorageType.Database, strCust, "CA02", TTSignature.TTSignature.udtDBType.OLE)
        Assert.Equal("current", CStr(ds.Tables(0).Rows(0)("Remarks")))
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        ' File storage reads no database, however often it is asked.
        Assert.Equal(0, objSign.getSignature(TTSignature.TTSignature.udtStorageType.File, strCust).Tables.Count)
        Assert.Equal(0, objSign.getSignature(TTSignature.TTSignature.udtStorageType.File, strCust).Tables.Count)
    End Sub

    <Fact>
    Public Sub SettingsAreLoaded()
        ' Record.Exception returns Nothing only when FuncInitComp completes without throwing.
        Assert.Null(Record.Exception(Sub() Call New RALVOTRO.FRW.TTUnAuthorized.TTUnAuthorized().FuncInitComp()))
    End Sub
End Class
