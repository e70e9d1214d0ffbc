Imports RALVOTRO.FRW.TTXMLMessage
Imports RALVOTRO.FRW.TTDeveloper
Imports RALVOTRO.FRW.TTDirectoryServices

''' <summary>
''' Uses the framework as a caller would: an XML message, the text helpers and the directory.
''' </summary>
Module Program
    Sub Main()
        ' A message: header fields, detail rows and one error, built and parsed back.
        Dim objMsg As New clsXMLMessage
        Dim strErr As String = objMsg.FuncAppendMessage("<ERRMSG/>", "E100", "ERROR", "0", "txtAmount")
        Dim colHdr(0) As Collection
        colHdr(0) = New Collection
        colHdr(0).Add("u1", "InnerText")
        colHdr(0).Add("USERID", "Name")
        Dim dsTable As New DataSet("DETAIL")
        dsTable.Tables.Add("Table").Columns.Add("AccNo")
        dsTable.Tables(0).Columns.Add("Name")
        dsTable.Tables(0).Rows.Add("1001", "Asha")
        dsTable.Tables(0).Rows.Add("1002", "Ben")
        Dim strXML As String = objMsg.FuncSetXMLString(colHdr, dsTable, strErr)
        Console.WriteLine("Message: " & strXML.Replace(vbLf, "").Replace("  ", ""))
        Dim dsHdr As DataSet = Nothing, colTable() As Collection = Nothing, strErrBack As String = Nothing
        objMsg.FuncGetXMLString(strXML, dsHdr, colTable, strErrBack)
        Console.WriteLine("Parsed: USERID " & dsHdr.Tables(0).Rows(0)("USERID") & ", row 2 " & colTable(1)("AccNo3") & " " & colTable(1)("Name4") & ", errors " & strErrBack)

        ' Text helpers.
        Dim objDev As New StrManip
        Console.WriteLine("215 spelt:" & objDev.spell("215"))
        Dim strEnc As String = objDev.Encrypt("teller")
        Console.WriteLine("teller encrypted: " & strEnc & ", decrypted: " & objDev.Decrypt(strEnc))

        ' The directory: a user, a group, the user added to the group and found there.
        Dim objDir As New TTDirectoryServicesComponent
        Dim strServer As String = "WinNT://BRANCH01"
        Console.WriteLine("User asha created: " & objDir.CreateUser(strServer, "asha", "Asha Rao", "Teller", , "pw1"))
        Console.WriteLine("Group tellers created: " & objDir.CreateGroup(strServer, "tellers", "Front desk"))
        Dim colUsers As New Collection
        colUsers.Add("asha")
        Console.WriteLine("asha added to tellers: " & objDir.ModifyGroup(strServer, "tellers", "Front desk", colUsers))
        Console.WriteLine("asha found in tellers: " & objDir.FindUser(strServer, "asha", , "tellers"))
    End Sub
End Module
