Namespace TTConfig
    ''' <summary>
    ''' Reads the appSettings of the calling program's config file.
    ''' </summary>
    Public Class clsConfiguration
        ''' <summary>
        ''' Returns the value stored under strKey, or Nothing when the key is not set.
        ''' </summary>
        Public Function FnGetConfigDet(ByVal strKey As String) As String
            Return System.Configuration.ConfigurationManager.AppSettings(strKey)
        End Function
    End Class
End Namespace
