' Checks how the error framework turns exceptions into text and log entries. An ErrorHandler takes
' a caught exception and fills its message and severity type, choosing between its own customised
' wording and the exception's message. It writes an XML error log only after logging is switched
' on. TTException maps an error code to message text, or falls back to the caller's text. Each
' fact raises a real exception, either by integer division by zero or by throwing one, so the
' handler works on a genuine caught object.
Imports RALVOTRO.FRW.TTErrorHandler

Public Class ErrorTests
    <Fact>
    Public Sub ErrorTextIsCustomisedByErrorNumberOrLeftAsTheExceptionsMessage()
        Dim objErr As New ErrorHandler
        Dim intZero As Integer = 0
        Try
            ' The integer operator \ with a zero divisor raises a DivideByZeroException, so the
            ' Catch block always runs.
            intZero = 1 \ intZero
        Catch ex As Exception
            ' Passing DefaultErrMsg explicitly keeps the exception's own wording instead of the
            ' customised text.
            objErr.FuncErrDesc(ex, ErrorHandler.udtErrMsg.DefaultErrMsg)
            Assert.Equal(ex.Message, objErr.strErrMsg)
            ' With no option passed, the division error is given customised text and the type
            ' Critical.
            objErr.FuncErrDesc(ex)
            Assert.Equal("A division by zero was attempted.", objErr.strErrMsg)
            Assert.Equal("Critical", objErr.strErrType)
            ' The option set on the handler wins over the one passed in.
            objErr.PropErrMsgOption = ErrorHandler.udtErrMsg.DefaultErrMsg
            objErr.FuncErrDesc(ex)
            Assert.Equal(ex.Message, objErr.strErrMsg)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorNumberWithoutCustomTextKeepsTheExceptionsMessage()
        Dim objErr As New ErrorHandler
        Dim intZero As Integer = 0
        Try
            intZero = 1 \ intZero
        Catch ex As Exception
            ' This call leaves the handler holding customised text and a type, which the next
            ' Catch checks are not carried over.
            objErr.FuncErrDesc(ex)
        End Try
        ' The text and type of the earlier, customised error are not kept.
        Try
            Throw New FileNotFoundException("Statement file is missing.")
        Catch ex As Exception
            ' A missing file is error 53, which has no customised text.
            Assert.Equal(53, Err.Number)
            objErr.FuncErrDesc(ex)
            Assert.Equal("Statement file is missing.", objErr.strErrMsg)
            Assert.Equal("", objErr.strErrType)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorLogIsCreatedThenAppendedOnlyWhenLoggingIsOn()
        Dim objErr As New ErrorHandler
        ' A GUID folder name without hyphens gives each run its own log path, so an earlier run's
        ' log can't be found.
        objErr.PropAppPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        objErr.PropAppName = "Teller"
        objErr.PropUserName = "u1"
        Dim strLog As String = objErr.PropAppPath & "\TTErrors.xml"
        ' Logging is off on a new handler, so this call must leave no file.
        objErr.FuncWriteErrLog(11, "Division by zero", "at Post")
        Assert.False(File.Exists(strLog))

        objErr.PropLogErrOpt = True
        objErr.FuncWriteErrLog(11, "Division by zero", "at Post")
        objErr.FuncWriteErrLog(13, "Type mismatch", "at Save")
        Dim xmlLog As New Xml.XmlDocument
        xmlLog.Load(strLog)
        ' The file is deleted before the asserts so that a failing assert does not leave it in the
        ' temp folder.
        File.Delete(strLog)
        ' Each logged error becomes one child of ErrorLog, numbered from 1 as ErrorMsg1,
        ' ErrorMsg2.
        Assert.Equal(2, xmlLog.DocumentElement.ChildNodes.Count)
        Assert.Equal("11", xmlLog.SelectSingleNode("/ErrorLog/ErrorMsg1/ErrNumber").InnerText)
        Assert.Equal("u1", xmlLog.SelectSingleNode("/ErrorLog/ErrorMsg1/UserName").InnerText)
        Assert.Equal("Type mismatch", xmlLog.SelectSingleNode("/ErrorLog/ErrorMsg2/ErrDescription").InnerText)
        Assert.Equal("Teller", xmlLog.SelectSingleNode("/ErrorLog/ErrorMsg2/AppName").InnerText)
    End Sub

    <Fact>
    Public Sub ErrorCodeGivesItsMessageOrTheCallersText()
        ' Code 1003 has its own en-US text. The unknown code 9999 falls back to the caller's text.
        ' A passed exception's message wins over both.
        Assert.Equal("Customer not found.", TTException.GetErrMsg(1003, "No customer", "en-US"))
        Assert.Equal("No customer", TTException.GetErrMsg(9999, "No customer", "en-US"))
        Assert.Equal("Account closed", TTException.GetErrMsg(1003, "No customer", "en-US", New Exception("Account closed")))
    End Sub
End Class
