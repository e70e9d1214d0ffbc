' Records the time Main ran in a public field for later reading.
Imports System

Namespace TTDeveloper
Module Module1

    Public gdatServerStarted As DateTime

    Public Sub Main()

        gdatServerStarted = DateAndTime.Now

    End Sub
End Module
End Namespace
