Imports System
Imports System.Xml
Imports System.Resources
Imports System.IO

Namespace TTErrorHandler
Public Class ErrorHandler
    Inherits MarshalByRefObject

    'following are the private varible used for the properties of the class (only the Property Procedures can access these)
    Private p_strUserName As String
    Private p_strAppName As String
    Private p_strAppPath As String
    Private p_strOptValue As String
    Private p_blnLogError As Boolean
    Dim document As New XmlDataDocument
    Dim xmln As XmlNodeList
    Dim FilAcc As FileAccess
    Dim XWriter As XmlWriter
    Dim EvntLog As EventLog
    Dim sSource As String
    Dim sLog As String
    Dim sEvent As String
    Dim sMachine As String
    'following is the declaration of required global variables using inthis class
    Public strErrType As String
    Public strErrMsg As String
    ' Enumeration for Error Option Value
    Public Enum udtErrMsg
        DefaultErrMsg   ' Default (displays the error message specific to system)
        CustomisedErrMsg     ' CustomisedErrMsg (displays the desired error message)
    End Enum

    'the following is the Property Procedure of User Name variable this is used for the accepting and sending Value
    Public Property PropUserName() As String
        Get
            Return p_strUserName
        End Get
        Set(ByVal Value As String)
            p_strUserName = Value
        End Set
    End Property

    'the following is the Property Procedure of Application Name variable this is used for the accepting and sending Value
    Public Property PropAppName() As String
        Get
            Return p_strAppName
        End Get
        Set(ByVal Value As String)
            p_strAppName = Value
        End Set
    End Property
    'the following is the Property Procedure of error message option variable this is used for the accepting and sending Value
    Public Property PropErrMsgOption() As udtErrMsg
        Get
            Return CType(p_strOptValue, Integer)
        End Get
        Set(ByVal Value As udtErrMsg)
            p_strOptValue = Value
        End Set
    End Property

    Public Property PropLogErrOpt() As Boolean
        Get
            Return p_blnLogError
        End Get
        Set(ByVal Value As Boolean)
            p_blnLogError = Value
        End Set
    End Property

    Public Property PropAppPath() As String
        Get
            Return p_strAppPath
        End Get
        Set(ByVal Value As String)
            p_strAppPath = Value
        End Set
    End Property

    Public Function FuncErrDesc(ByVal Excep As Exception, Optional ByVal strOption As udtErrMsg = udtErrMsg.CustomisedErrMsg)
        Dim strOptVal As String
        If p_strOptValue <> "" Then

            If strOption <> udtErrMsg.CustomisedErrMsg Then
                strOption = udtErrMsg.DefaultErrMsg
            Else
                strOption = CType(p_strOptValue, Integer)
            End If
        End If
        If strOption = udtErrMsg.DefaultErrMsg Then
            strErrMsg = Excep.Message
            Exit Function
        ElseIf strOption = udtErrMsg.CustomisedErrMsg Then
            ' create rm object for the specified module
            Dim ErrorMsg As New ResourceManager("TTErrorHandler.ErrorMsg", GetType(ErrorHandler).Assembly)
            ' read the value specified for the Err.Number
            strOptVal = ErrorMsg.GetString(Err.Number)
            If strOptVal <> "" Then

                ' get the position of "|" delimiter in the string
                Dim intPos As Integer = InStr(strOptVal, "|", CompareMethod.Text)
                ' get the error text from the entire message string
                strErrMsg = Left(strOptVal, intPos - 1)
                ' get the error type text from the entire message string
                strErrType = Mid(strOptVal, intPos + 1)
            Else
                strErrMsg = Excep.Message
                strErrType = ""
            End If

        End If
    End Function

    Public Function FuncWriteErrLog(ByVal ErrNum As Long, ByVal ErrDesc As String, ByVal Trace As String)
        Dim intCount As Integer
        Dim strNodeName As String
        If p_blnLogError Then


            Dim dom As New XmlDocument
            If File.Exists(p_strAppPath & "\TTErrors.xml") Then
                dom.XmlResolver = Nothing
                dom.Load(p_strAppPath & "\TTErrors.xml")
                Dim root As Xml.XmlNode
                root = dom.SelectSingleNode("ErrorLog")
                intCount = root.ChildNodes.Count + 1
                strNodeName = "ErrorMsg" & intCount
                Dim elemRoot As XmlNode = dom.DocumentElement
                Dim newElem As XmlElement = dom.CreateElement(strNodeName)
                ' The same child elements as the first entry, their values escaped as text.
                newElem.InnerXml = "<ErrNumber>" & ErrNum & "</ErrNumber>" & vbCrLf & _
                "<ErrDescription>" & Security.SecurityElement.Escape(ErrDesc) & "</ErrDescription>" & vbCrLf & _
                "<StackTrace>" & Security.SecurityElement.Escape(Trace) & "</StackTrace>" & vbCrLf & _
                "<UserName>" & Security.SecurityElement.Escape(p_strUserName) & "</UserName>" & vbCrLf & _
                "<AppName>" & Security.SecurityElement.Escape(p_strAppName) & "</AppName>" & vbCrLf & _
                "<Date>" & Now() & "</Date>"
                elemRoot.InsertAfter(newElem, elemRoot.LastChild)
                dom.Save(p_strAppPath & "\TTErrors.xml")
            Else
                ' create an instance of the textwriter
                XWriter = New XmlTextWriter(p_strAppPath & "\TTErrors.xml", System.Text.Encoding.UTF8)
                XWriter.WriteStartDocument(False)
                XWriter.WriteStartElement("ErrorLog")
                XWriter.WriteStartElement("ErrorMsg1")
                XWriter.WriteElementString("ErrNumber", ErrNum)
                XWriter.WriteElementString("ErrDescription", ErrDesc)
                XWriter.WriteElementString("StackTrace", Trace)
                XWriter.WriteElementString("UserName", p_strUserName)
                XWriter.WriteElementString("AppName", p_strAppName)
                XWriter.WriteElementString("Date", Now())
                XWriter.WriteEndElement()
                XWriter.WriteEndElement()
                XWriter.WriteEndDocument()
                XWriter.Close()
            End If
        End If
        ' end of function
    End Function

End Class
End Namespace
