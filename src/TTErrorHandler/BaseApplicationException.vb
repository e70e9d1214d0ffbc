Namespace TTErrorHandler
    ''' <summary>
    ''' Base of the framework's application exceptions, such as TTException.
    ''' </summary>
    <Serializable()> _
    Public Class BaseApplicationException
        Inherits ApplicationException
    End Class
End Namespace
