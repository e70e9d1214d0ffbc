' Stand-in for OLE DB (System.Data.OleDb), which runs on Windows only. It holds only the types and
' members that RALVOTRO.FRW uses, and hands the work on to PostgreSQL through Npgsql: the
' connection string goes to Npgsql less its Provider part, and a stored-procedure command runs as
' SELECT * FROM name(@p1, ...) with its parameters in order.
Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As New NpgsqlConnection
        Private strConnectionString As String

        Public Property ConnectionString As String
            Get
                Return strConnectionString
            End Get
            Set(ByVal value As String)
                strConnectionString = value
                Dim builder As New DbConnectionStringBuilder
                builder.ConnectionString = value
                builder.Remove("Provider")
                Connection.ConnectionString = builder.ConnectionString
            End Set
        End Property

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Friend Function ToNpgsql() As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(CommandText, Connection.Connection)
            Dim names As New List(Of String)
            For Each value As Object In Parameters.Values
                names.Add("@p" & (names.Count + 1))
                cmd.Parameters.AddWithValue("p" & names.Count, If(value, DBNull.Value))
            Next
            If CommandType = CommandType.StoredProcedure Then
                cmd.CommandText = "SELECT * FROM " & CommandText & "(" & String.Join(", ", names) & ")"
            End If
            Return cmd
        End Function
    End Class

    ''' <summary>
    ''' OLE DB binds parameters by position, so only the values are kept, in the order added.
    ''' </summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly SelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using adapter As New NpgsqlDataAdapter(SelectCommand.ToNpgsql())
                Return adapter.Fill(dataSet)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Declared by the framework's classes but never read through this stand-in.
    ''' </summary>
    Public Class OleDbDataReader
    End Class

End Namespace
