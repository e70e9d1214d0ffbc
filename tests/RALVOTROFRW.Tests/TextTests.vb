' Tests StrManip's string helpers: a bit-rotation cipher, decimal and binary conversion, spelling
' numbers in words, and DataSet and XML conversions. It also covers reading XML into a Collection,
' culture-aware resource lookup and Encoder's escaping of XML names. NewDetail builds the typed
' two-row DETAIL DataSet used by the XML facts.
Imports RALVOTRO.FRW.TTDeveloper

Public Class TextTests
    Private ReadOnly objDev As New StrManip

    <Fact>
    Public Sub EncryptThenDecryptGivesTheLowerCaseText()
        ' The round trip returns the text in lower case, so the original casing can't be
        ' recovered.
        Dim strEnc As String = objDev.Encrypt("Secret42")
        Assert.NotEqual("secret42", strEnc)
        Assert.Equal("secret42", objDev.Decrypt(strEnc))
        ' "a" is 1100001, shifted left to 1000011, which is "C".
        Assert.Equal("C", objDev.Encrypt("a"))
    End Sub

    <Fact>
    Public Sub BinaryHelpersConvertAndRotate()
        ' No leading zeros are produced: 97 gives seven digits, and 0 gives a single 0.
        Assert.Equal("1100001", objDev.DecToBinary(97))
        Assert.Equal("0", objDev.DecToBinary(0))
        Assert.Equal(97, objDev.BinaryToDec("1100001"))
        ' LShift moves the first bit to the end and RShift moves it back: 1100001 becomes 1000011
        ' and back again.
        Assert.Equal("1000011", objDev.LShift("1100001"))
        Assert.Equal("1100001", objDev.RShift("1000011"))
    End Sub

    <Theory>
    <InlineData("0", "")>
    <InlineData("7", " Seven")>
    <InlineData("10", " Ten")>
    <InlineData("15", " Fifteen")>
    <InlineData("42", " Forty Two")>
    <InlineData("100", " One Hundred")>
    <InlineData("215", " Two Hundred and Fifteen")>
    <InlineData("110", " One Hundred and Ten")>
    Public Sub SpellsNumbersOfUpToThreeDigits(ByVal strNum As String, ByVal strWords As String)
        ' Each word carries a leading space, and zero gives an empty string. "and" joins the
        ' hundreds to a non-zero remainder, so 215 gives Two Hundred and Fifteen, while 100 gives
        ' One Hundred alone.
        Assert.Equal(strWords, objDev.spell(strNum))
    End Sub

    Private Shared Function NewDetail() As DataSet
        Dim ds As New DataSet("DETAIL")
        Dim dt As DataTable = ds.Tables.Add("Table")
        ' AccNo is typed Integer so that the schema round trip can show a typed read, unlike the
        ' plain read.
        dt.Columns.Add("AccNo", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Rows.Add(1001, "Asha")
        dt.Rows.Add(1002, "Ben")
        Return ds
    End Function

    <Fact>
    Public Sub DataSetGoesToXmlAndBack()
        Dim ds As DataSet = NewDetail()
        Dim dsBack As DataSet = objDev.FnXMLToDS(objDev.FnDSToXML(ds))
        Assert.Equal("Ben", CStr(dsBack.Tables("Table").Rows(1)("Name")))
        ' Without a schema every column is read as text; with one, as its declared type.
        Assert.Equal(GetType(String), dsBack.Tables(0).Columns("AccNo").DataType)
        dsBack = objDev.FnXMLToDS(objDev.FnDSToXML(ds), ds.GetXmlSchema())
        Assert.Equal(1002, CInt(dsBack.Tables(0).Rows(1)("AccNo")))
    End Sub

    <Fact>
    Public Sub XmlFormatsSwitchBetweenAttributesAndElements()
        Dim ds As DataSet = NewDetail()
        ' The attribute format writes each row as one empty element with its columns as
        ' attributes. The element format gives each column its own child element.
        Assert.Contains("<Table AccNo=""1001"" Name=""Asha"" />", objDev.FnXMLInAttrFrmt(ds))
        Assert.Contains("<AccNo>1001</AccNo>", objDev.FnXMLInEltFrmt(ds))
    End Sub

    <Fact>
    Public Sub XmlChildrenBecomeACollection()
        ' The child elements become Collection items in document order, reached by index starting
        ' at 1.
        Dim col As Collection = objDev.FnXMLToColl("<ROW><ACC>1001</ACC><NAME>Asha</NAME></ROW>")
        Assert.Equal(2, col.Count)
        Assert.Equal("1001", CStr(col(1)))
        Assert.Equal("Asha", CStr(col(2)))
    End Sub

    <Fact>
    Public Sub ReadsMessagesAndCaptionsInTheAllowedCulture()
        ' The same key gives different text for each allowed culture.
        Assert.Equal("Record saved successfully.", objDev.FNReadResource("1001", "en-US"))
        Assert.Equal("Enregistrement effectué.", objDev.FNReadResource("1001", "fr-FR"))
        ' fr-CA is not an allowed culture, so the default culture's text comes back.
        Assert.Equal("Record saved successfully.", objDev.FNReadResource("1001", "fr-CA"))
        ' The third argument selects caption resources instead of message resources.
        Assert.Equal("From Date", objDev.FNReadResource("FromDate", "en-US", "CAPTION"))
        ' An unknown key gives Nothing rather than empty text.
        Assert.Null(objDev.FNReadResource("9999", "en-US"))
    End Sub

    <Fact>
    Public Sub XmlNamesAreEncodedAndDecoded()
        Dim objEnc As New Encoder
        ' A space is not allowed in an XML name, so it is escaped as _x0020_, the hex value of its
        ' code point. Decode reverses this.
        Assert.Equal("Order_x0020_Date", objEnc.Encode("Order Date"))
        Assert.Equal("Order Date", objEnc.Decode("Order_x0020_Date"))
    End Sub
End Class
