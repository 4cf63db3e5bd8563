Imports System.Data.SqlClient

''' <summary>
''' Provides access Database. 
''' </summary>
Friend NotInheritable Class DAL

    ''' <summary>
    ''' Built once per instance; every call opens a new connection with it.
    ''' </summary>
    Friend ReadOnly ConnectionString As String

    ''' <summary>Initialize for table access using Windows authentication.</summary>
    Friend Sub New(ByVal server As String, ByVal database As String)
        ' Integrated Security signs in as the Windows account running the process.
        ConnectionString = New SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = database, .IntegratedSecurity = True}.ToString()
    End Sub

    ''' <summary>Initialize for table access using SQL authentication.</summary>
    Friend Sub New(ByVal server As String, ByVal database As String, ByVal username As String, ByVal password As String)
        ConnectionString = New SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = database, .UserID = username, .Password = password}.ToString()
    End Sub

    ''' <summary>Execute non-query command.</summary>
    ''' <param name="sql">SQL statement.</param>
    ''' <param name="args">Optional query parameters.</param>
    Friend Sub ExecuteNonQuery(ByVal sql As String, ByVal ParamArray args() As SqlParameter)
        Using con As New SqlConnection(ConnectionString)
            con.Open()
            Using command = CreateCommand(con, sql, args)
                command.ExecuteNonQuery()
            End Using
            con.Close()
        End Using
    End Sub

    ''' <summary>Execute scalar command.</summary>
    ''' <param name="sql">SQL statement.</param>
    ''' <param name="args">Optional query parameters.</param>
    ''' <returns>Result or null is the query generates no result.</returns>
    Friend Function ExecuteScalar(ByVal sql As String, ByVal ParamArray args() As SqlParameter) As Object
        Dim result As Object = Nothing
        Using con As New SqlConnection(ConnectionString)
            con.Open()
            Using command = CreateCommand(con, sql, args)
                result = command.ExecuteScalar()
            End Using
            con.Close()
        End Using
        ' No row and a NULL value both come back as Nothing.
        If result Is Nothing OrElse Convert.IsDBNull(result) Then
            Return Nothing
        End If
        Return result
    End Function

    ''' <summary>Query for a boolean value</summary>
    ''' <param name="sql">SQL statement.</param>
    ''' <param name="args">Optional query parameters.</param>
    Friend Function QueryBoolean(ByVal sql As String, ByVal ParamArray args() As SqlParameter) As Boolean
        ' No row or NULL gives False. Otherwise the value must convert to an integer, and only 1
        ' gives True; a bit column's True converts to 1.
        Dim result = ExecuteScalar(sql, args)
        If result Is Nothing Then
            Return False
        End If
        Return Convert.ToInt32(result) = 1
    End Function

    ''' <summary>Create SqlCommand.</summary>
    ''' <param name="con">Open connection</param>
    ''' <param name="sql">SQL statement</param>
    ''' <param name="args">Optional query parameters.</param>
    Private Function CreateCommand(ByVal con As SqlConnection, sql As String, ByVal ParamArray args() As SqlParameter) As SqlCommand
        Dim command = New SqlCommand(sql, con)
        ' In seconds, longer than the 30-second SqlCommand default.
        command.CommandTimeout = 120
        command.CommandType = CommandType.Text
        ' Args is Nothing when a caller passes Nothing explicitly instead of omitting the
        ' parameters.
        If args IsNot Nothing Then
            For Each arg In args
                ' An SqlParameter can belong to only one command's collection, so parameter
                ' objects must not be reused across calls.
                command.Parameters.Add(arg)
            Next
        End If
        Return command
    End Function

End Class
