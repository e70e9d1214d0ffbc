Imports System.Xml
Namespace TTDeveloper
Public Class Encoder
    '************************************************
    '* Function Name        : Encode
    '* Arguments            : StrXML (String)
    '* Return Value         : (String)
    '* Functionality        : This function  returns the encoded/converted string accroding to xml name
    '************************************************
    Function Encode(ByVal StrXML As String) As String
        Return (XmlConvert.EncodeName(StrXML))

    End Function
    '************************************************
    '* Function Name        : Decode
    '* Arguments            : StrXML (String)
    '* Return Value         : (String)
    '* Functionality        : This function  returns the decoded strings into original string 
    '************************************************
    Function Decode(ByVal StrXML As String) As String
        Return (XmlConvert.DecodeName(StrXML))
    End Function

End Class
End Namespace
