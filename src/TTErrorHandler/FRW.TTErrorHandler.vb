Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Specialized
Imports System.Diagnostics.EventLog
Imports System.Xml

Namespace TTErrorHandler

''' <summary>
''' Turns exception publishing on or off.
''' </summary>
Public Enum PublisherMode
    Off = 0         'Logging is turned off
    [On] = 1        'Logging is turned on
End Enum

''' <summary>
''' Chooses whether publishers receive the exception itself or an XmlDocument.
''' </summary>
Public Enum PublisherFormat
    Exception = 0   'Normal exception stack trace
    Xml = 1         'XmlDocument object
End Enum

Public Enum ExceptionManagementMode
    Off = 0         'Exception Management is turned off
    [On] = 1        'Exception Management is turned on
End Enum

''' <summary>
''' Publisher that receives the exception as an XmlDocument, along with name-value settings.
''' </summary>
Public Interface IExceptionXmlPublisher
    Sub Publish(ByVal exceptionInfo As XmlDocument, ByVal configSettings As NameValueCollection)
End Interface

''' <summary>
''' Publisher that receives the Exception object, extra details and name-value settings.
''' </summary>
Public Interface IExceptionPublisher
    Sub Publish(ByVal [exception] As Exception, ByVal additionalInfo As NameValueCollection, ByVal configSettings As NameValueCollection)
End Interface

End Namespace
