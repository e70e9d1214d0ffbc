' Converts message strings made of a <HEADER> block, a <DETAIL> block and an <ERRMSG> block to and
' from DataSets or arrays of Collection, and builds and formats error messages. The
' FuncGetXMLString overloads cut the input into its blocks by text position and parse each block.
' The FuncSetXMLString overloads write the blocks back out and join them. FuncAppendMessage adds
' ID/CTRLID/MSGVALUE entries under ERRMSG, and FuncGenMessage turns them into display text by
' looking up each ID in a separate message file. The instance methods share the scratch strings,
' parsed document and loop counters i, j, k held in fields, so each call overwrites what the
' previous one left there.
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace TTXMLMessage

    Public Class clsXMLMessage
        Dim objErr As New RALVOTRO.FRW.TTErrorHandler.ErrorHandler
        ''' <summary>
        ''' Supplies the message templates read in FnGetMsg through FNReadResource.
        ''' </summary>
        Dim objTdll As New RALVOTRO.FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' DataSet built by the single-argument FuncGetXMLString and returned to its caller; each
        ''' such call replaces it with a new instance.
        ''' </summary>
        Dim dsXML As DataSet

        ''' <summary>
        ''' Scratch strings for the header, detail and error blocks; the parse and build methods
        ''' reassign them, so they hold only the pieces from the most recent call.
        ''' </summary>
        Dim strXMLHeader As String
        Dim strXMLTable As String
        Dim strXMLError As String


        ''' <summary>
        ''' Parse state reused by the methods that walk XML by child position; each of them reloads
        ''' xmlDoc before reading root and elemList.
        ''' </summary>
        Dim elemList As XmlNodeList
        Dim xmlDoc As XmlDocument
        Dim root As XmlElement

        ''' <summary>
        ''' Loop counters are fields, not locals, so every method that loops with them resets and
        ''' overwrites the shared values, including FuncGenMessage's inner loop over j.
        ''' </summary>
        Dim i As Int32
        Dim j As Int32
        Dim k As Int32

        ''' <summary>
        ''' Returns one DataSet holding the header tables that ReadXml infers from &lt;HEADER&gt;,
        ''' plus a table named TABLE built by hand from &lt;DETAIL&gt;; its columns are the child
        ''' element names of the first detail row.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXMLString As String) As DataSet
            Try
                Dim strStringReader As StringReader
                Dim dtrow As DataRow
                Dim dttable As DataTable

                dsXML = New DataSet
                xmlDoc = New XmlDocument
                ' With no resolver, external DTDs and entities referenced by the input are not
                ' fetched while loading.
                xmlDoc.XmlResolver = Nothing

                ' InStr gives the 1-based start of "</HEADER>", and adding 8 reaches its last
                ' character: if the tag starts at 20, Mid takes characters 1 to 28, so the header
                ' block ends exactly after the closing tag.
                strXMLHeader = Mid(strXMLString, 1, InStr(strXMLString, "</HEADER>") + 8)
                ' The detail block runs from <DETAIL> to the end of the string; a length of Len is
                ' more than needed, and Mid stops at the end.
                strXMLTable = Mid(strXMLString, InStr(strXMLString, "<DETAIL>"), Len(strXMLString))

                strStringReader = New StringReader(strXMLHeader)
                ' Auto mode infers tables and columns from the header elements, because the new
                ' DataSet has no schema.
                dsXML.ReadXml(strStringReader, XmlReadMode.Auto)

                ' The detail table is added only after the header is read, so its name is fixed as
                ' TABLE rather than inferred.
                dttable = dsXML.Tables.Add("TABLE")
                xmlDoc.LoadXml(strXMLTable)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes

                ' Columns come from the first DETAIL child only, so at least one row element is
                ' required, and every row is expected to list its fields in that same order and
                ' count.
                For j = 0 To elemList.Item(0).ChildNodes.Count - 1
                    dttable.Columns.Add(elemList.Item(0).ChildNodes.Item(j).Name)
                Next
                For i = 0 To elemList.Count - 1
                    dtrow = dttable.NewRow
                    ' Row i is the row just added, because the table starts empty and rows are
                    ' added in loop order; values are placed by position j, not by element name.
                    dttable.Rows.Add(dtrow)
                    For j = 0 To elemList.Item(i).ChildNodes.Count - 1
                        dttable.Rows(i).Item(j) = elemList.Item(i).ChildNodes.Item(j).InnerText
                    Next
                Next

                Return dsXML

            Catch Ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Splits the message into three parts: the header and detail blocks each become their own
        ''' DataSet with a schema inferred by ReadXml, and everything from &lt;ERRMSG&gt; to the end
        ''' is handed back unparsed in StrErrMsg. Results come back only through the ByRef
        ''' arguments.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXMLString As String, ByRef dsHdr As System.Data.DataSet, ByRef dsTable As System.Data.DataSet, ByRef StrErrMsg As String)
            Try
                Dim strStringReader As StringReader

                dsHdr = New DataSet
                dsTable = New DataSet
                xmlDoc = New XmlDocument

                strXMLHeader = Mid(strXMLString, 1, InStr(strXMLString, "</HEADER>") + 8)
                ' The length assumes <DETAIL> begins right after </HEADER>: with a 28-character
                ' header, <DETAIL> at 29 and </DETAIL> at 60, the length is 60 - 28 + 8 = 40,
                ' covering characters 29 to 68, the last of which is the final character of
                ' </DETAIL>.
                strXMLTable = Mid(strXMLString, InStr(strXMLString, "<DETAIL>"), InStr(strXMLString, "</DETAIL>") - Len(strXMLHeader) + 8)
                ' The error block is raw text from <ERRMSG> through the end of the input,
                ' including anything that follows the ERRMSG element.
                strXMLError = Mid(strXMLString, InStr(strXMLString, "<ERRMSG>"), Len(strXMLString))

                strStringReader = New StringReader(strXMLHeader)
                dsHdr.ReadXml(strStringReader, XmlReadMode.Auto)

                strStringReader = New StringReader(strXMLTable)

                dsTable.ReadXml(strStringReader, XmlReadMode.Auto)

                StrErrMsg = strXMLError

            Catch Ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Returns header and detail as arrays of Collection: each header element becomes one
        ''' Collection keyed InnerText, Name and OuterXml, and each detail row becomes one
        ''' Collection keyed by field name plus a running number.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXMLString As String, ByRef colHdr() As Collection, _
        ByRef colTable() As Collection, ByRef StrErrMsg As String)
            Try
                xmlDoc = New XmlDocument
                xmlDoc.XmlResolver = Nothing

                strXMLHeader = Mid(strXMLString, 1, InStr(strXMLString, "</HEADER>") + 8)
                strXMLTable = Mid(strXMLString, InStr(strXMLString, "<DETAIL>"), InStr(strXMLString, "</DETAIL>") - Len(strXMLHeader) + 8)
                strXMLError = Mid(strXMLString, InStr(strXMLString, "<ERRMSG>"), Len(strXMLString))

                xmlDoc.LoadXml(strXMLHeader)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ' An upper bound of Count - 1 gives exactly one slot per header element.
                ReDim colHdr(elemList.Count - 1)
                For i = 0 To elemList.Count - 1
                    colHdr(i) = New Collection
                    colHdr(i).Add(elemList.Item(i).InnerText, "InnerText")
                    colHdr(i).Add(elemList.Item(i).Name, "Name")
                    colHdr(i).Add(elemList.Item(i).OuterXml, "OuterXml")
                Next
                xmlDoc.LoadXml(strXMLTable)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ' An upper bound of Count leaves one extra slot at the end that the loop never
                ' fills, so the last element stays Nothing.
                ReDim colTable(elemList.Count)
                ' One Collection per DETAIL row, holding all of its fields. k keeps counting across
                ' rows so each key is unique. Fields A and B in row 1 become "A1" and "B2", and field
                ' A in row 2 becomes "A3".
                k = 1
                For i = 0 To elemList.Count - 1
                    colTable(i) = New Collection
                    For j = 0 To elemList.Item(i).ChildNodes.Count - 1
                        colTable(i).Add(elemList.Item(i).ChildNodes.Item(j).InnerText, elemList.Item(i).ChildNodes.Item(j).Name & k)
                        k = k + 1
                    Next
                Next
                StrErrMsg = strXMLError

            Catch Ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' The header goes to an array of Collection, as in the overload above, and the detail goes
        ''' to a DataSet. When detXMLSchema holds non-blank schema text it is loaded first, and
        ''' ReadXml in Auto mode then reads the detail rows against that schema instead of inferring
        ''' one.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXMLString As String, ByRef colHdr() As Collection, _
        ByRef dsTable As System.Data.DataSet, ByRef StrErrMsg As String, Optional ByVal detXMLSchema As String = "")
            Try
                Dim strStringReader As StringReader
                dsTable = New DataSet
                xmlDoc = New XmlDocument
                xmlDoc.XmlResolver = Nothing

                strXMLHeader = Mid(strXMLString, 1, InStr(strXMLString, "</HEADER>") + 8)
                strXMLTable = Mid(strXMLString, InStr(strXMLString, "<DETAIL>"), InStr(strXMLString, "</DETAIL>") - Len(strXMLHeader) + 8)
                strXMLError = Mid(strXMLString, InStr(strXMLString, "<ERRMSG>"), Len(strXMLString))
                If detXMLSchema.Trim <> "" Then
                    strStringReader = New StringReader(detXMLSchema)
                    dsTable.ReadXmlSchema(strStringReader)
                End If
                strStringReader = New StringReader(strXMLTable)

                ' Order matters here: the schema must already be in the DataSet before this call,
                ' otherwise Auto mode infers the columns from the data.
                dsTable.ReadXml(strStringReader, XmlReadMode.Auto)
                xmlDoc.LoadXml(strXMLHeader)

                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ReDim colHdr(elemList.Count - 1)
                For i = 0 To elemList.Count - 1
                    colHdr(i) = New Collection
                    colHdr(i).Add(elemList.Item(i).InnerText, "InnerText")
                    colHdr(i).Add(elemList.Item(i).Name, "Name")
                    colHdr(i).Add(elemList.Item(i).OuterXml, "OuterXml")
                Next
                StrErrMsg = strXMLError

            Catch Ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Mirror of the previous overload: the header is parsed into a DataSet by ReadXml, the
        ''' detail rows go into Collections keyed by field name and the running count k, and the
        ''' error block is returned as raw text.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXMLString As String, ByRef dsHdr As System.Data.DataSet, _
        ByRef colTable() As Collection, ByRef StrErrMsg As String)
            Try
                Dim strStringReader As StringReader

                dsHdr = New DataSet
                xmlDoc = New XmlDocument
                xmlDoc.XmlResolver = Nothing

                strXMLHeader = Mid(strXMLString, 1, InStr(strXMLString, "</HEADER>") + 8)
                strXMLTable = Mid(strXMLString, InStr(strXMLString, "<DETAIL>"), InStr(strXMLString, "</DETAIL>") - Len(strXMLHeader) + 8)
                strXMLError = Mid(strXMLString, InStr(strXMLString, "<ERRMSG>"), Len(strXMLString))

                strStringReader = New StringReader(strXMLHeader)

                dsHdr.ReadXml(strStringReader, XmlReadMode.Auto)

                xmlDoc.LoadXml(strXMLTable)
                root = xmlDoc.DocumentElement
                elemList = root.ChildNodes
                ReDim colTable(elemList.Count)
                k = 1
                For i = 0 To elemList.Count - 1
                    colTable(i) = New Collection
                    For j = 0 To elemList.Item(i).ChildNodes.Count - 1
                        colTable(i).Add(elemList.Item(i).ChildNodes.Item(j).InnerText, elemList.Item(i).ChildNodes.Item(j).Name & k)
                        k = k + 1
                    Next
                Next
                StrErrMsg = strXMLError

            Catch Ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Writes a DataSet holding header tables and a TABLE table back into message form: the
        ''' written XML is cut at the first &lt;TABLE&gt; element, and everything from there on is
        ''' wrapped in &lt;DETAIL&gt;...&lt;/DETAIL&gt; after the header part.
        ''' </summary>
        Public Function FuncSetXMLString(ByVal dsXML As DataSet) As String

            Try
                Dim sb As StringBuilder
                Dim strStringWriter As StringWriter
                Dim strHeader As String
                Dim strXML As String
                Dim strTable As String
                Dim intTable As Integer

                sb = New StringBuilder
                strStringWriter = New StringWriter(sb)

                ' WriteXml without a mode writes data only, with the DataSet's own element wrapped
                ' around all its tables.
                dsXML.WriteXml(strStringWriter)
                strXML = strStringWriter.ToString
                ' The header text runs from character 13 up to the character before the first
                ' <TABLE>, so the first 12 characters of the written XML are left out; with no
                ' TABLE row, InStr returns 0, the length becomes negative and Mid throws.
                strHeader = Mid(strXML, 13, InStr(strXML, "<TABLE>") - 13)

                ' intTable is 12 longer than the text left from <TABLE> onward, so Mid simply runs
                ' to the end of the string.
                intTable = Len(strXML) - Len(strHeader)
                strTable = Mid(strXML, InStr(strXML, "<TABLE>"), intTable)
                ' The last 14 characters are dropped from the table text before it is wrapped.
                strTable = Mid(strTable, 1, Len(strTable) - 14)
                Return strHeader & "<DETAIL>" & strTable & "</DETAIL>"

            Catch Ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Joins the data-only XML of both DataSets and the error text in the order header, detail,
        ''' error, with no separator and no outer element.
        ''' </summary>
        Public Function FuncSetXMLString(ByVal dsHdr As System.Data.DataSet, ByVal dsTable As System.Data.DataSet, ByVal StrErrMsg As String) As String

            Try
                Dim sb As StringBuilder
                Dim strStringWriter As StringWriter

                sb = New StringBuilder
                strStringWriter = New StringWriter(sb)

                dsHdr.WriteXml(strStringWriter)
                strXMLHeader = strStringWriter.ToString

                ' A fresh StringBuilder and writer are made for the second DataSet, so its XML is
                ' not appended to the header's buffer.
                sb = New StringBuilder
                strStringWriter = New StringWriter(sb)

                dsTable.WriteXml(strStringWriter)
                strXMLTable = strStringWriter.ToString

                Return strXMLHeader & strXMLTable & StrErrMsg

            Catch Ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Rebuilds &lt;HEADER&gt; and &lt;DETAIL&gt; blocks from Collections, read by their "Name"
        ''' and "InnerText" keys, writing one &lt;Name&gt;InnerText&lt;/Name&gt; element per
        ''' Collection. The detail loop starts at index 1, so colTable(0) is not written.
        ''' </summary>
        Private Function FuncSetXMLString(ByVal colHdr() As Collection, ByVal colTable() As Collection, ByVal StrErrMsg As String) As String

            Try
                strXMLHeader = ""
                strXMLTable = ""
                For i = 0 To colHdr.Length - 1
                    ' OuterXml is not read, so only the name and text are written: attributes and
                    ' nested markup of the source element are not reproduced.
                    strXMLHeader = strXMLHeader + "<" + colHdr(i).Item("Name") + ">" + colHdr(i).Item("InnerText") + "</" + colHdr(i).Item("Name") + ">"
                Next
                strXMLHeader = "<HEADER>" & strXMLHeader & "</HEADER>"
                For i = 1 To colTable.Length - 1
                    strXMLTable = strXMLTable + "<" + colTable(i).Item("Name") + ">" + colTable(i).Item("InnerText") + "</" + colTable(i).Item("Name") + ">"
                Next
                strXMLTable = "<DETAIL>" & strXMLTable & "</DETAIL>"

                Return strXMLHeader & strXMLTable & StrErrMsg

            Catch Ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Builds the header from Collections as in the private overload above, takes the detail
        ''' from the DataSet's data-only XML, then appends the error text unchanged.
        ''' </summary>
        Public Function FuncSetXMLString(ByVal colHdr() As Collection, ByVal dsTable As System.Data.DataSet, ByVal StrErrMsg As String) As String

            Try
                Dim sb As StringBuilder
                Dim strStringWriter As StringWriter


                sb = New StringBuilder

                strXMLHeader = ""
                strXMLTable = ""
                ' UBound equals Length - 1 here, so every header Collection from index 0 onward is
                ' written.
                For i = 0 To UBound(colHdr)
                    strXMLHeader = strXMLHeader + "<" + colHdr(i).Item("Name") + ">" + colHdr(i).Item("InnerText") + "</" + colHdr(i).Item("Name") + ">"
                Next
                strXMLHeader = "<HEADER>" & strXMLHeader & "</HEADER>"

                strStringWriter = New StringWriter(sb)

                dsTable.WriteXml(strStringWriter)
                ' The detail part is whatever element WriteXml produces for the DataSet; no
                ' <DETAIL> wrapper is added here.
                strXMLTable = strStringWriter.ToString

                Return strXMLHeader & strXMLTable & StrErrMsg

            Catch Ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Takes the header from the DataSet's data-only XML and rebuilds the detail from
        ''' Collections starting at index 1, wrapped in &lt;DETAIL&gt;; the error text follows.
        ''' </summary>
        Private Function FuncSetXMLString(ByVal dsHdr As System.Data.DataSet, ByVal colTable() As Collection, ByVal StrErrMsg As String) As String

            Try
                Dim sb As StringBuilder
                Dim strStringWriter As StringWriter


                sb = New StringBuilder

                strXMLHeader = ""
                strXMLTable = ""
                For i = 1 To colTable.Length - 1
                    strXMLTable = strXMLTable + "<" + colTable(i).Item("Name") + ">" + colTable(i).Item("InnerText") + "</" + colTable(i).Item("Name") + ">"
                Next
                strXMLTable = "<DETAIL>" & strXMLTable & "</DETAIL>"

                strStringWriter = New StringWriter(sb)

                dsHdr.WriteXml(strStringWriter)
                strXMLHeader = strStringWriter.ToString

                Return strXMLHeader & strXMLTable & StrErrMsg

            Catch Ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Adds one message entry to an ERRMSG document: under the child named after StrMsgType,
        ''' created on first use, it appends ID, CTRLID and MSGVALUE elements in that order and
        ''' returns the updated XML. The root must be ERRMSG, because both lookups use absolute
        ''' paths. A blank StrXML skips all work and returns Nothing.
        ''' </summary>
        Public Function FuncAppendMessage(ByVal StrXML As String, ByVal StrMsgId As String, ByVal StrMsgType As String, Optional ByVal StrMsgValue As String = "", Optional ByVal StrCtrlId As String = "") As String
            Try
                Dim ObjDom As New Xml.XmlDocument
                Dim ParentNode As XmlNode
                Dim StrErrType As String
                ObjDom.XmlResolver = Nothing

                If StrXML.Trim <> "" Then
                    ObjDom.LoadXml(StrXML)

                    StrErrType = "/ERRMSG/" & StrMsgType
                    ' Only the first child with this type name is used, so repeated calls for one
                    ' type keep appending to the same element.
                    ParentNode = ObjDom.SelectSingleNode(StrErrType)
                    If IsNothing(ParentNode) Then
                        ParentNode = ObjDom.SelectSingleNode("/ERRMSG")
                        ' The new type element is created empty and then selected again by path to
                        ' become the parent.
                        FuncAddDomElement(ObjDom, ParentNode, StrMsgType)
                        ParentNode = ObjDom.SelectSingleNode(StrErrType)
                    End If
                    FuncAddDomElement(ObjDom, ParentNode, "ID", StrMsgId)
                    ' CTRLID and MSGVALUE are appended even when blank, so each ID gets its own
                    ' CTRLID and MSGVALUE; FuncGenMessage pairs the n-th ID with the n-th CTRLID
                    ' and depends on this.
                    If StrCtrlId <> "" Then
                        FuncAddDomElement(ObjDom, ParentNode, "CTRLID", StrCtrlId)

                    Else
                        FuncAddDomElement(ObjDom, ParentNode, "CTRLID", "")

                    End If
                    If StrMsgValue <> "" Then

                        FuncAddDomElement(ObjDom, ParentNode, "MSGVALUE", StrMsgValue)

                    Else
                        FuncAddDomElement(ObjDom, ParentNode, "MSGVALUE", "")

                    End If

                    Return ObjDom.InnerXml
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Creates an element named strName, sets its text only for a non-empty value (a blank
        ''' value gives an empty element such as &lt;CTRLID /&gt;), and appends it as the last child
        ''' of objParentNode.
        ''' </summary>
        Private Function FuncAddDomElement(ByVal ObjDom As Xml.XmlDocument, ByVal objParentNode As Xml.XmlNode, ByVal strName As String, Optional ByVal strValue As String = "")
            Try
                Dim NewNode As Xml.XmlElement

                NewNode = ObjDom.CreateElement(strName)
                If strValue <> "" Then
                    NewNode.InnerText = strValue
                End If
                objParentNode.AppendChild(NewNode)


            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Formats the entries under /XMLMSG/ERRMSG as display text: for each message-type element
        ''' it pairs the n-th ID with the n-th CTRLID, looks up each ID's text in the message file
        ''' StrXMLFile, and writes the type name once, followed by one indented line per message.
        ''' </summary>
        Public Function FuncGenMessage(ByVal StrXML As String, ByVal StrXMLFile As String) As String
            Try
                Dim I As Integer
                Dim ObjList, ObjIdList As XmlNodeList
                Dim StrCtrlId, StrErrId, StrErrMsg, StrMsgType As String
                Dim objDom As New Xml.XmlDocument
                Dim XmlElem As XmlElement, XmlNode As XmlNode
                Dim StrTmpMsg As String

                objDom.XmlResolver = Nothing
                objDom.LoadXml(StrXML)
                XmlElem = objDom.DocumentElement
                ' A root with no child nodes skips the loop, and the function returns Nothing.
                If XmlElem.HasChildNodes = True Then
                    ' The path is absolute, so StrXML needs an XMLMSG root with an ERRMSG child;
                    ' without one XmlNode is Nothing and the loop throws.
                    XmlNode = XmlElem.SelectSingleNode("/XMLMSG/ERRMSG")

                    For I = 0 To XmlNode.ChildNodes.Count - 1
                        StrTmpMsg = ""
                        StrMsgType = ""
                        ObjIdList = XmlNode.ChildNodes(I).SelectNodes("ID")
                        ObjList = XmlNode.ChildNodes(I).SelectNodes("CTRLID")
                        ' j here is the class field, so this loop overwrites the shared counter.
                        For j = 0 To ObjIdList.Count - 1
                            StrCtrlId = ObjList.Item(j).InnerText
                            StrErrId = ObjIdList.Item(j).InnerText
                            ' Only the first ID of a type carries the type name: for type ERR with
                            ' two IDs the text is "ERR", a newline, "    - " and the first
                            ' message, then a newline, "    - " and the second message.
                            If j = 0 Then
                                StrMsgType = ObjIdList.Item(j).ParentNode.Name
                            Else
                                StrMsgType = ""
                            End If
                            If StrTmpMsg = "" Then
                                ' FuncRtnErrMsg loads StrXMLFile again on every call, so the file
                                ' is read once per ID.
                                StrTmpMsg = StrMsgType & vbNewLine & "    - " & FuncRtnErrMsg(StrXMLFile, StrErrId, StrCtrlId, StrMsgType)
                            Else
                                StrTmpMsg = StrTmpMsg & vbNewLine & StrMsgType & "    - " & FuncRtnErrMsg(StrXMLFile, StrErrId, StrCtrlId, StrMsgType)
                            End If

                        Next
                        ' StrErrMsg starts as Nothing, which the & operator treats as an empty
                        ' string.
                        StrErrMsg = StrErrMsg & StrTmpMsg & vbNewLine

                    Next
                    Return StrErrMsg
                End If


            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Loads the message file from the path or URI StrErrFileXml and returns the text of the
        ''' first child of the first element anywhere in the file whose tag name equals the message
        ''' ID. An ID with no matching element makes Item(0) Nothing, and the lookup throws.
        ''' </summary>
        Private Function FuncRtnErrMsg(ByVal StrErrFileXml As String, ByVal StrErrMsgid As String, ByVal StrctrlID As String, ByVal StrMsgType As String) As String
            Try
                Dim XmlDoc As New Xml.XmlDocument, XmlElem As Xml.XmlElement
                Dim StrMsg As String
                XmlDoc.XmlResolver = Nothing
                XmlDoc.Load(StrErrFileXml)

                XmlElem = XmlDoc.DocumentElement
                If XmlElem.HasChildNodes = True Then
                    ' Only the first child's text is taken; any later children of the matched
                    ' element are ignored.
                    StrMsg = XmlElem.GetElementsByTagName(StrErrMsgid).Item(0).FirstChild.InnerText
                    Return StrMsg
                End If
                Return ""
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Replaces the content of the first element named TagName with value, parsed as markup,
        ''' and returns the whole document as a string. Because InnerXml is set, value must be a
        ''' well-formed fragment; a missing tag leaves elem Nothing, and the next line throws.
        ''' </summary>
        Public Shared Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.LoadXml(XMLStr)
            Dim elem As XmlElement = doc.GetElementsByTagName(TagName).Item(0)
            elem.InnerXml = value
            Return doc.InnerXml
        End Function

        ''' <summary>
        ''' Returns the markup inside the first element named TagName, or an empty string when there
        ''' is none; entities and child tags stay as written, matching what SetTagValue accepts.
        ''' </summary>
        Public Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.LoadXml(Str)
            Dim elem As XmlNodeList = doc.GetElementsByTagName(TagName)
            If elem.Count > 0 Then
                Return elem.Item(0).InnerXml
            End If
            Return ""
        End Function
        Public Shared Function FnAssgnMsgParam(ByVal StrCaption As String, ByVal StrMsg As String) As String
            Try
                Dim StrMsgList(), StrCaptionList() As String
                Dim I As Int32
                Dim StrTmpMsg As String
                ' The prefix goes on the first piece and is removed by the Mid and Trim below.
                ' Example: captions "Name|Age" and message "Enter|and|." give "TEST Enter Name",
                ' then "TEST Enter Name and Age", then "TEST Enter Name and Age.", and finally
                ' "Enter Name and Age.".
                StrMsg = "TEST " & StrMsg
                StrMsgList = StrMsg.Split("|"c)
                StrCaptionList = StrCaption.Split("|"c)
                For I = 0 To StrCaptionList.Length - 1
                    If StrTmpMsg = "" Then
                        StrTmpMsg = StrMsgList(I) & " " & StrCaptionList(I)
                    Else
                        StrTmpMsg = StrTmpMsg & " " & StrMsgList(I) & " " & StrCaptionList(I)
                    End If
                Next
                StrTmpMsg = StrTmpMsg & StrMsgList(I)
                ' Starting at character 5 drops the four letters of "TEST", and Trim removes the
                ' space after them along with any leading space of the first piece.
                StrTmpMsg = Mid(StrTmpMsg, 5, Len(StrTmpMsg) - 4).Trim

                Return StrTmpMsg
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Looks up a field's caption in caption XML passed as text (loaded with LoadXml, not read
        ''' from a file): it finds the first /DETAIL/Table row whose PageCtlName equals StrFieldName
        ''' and returns the text of that row's last PageCtlCaption child.
        ''' </summary>
        Public Shared Function FnReadCaption(ByVal StrErrFileXml As String, ByVal StrTblName As String, ByVal StrFieldName As String) As String
            Try
                Dim Strfld As String
                Dim XmlDoc As New Xml.XmlDocument
                Dim StrCaption As String
                Dim XmlNode As XmlNode
                Dim I As Int32
                Dim XmlList As XmlNodeList
                XmlDoc.XmlResolver = Nothing
                XmlDoc.LoadXml(StrErrFileXml)

                Strfld = "/DETAIL/Table[PageCtlName='" & StrFieldName & "']/PageCtlName"


                ' A field with no matching row leaves XmlNode Nothing, and the next line throws.
                XmlNode = XmlDoc.SelectSingleNode(Strfld)
                XmlList = XmlNode.ParentNode.SelectNodes("PageCtlCaption")

                ' Each pass overwrites StrCaption, so the last PageCtlCaption wins; with none, the
                ' result is Nothing.
                For I = 0 To XmlList.Count - 1
                    StrCaption = XmlList.Item(I).InnerText
                Next
                Return StrCaption
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Builds a display message from the template that objTdll.FNReadResource returns for
        ''' strMsgID and strLang in section "MSG". When strFldName lists field names separated by
        ''' "|", each name's caption is read from strXMLCaption, and FnAssgnMsgParam places the
        ''' captions between the template's "|" pieces.
        ''' </summary>
        Public Function FnGetMsg(ByVal strMsgID As String, ByVal strLang As String, Optional ByVal strFldName As String = "", Optional ByVal strTblName As String = "", Optional ByVal strXMLCaption As String = "") As String
            Try
                Dim StrMsgList() As String
                Dim strCaption As String
                Dim I As Integer
                Dim strMsg As String
                strMsg = objTdll.FNReadResource(strMsgID, strLang, "MSG")
                If strFldName <> "" Then
                    StrMsgList = strFldName.Split("|"c)
                    For I = 0 To StrMsgList.Length - 1
                        ' Captions are joined with "|" in field order, so fields "A|B" give the
                        ' caption of A, a "|", then the caption of B; the separator is added only
                        ' once strCaption is non-empty.
                        If strCaption <> "" Then
                            strCaption = strCaption & "|" & FnReadCaption(strXMLCaption, strTblName, StrMsgList(I))
                        Else
                            strCaption = FnReadCaption(strXMLCaption, strTblName, StrMsgList(I))
                        End If

                    Next
                    strMsg = FnAssgnMsgParam(strCaption, strMsg)
                End If
                Return strMsg
            Catch
                Throw
            End Try
        End Function
    End Class

End Namespace
