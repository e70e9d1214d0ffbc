' Exercises clsXMLMessage, which splits a message of HEADER, DETAIL and ERRMSG sections into
' DataSets or arrays of Collection and builds the string back from them. Each parse overload is
' checked as a round trip: parse, rebuild with FuncSetXMLString, parse again and compare values.
' The ERRMSG section comes back as raw text and is passed through unchanged. Other facts append
' coded entries to ERRMSG and expand them into readable text from a message file. They also read
' and replace single tag values, and put field captions into a localized message.
Imports RALVOTRO.FRW.TTXMLMessage

Public Class MessageTests
    ''' <summary>
    ''' xUnit creates a new test-class instance for each fact, so this instance carries no state
    ''' from one fact to another.
    ''' </summary>
    Private ReadOnly objMsg As New clsXMLMessage

    Private Const Header As String = "<HEADER><USERID>u1</USERID><BRANCH>B01</BRANCH></HEADER>"
    Private Const Detail As String = "<DETAIL><Table><AccNo>1001</AccNo><Name>Asha</Name></Table><Table><AccNo>1002</AccNo><Name>Ben</Name></Table></DETAIL>"
    Private Const ErrMsg As String = "<ERRMSG><ERROR><ID>E100</ID></ERROR></ERRMSG>"
    ''' <summary>
    ''' The sections are joined directly, with no enclosing root element.
    ''' </summary>
    Private Const Message As String = Header & Detail & ErrMsg

    <Fact>
    Public Sub MessageWithoutErrorsParsesIntoOneDataSetAndIsBuiltBack()
        ' Without an ERRMSG section, the single-DataSet overload is enough. Each section and
        ' repeated row element becomes a table.
        Dim ds As DataSet = objMsg.FuncGetXMLString(Header & Detail)
        Assert.Equal("B01", CStr(ds.Tables("HEADER").Rows(0)("BRANCH")))
        ' A DataSet table lookup by name ignores case when only one table matches, so TABLE finds
        ' the Table rows.
        Assert.Equal("Ben", CStr(ds.Tables("TABLE").Rows(1)("Name")))
        Dim dsBack As DataSet = objMsg.FuncGetXMLString(objMsg.FuncSetXMLString(ds))
        Assert.Equal("u1", CStr(dsBack.Tables("HEADER").Rows(0)("USERID")))
        Assert.Equal(2, dsBack.Tables("TABLE").Rows.Count)
        Assert.Equal("1002", CStr(dsBack.Tables("TABLE").Rows(1)("AccNo")))
    End Sub

    <Fact>
    Public Sub MessageParsesIntoHeaderAndDetailDataSetsAndIsBuiltBack()
        Dim dsHdr As DataSet = Nothing, dsTable As DataSet = Nothing, strErr As String = Nothing
        ' This overload fills the header DataSet, the detail DataSet and the raw ERRMSG text
        ' through its ByRef arguments in a single call.
        objMsg.FuncGetXMLString(Message, dsHdr, dsTable, strErr)
        Assert.Equal("B01", CStr(dsHdr.Tables(0).Rows(0)("BRANCH")))
        Assert.Equal("Asha", CStr(dsTable.Tables("Table").Rows(0)("Name")))
        Assert.Equal(ErrMsg, strErr)
        ' The readers find the sections again only in DataSets named HEADER and DETAIL.
        Dim dsNewHdr As New DataSet("HEADER")
        ' The table name Fields survives the round trip and is read back by that name below.
        dsNewHdr.Tables.Add("Fields").Columns.Add("USERID")
        dsNewHdr.Tables(0).Rows.Add("u2")
        Dim strXML As String = objMsg.FuncSetXMLString(dsNewHdr, dsTable, strErr)
        Dim dsHdr2 As DataSet = Nothing, dsTable2 As DataSet = Nothing, strErr2 As String = Nothing
        objMsg.FuncGetXMLString(strXML, dsHdr2, dsTable2, strErr2)
        Assert.Equal("u2", CStr(dsHdr2.Tables("Fields").Rows(0)("USERID")))
        Assert.Equal("Ben", CStr(dsTable2.Tables(0).Rows(1)("Name")))
        Assert.Equal(ErrMsg, strErr2)
    End Sub

    <Fact>
    Public Sub MessageParsesIntoCollectionsWithEveryFieldOfEachRow()
        Dim colHdr() As Collection = Nothing, colTable() As Collection = Nothing, strErr As String = Nothing
        ' Each header field becomes its own Collection with Name and InnerText items. Each detail
        ' row becomes one Collection keyed by field name plus a running counter.
        objMsg.FuncGetXMLString(Message, colHdr, colTable, strErr)
        ' The two header fields, USERID and BRANCH, fill slots 0 and 1 of the array.
        Assert.Equal(2, colHdr.Length)
        Assert.Equal("BRANCH", CStr(colHdr(1)("Name")))
        Assert.Equal("B01", CStr(colHdr(1)("InnerText")))
        ' Keys count on across rows: row 1 holds AccNo1 and Name2, row 2 AccNo3 and Name4.
        Assert.Equal(2, colTable(0).Count)
        Assert.Equal("1001", CStr(colTable(0)("AccNo1")))
        Assert.Equal("Asha", CStr(colTable(0)("Name2")))
        Assert.Equal("Ben", CStr(colTable(1)("Name4")))
        ' The detail array has at least one slot beyond its two rows, and that slot stays Nothing.
        Assert.Null(colTable(2))
        Assert.Equal(ErrMsg, strErr)

        Dim dsHdr As DataSet = Nothing
        ' In the mixed overload, the header comes back as a DataSet and the detail as Collections.
        ' The keys still run on across rows, so row 2 holds AccNo3.
        objMsg.FuncGetXMLString(Message, dsHdr, colTable, strErr)
        Assert.Equal("u1", CStr(dsHdr.Tables(0).Rows(0)("USERID")))
        Assert.Equal(2, colTable(1).Count)
        Assert.Equal("1002", CStr(colTable(1)("AccNo3")))
    End Sub

    <Fact>
    Public Sub MessageParsesIntoHeaderCollectionsAndTypedDetailAndIsBuiltBack()
        Dim dsSchema As New DataSet("DETAIL")
        dsSchema.Tables.Add("Table").Columns.Add("AccNo", GetType(Integer))
        dsSchema.Tables(0).Columns.Add("Name")
        Dim colHdr() As Collection = Nothing, dsTable As DataSet = Nothing, strErr As String = Nothing
        ' The schema from a DETAIL DataSet that declares AccNo as Integer makes the parser type
        ' that column, instead of reading it as text.
        objMsg.FuncGetXMLString(Message, colHdr, dsTable, strErr, dsSchema.GetXmlSchema())
        Assert.Equal("u1", CStr(colHdr(0)("InnerText")))
        Assert.Equal(1002, CInt(dsTable.Tables("Table").Rows(1)("AccNo")))

        ' Rebuilding from header Collections reproduces the original header text exactly, as the
        ' StartsWith check shows.
        Dim strXML As String = objMsg.FuncSetXMLString(colHdr, dsTable, strErr)
        Assert.StartsWith(Header & "<DETAIL>", strXML)
        ' The same ByRef arrays and DataSet are passed again, and this call replaces their
        ' contents.
        objMsg.FuncGetXMLString(strXML, colHdr, dsTable, strErr)
        Assert.Equal("B01", CStr(colHdr(1)("InnerText")))
        Assert.Equal("Asha", CStr(dsTable.Tables(0).Rows(0)("Name")))
    End Sub

    <Fact>
    Public Sub AppendedMessagesAreGroupedByTypeAndSpelledOutFromTheMessageFile()
        ' Appending to an empty ERRMSG opens an ERROR group holding ID, CTRLID and MSGVALUE, in
        ' that order.
        Dim strErr As String = objMsg.FuncAppendMessage("<ERRMSG/>", "E100", "ERROR", "0", "txtAmount")
        Assert.Equal("<ERRMSG><ERROR><ID>E100</ID><CTRLID>txtAmount</CTRLID><MSGVALUE>0</MSGVALUE></ERROR></ERRMSG>", strErr)
        ' A second ERROR entry joins the existing ERROR group, and a new type opens its own group.
        ' An omitted control id or value is written as an empty element.
        strErr = objMsg.FuncAppendMessage(strErr, "E101", "ERROR")
        strErr = objMsg.FuncAppendMessage(strErr, "W200", "WARNING")
        Assert.Equal("<ERRMSG><ERROR><ID>E100</ID><CTRLID>txtAmount</CTRLID><MSGVALUE>0</MSGVALUE>" &
                     "<ID>E101</ID><CTRLID /><MSGVALUE /></ERROR><WARNING><ID>W200</ID><CTRLID /><MSGVALUE /></WARNING></ERRMSG>", strErr)
        ' Input that is only whitespace gives Nothing instead of a new ERRMSG.
        Assert.Null(objMsg.FuncAppendMessage(" ", "E100", "ERROR"))

        Dim strFile As String = Path.GetTempFileName()
        File.WriteAllText(strFile, "<MESSAGES><E100><TEXT>Amount is required.</TEXT></E100>" &
                          "<E101><TEXT>Date is required.</TEXT></E101><W200><TEXT>Rate is old.</TEXT></W200></MESSAGES>")
        ' The messages must sit under an XMLMSG root. Each ID's TEXT is looked up under that ID's
        ' element in the file and listed, indented with a dash, under its type heading, and every
        ' line ends with vbNewLine.
        Assert.Equal("ERROR" & vbNewLine & "    - Amount is required." & vbNewLine & "    - Date is required." & vbNewLine &
                     "WARNING" & vbNewLine & "    - Rate is old." & vbNewLine,
                     objMsg.FuncGenMessage("<XMLMSG>" & strErr & "</XMLMSG>", strFile))
        File.Delete(strFile)
    End Sub

    <Fact>
    Public Sub TagValuesAreReadAndWritten()
        ' These Shared helpers work on plain strings. SetTagValue changes only the inner text of
        ' the named element.
        Dim strXML As String = clsXMLMessage.SetTagValue(Header, "BRANCH", "B02")
        Assert.Equal("<HEADER><USERID>u1</USERID><BRANCH>B02</BRANCH></HEADER>", strXML)
        Assert.Equal("B02", clsXMLMessage.GetTagValue(strXML, "BRANCH"))
        ' A tag that isn't present reads as an empty string, not Nothing.
        Assert.Equal("", clsXMLMessage.GetTagValue(strXML, "TELLER"))
    End Sub

    <Fact>
    Public Sub MessageGetsTheCaptionsOfItsFields()
        Dim strCaptions As String = "<DETAIL><Table><PageCtlName>FromDate</PageCtlName><PageCtlCaption>From Date</PageCtlCaption></Table>" &
            "<Table><PageCtlName>ToDate</PageCtlName><PageCtlCaption>To Date</PageCtlCaption></Table></DETAIL>"
        ' The names in the pipe-separated list are swapped, in order, for the PageCtlCaption whose
        ' PageCtlName matches, inside the localized text for code 1002.
        Assert.Equal("From Date must be earlier than To Date.", objMsg.FnGetMsg("1002", "en-US", "FromDate|ToDate", "Table", strCaptions))
        ' The French text for the same code, given the names in the other order, puts To Date
        ' first.
        Assert.Equal("To Date doit précéder From Date.", objMsg.FnGetMsg("1002", "fr-FR", "ToDate|FromDate", "Table", strCaptions))
        ' Without names or caption XML, the result keeps the pipe separators with empty places
        ' around the message text.
        Assert.Equal("|must be earlier than|.", objMsg.FnGetMsg("1002", "en-US"))
    End Sub
End Class
