' Provides string, number and XML helpers in one COM-visible class. Encrypt and Decrypt turn each
' character into a 7-digit binary string through DecToBinary, rotate it one place with LShift or
' RShift, and rebuild the character with BinaryToDec, so the two undo each other for character
' codes below 128. The XML helpers move data between DataSet objects, XML text and a Collection.
' FNReadResource reads a localized string after checking the requested culture against configured
' settings. Several methods use instance fields such as inti, coll and xmlDoc as working storage,
' so calls on one instance share and overwrite that state.
Imports System.Xml
Imports System
Imports System.Globalization
Imports System.Resources
Imports System.Runtime.InteropServices
Imports RALVOTRO.FRW.TTConfig.clsConfiguration
Imports System.Math
Imports System.Data
Imports System.IO
Imports System.Text


Namespace TTDeveloper
<ProgIdAttribute("TortaLor_NET.StrManip")> _
Public Class StrManip

    Dim objErr As New RALVOTRO.FRW.TTErrorHandler.ErrorHandler
    ''' <summary>
    ''' These working fields are reused by FnXMLToColl and the DataSet column loops; each call
    ''' overwrites them, so after a call they hold only that call's values.
    ''' </summary>
    Dim elemList As XmlNodeList
    Dim xmlDoc As XmlDocument
    Dim root As XmlElement
    Dim coll As Collection
    Dim inti As Integer
    Dim ds As DataSet
    ''' <summary>
    ''' FNReadResource uses this configuration reader to fetch the allowed and default culture
    ''' settings.
    ''' </summary>
    Dim objconfig As New RALVOTRO.FRW.TTConfig.clsConfiguration

    ''' <summary>
    ''' Lookup state for FNReadResource; after each call Objci holds the culture whose resources
    ''' were read.
    ''' </summary>
    Dim objRM As ResourceManager
    Dim Objci As CultureInfo
    Dim strAllowedCulture, strDefaultCulture As String
    Dim strArr As Object
    Dim intCount As Integer
    Dim BlnAllowedCul As Boolean = False

    'Function to convert decimal number to Binary

    Function DecToBinary(ByRef innumber As Int32) As String
        Dim strresult As String
        Try
            ' Builds the bits least significant first by repeated halving, then reverses them. For
            ' 6 the loop adds 0, then 1, leaving innumber at 1; the final 1 gives "011", which
            ' reverses to "110". Because innumber is ByRef, the caller's variable ends at 0 or 1,
            ' and an input of 0 gives "0".
            While innumber > 1
                ' Str puts a leading space before non-negative numbers, which Trim removes.
                strresult = Trim(strresult) & Trim(Str(innumber Mod 2))
                innumber = Int(innumber / 2)
            End While
            strresult = Trim(strresult) & Trim(Str(innumber))
            DecToBinary = StrReverse(strresult)
            Exit Function
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reverses the digit string so position 1 holds the least significant bit, then adds each
    ''' digit times 2^(position-1). For "110" the reversed digits 0,1,1 give 0+2+4 = 6. Non-digits
    ''' count as 0 through Val, and the Short accumulator raises an overflow exception once the
    ''' total passes 32767.
    ''' </summary>
    Function BinaryToDec(ByRef innumber As String) As Integer
        Dim inbit1, intotalbit, inpos As Short
        Dim inputbit() As String
        Try
            intotalbit = Len(innumber)
            ' Index 0 is left unused so array positions match Mid's 1-based counting.
            ReDim inputbit(0 To intotalbit)
            For inpos = 1 To Len(innumber)
                inputbit(inpos) = Mid$(StrReverse(innumber), inpos, 1)
            Next inpos
            For inpos = 1 To Len(innumber)
                inbit1 = inbit1 + Val(inputbit(inpos)) * 2 ^ (inpos - 1)
            Next inpos
            BinaryToDec = inbit1
            Exit Function
        Catch ex As System.Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rotates one place right by moving the last character to the front, so "1100001" becomes
    ''' "1110000". An empty string gives Mid a length of -1, which throws.
    ''' </summary>
    Function RShift(ByRef instring1 As String) As String
        Try
            RShift = Mid(instring1, Len(instring1), 1) & Mid(instring1, 1, Len(instring1) - 1)
            Exit Function
        Catch ex As System.Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rotates one place left by moving the first character to the end, so "1100001" becomes
    ''' "1000011". For strings of the same length it exactly undoes RShift.
    ''' </summary>
    Function LShift(ByRef instring1 As String) As String
        Try
            LShift = Mid(instring1, 2, Len(instring1) - 1) & Mid(instring1, 1, 1)
            Exit Function
        Catch ex As System.Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Lowercases each character before encoding, so case is lost. "A" and "a" both become code 97,
    ''' binary 1100001, which rotates left to 1000011, that is 67, giving "C".
    ''' </summary>
    Function Encrypt(ByRef instring2 As String) As String
        'The following are purely for code clarity
        Dim inpos As Short
        Dim inasciicode As Integer
        Dim inbit As String
        Dim challencrypted As String
        Dim wholeencrypted As String
        Dim i As Integer
        Try
            For inpos = 1 To Len(instring2)
                inasciicode = Asc(LCase(Mid(instring2, inpos, 1)))
                inbit = DecToBinary(inasciicode)
                'Pad the binary string to 7 digits with leading zeros
                If Len(inbit) < 7 Then
                    For i = 1 To 7 - Len(inbit)
                        inbit = "0" & inbit
                    Next i
                End If
                'Pass the binary string to the Left Shift function. The function will return a new
                'encrypted binary string which then is converted into its ASCII equivalent
                inbit = LShift(inbit)
                inasciicode = BinaryToDec(inbit)
                challencrypted = Chr(inasciicode)
                wholeencrypted = wholeencrypted & challencrypted
            Next inpos
            Encrypt = wholeencrypted
            Exit Function
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Encrypt with a right rotation and no lowercasing. "C" is 67, binary 1000011, which
    ''' rotates to 1100001, that is 97, giving "a".
    ''' </summary>
    Function Decrypt(ByRef instring2 As String) As String
        Dim inpos As Short
        Dim inasciicode As Integer
        Dim inbit As String
        Dim challdecrypted As String
        Dim wholedecrypted As String
        Dim i As Object
        Try
            For inpos = 1 To Len(instring2)
                inasciicode = Asc(Mid(instring2, inpos, 1))
                inbit = DecToBinary(inasciicode)
                If Len(inbit) < 7 Then
                    For i = 1 To 7 - Len(inbit)
                        inbit = "0" & inbit
                    Next i
                End If
                inbit = RShift(inbit)
                inasciicode = BinaryToDec(inbit)
                challdecrypted = Chr(inasciicode)
                wholedecrypted = wholedecrypted & challdecrypted
            Next inpos
            Decrypt = wholedecrypted
            Exit Function
        Catch ex As System.Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Spells a number of up to three digits in words with a leading space. For example "115" gives
    ''' " One Hundred and Fifteen" and "300" gives " Three Hundred". Zero, empty or non-numeric
    ''' input gives an empty string. A fourth digit raises an index error because the local array
    ''' only reaches index 3.
    ''' </summary>
    Public Function spell(ByRef strnum As String) As String
        ' Inside this method the local array Str hides the Str function. Slot Counter holds the
        ' digit just read, so a later pass can look back at the tens digit.
        Dim Str(3) As String 'Three digits of number segment
        Dim Counter As Short
        Dim Hundred As Boolean
        Dim Hundonly As Boolean
        Dim Result As String
        Dim ReturnValue As String
        Try
            If Val(strnum) = 0 Then
                spell = ""
                Exit Function
            End If
            'Divide the number into its digits
            For Counter = 1 To Len(strnum)
                ' Hundred is set only on the first digit of a three-digit number whose last two
                ' digits are not zero, which adds "Hundred and". Hundonly covers a trailing "00".
                ' Every other pass clears both flags.
                If Not (Val(Mid$(strnum, 1, 1)) = 0) And Not (Val(Mid$(strnum, 2, 2)) = 0) And Len(strnum) = 3 And Counter = 1 Then 'When More than Two digits exists.
                    Hundred = True
                ElseIf Len(strnum) = 3 And Counter = 1 And Not (Val(Mid$(strnum, Counter, 1)) = 0) Then
                    Hundonly = True
                Else
                    Hundred = False
                    Hundonly = False
                End If

                Str(Counter) = Mid$(strnum, Counter, 1)
                Select Case Str(Counter)
                    Case "1"
                        'The number 10 to 19 are special cases
                        If (Counter = 1 Or Counter = 3) And Len(strnum) = 3 Then
                            Result = " One"
                        End If
                        If Counter = 2 And Len(strnum) = 2 Then
                            Result = " One"
                        End If
                        If Len(strnum) = 1 Then Result = " One"
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Eleven"
                    Case "2"
                        Result = " Two"
                        ' A digit in the tens position takes its -ty form. For "42" the first pass
                        ' gives " Forty" and the second gives " Two".
                        If (Counter = 2 And Len(strnum) = 3) Or (Counter = 1 And Len(strnum) = 2) Then
                            Result = " Twenty"
                        End If
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Twelve"
                    Case "3"
                        Result = " Three"
                        If (Counter = 2 And Len(strnum) = 3) Or (Counter = 1 And Len(strnum) = 2) Then
                            Result = " Thirty"
                        End If
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Thirteen"
                    Case "4"
                        Result = " Four"
                        If (Counter = 2 And Len(strnum) = 3) Or (Counter = 1 And Len(strnum) = 2) Then
                            Result = " Forty"
                        End If
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Fourteen"
                    Case "5"
                        Result = " Five"
                        If (Counter = 2 And Len(strnum) = 3) Or (Counter = 1 And Len(strnum) = 2) Then
                            Result = " Fifty"
                        End If
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Fifteen"
                    Case "6"
                        Result = " Six"
                        If (Counter = 2 And Len(strnum) = 3) Or (Counter = 1 And Len(strnum) = 2) Then
                            Result = " Sixty"
                        End If
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Sixteen"
                    Case "7"
                        Result = " Seven"
                        If (Counter = 2 And Len(strnum) = 3) Or (Counter = 1 And Len(strnum) = 2) Then
                            Result = " Seventy"
                        End If
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Seventeen"
                    Case "8"
                        Result = " Eight"
                        If (Counter = 2 And Len(strnum) = 3) Or (Counter = 1 And Len(strnum) = 2) Then
                            Result = " Eighty"
                        End If
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Eighteen"
                    Case "9"
                        Result = " Nine"
                        If (Counter = 2 And Len(strnum) = 3) Or (Counter = 1 And Len(strnum) = 2) Then
                            Result = " Ninety"
                        End If
                        If ((Counter = 3 And Len(strnum) = 3) Or (Counter = 2 And Len(strnum) = 2)) And Str(Counter - 1) = "1" Then Result = " Nineteen"
                    Case "0"
                        'In the Case of 10..(10,20,..90)
                        If Counter = 3 And Str(Counter - 1) = "1" And Len(strnum) = 3 Then Result = " Ten"
                        'In the Case of 1.. (1,2..,9)
                        If Counter = 2 And Str(Counter - 1) = "1" And Len(strnum) = 2 Then Result = " Ten"
                End Select
                If Hundred Then
                    Result = Result & " Hundred and"
                ElseIf Hundonly Then
                    Result = Result & " Hundred"
                End If
                ReturnValue = ReturnValue & Result
                ' Result is cleared after each digit, so a digit that matches no rule adds nothing
                ' instead of repeating the previous word.
                Result = ""
            Next
            spell = ReturnValue
            Exit Function
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    'Function to Return the Digit (depends on the Segment No)
    Private Function DigitStatus(ByRef strdigit As String, ByRef segmentnum As Short) As String
        Dim rvalue As String
        Try
            ' Segment 2 adds Thousand, 3 adds Lakh and 4 adds Crore, following the Indian grouping
            ' shown in the case comments. Any other segment number returns Nothing.
            Select Case segmentnum
                Case 2  '1,000
                    rvalue = strdigit & " Thousand"
                Case 3  '1,00,000
                    rvalue = strdigit & " Lakh"
                Case 4  '1,00,00,000
                    rvalue = strdigit & " Crore"
            End Select
            DigitStatus = rvalue
            Exit Function
        Catch ex As System.Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes the DataSet's data through a StringWriter backed by a StringBuilder. WriteXml without
    ''' a mode writes only the data and no inline schema, so FnXMLToDS needs the schema passed
    ''' separately to restore column types.
    ''' </summary>
    Function FnDSToXML(ByVal DS As DataSet) As String
        Try
            Dim strXML As New StringBuilder()
            Dim sw As StringWriter = New StringWriter(strXML)
            DS.WriteXml(sw)
            FnDSToXML = sw.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' When a schema is given it is read first, so tables and column types come from it instead of
    ''' being inferred from the data. A blank or whitespace-only schema is skipped, and the
    ''' structure is then inferred.
    ''' </summary>
    Function FnXMLToDS(ByVal sXML As String, Optional ByVal strxmlsch As String = "") As DataSet
        Try
            Dim dsnew As DataSet = New DataSet()
            Dim strw As StringReader
            If strxmlsch.Trim() <> "" Then
                strw = New StringReader(strxmlsch)
                dsnew.ReadXmlSchema(strw)
            End If
            strw = New StringReader(sXML)
            dsnew.ReadXml(strw)
            FnXMLToDS = dsnew
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Changes the ColumnMapping of every column in the passed DataSet, and the change remains on
    ''' the caller's object. GetXml then writes each row as one element with its values as
    ''' attributes.
    ''' </summary>
    Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
        Dim dscol As DataColumn
        For inti = 0 To ds.Tables.Count - 1
            For Each dscol In ds.Tables(inti).Columns
                dscol.ColumnMapping = MappingType.Attribute
            Next
        Next
        FnXMLInAttrFrmt = ds.GetXml
    End Function

    ''' <summary>
    ''' Counterpart of FnXMLInAttrFrmt that maps every column back to a child element, so calling
    ''' one after the other switches the same DataSet between the two shapes.
    ''' </summary>
    Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
        Dim dscol As DataColumn
        For inti = 0 To ds.Tables.Count - 1
            For Each dscol In ds.Tables(inti).Columns
                dscol.ColumnMapping = MappingType.Element
            Next
        Next
        FnXMLInEltFrmt = ds.GetXml
    End Function

    ''' <summary>
    ''' Collects the InnerText of each direct child of the root element into a VB Collection, whose
    ''' indexes start at 1. A root holding elements with texts x and y gives "x" at 1 and "y" at 2.
    ''' </summary>
    Function FnXMLToColl(ByVal strXml As String) As Collection
        Try
            xmlDoc = New XmlDocument()
            ' With no resolver, external DTDs and entities named in the input are not fetched
            ' while loading.
            xmlDoc.XmlResolver = Nothing
            coll = New Collection()
            xmlDoc.LoadXml(strXml)
            root = xmlDoc.DocumentElement
            ' ChildNodes holds every direct child node, so text and comment nodes directly under
            ' the root also add entries.
            elemList = root.ChildNodes
            For inti = 0 To elemList.Count - 1
                coll.Add(elemList.Item(inti).InnerText)
            Next
            FnXMLToColl = coll
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Switches the thread culture to the requested language and falls back to the configured
    ''' default culture when that culture's name is not in the allowed list. It then reads strCode
    ''' from a resource set in this assembly, chosen by strPurpose.
    ''' </summary>
    Function FNReadResource(ByVal strCode As String, ByVal Strlang As String, Optional ByVal strPurpose As String = "MSG") As String
        Dim ciOldCulture, ciOldUICulture As CultureInfo
        Dim strBaseName As String
        ciOldCulture = Threading.Thread.CurrentThread.CurrentCulture
        ciOldUICulture = Threading.Thread.CurrentThread.CurrentUICulture
        Try

            ' CreateSpecificCulture turns a neutral name into a specific one, so "fr" becomes
            ' "fr-FR", and the allowed list must hold the specific name for the match to succeed.
            Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(Strlang)
            Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(Strlang)

            Objci = Threading.Thread.CurrentThread.CurrentCulture
            strAllowedCulture = objconfig.FnGetConfigDet("AllowedCulture")
            strDefaultCulture = objconfig.FnGetConfigDet("DefaultCulture")
            ' The allowed cultures come as a pipe-separated setting and are compared with the
            ' culture name without regard to case.
            strArr = Split(strAllowedCulture, "|")
            BlnAllowedCul = False
            For intCount = 0 To (strArr.length - 1)
                If UCase(Objci.Name) = UCase(strArr(intCount)) Then
                    BlnAllowedCul = True
                    Exit For
                End If
            Next

            If BlnAllowedCul = False Then
                Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(strDefaultCulture)
                Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(strDefaultCulture)
                Objci = Threading.Thread.CurrentThread.CurrentCulture

            End If

            ' Only CAPTION and MSG choose a base name. Any other purpose leaves it Nothing, so the
            ' ResourceManager constructor throws and the inner handler returns Nothing.
            If strPurpose = "CAPTION" Then
                strBaseName = "TORTALORCBSCAPTIONRES"
            ElseIf strPurpose = "MSG" Then
                strBaseName = "RALVOTRORES"
            End If

            Try
                objRM = New ResourceManager(strBaseName, System.Reflection.Assembly.GetExecutingAssembly)
                ' GetString returns Nothing for a missing key. A missing resource set makes it
                ' throw, and the inner handler also turns that into Nothing.
                FNReadResource = objRM.GetString(strCode, Objci)
            Catch ex As Exception
                FNReadResource = Nothing

            End Try

        Catch ex As Exception
            Throw
        Finally
            ' Finally restores the caller's cultures even when an invalid culture name throws, so
            ' the culture switch never outlasts this call.
            Threading.Thread.CurrentThread.CurrentCulture = ciOldCulture
            Threading.Thread.CurrentThread.CurrentUICulture = ciOldUICulture
        End Try
    End Function

End Class
End Namespace
