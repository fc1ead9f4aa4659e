''' <summary>
''' One database session. The SqlConnection opens at the first ExecuteNonQuery and stays open, so
''' local temporary tables made by one statement are there for the next.
''' </summary>
Public Class DataConnection
    Private m_Connection As SqlConnection

    Public Sub New(ByVal ConnectionString As String)
        m_Connection = New SqlConnection(ConnectionString)
    End Sub

    ''' <summary>
    ''' Runs Sql and returns the rows affected. A connection failure is thrown here, to the caller.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal Sql As String) As Integer
        If m_Connection.State = ConnectionState.Closed Then
            m_Connection.Open()
        End If
        Using cmd As New SqlCommand(Sql, m_Connection)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Closes the connection; the session's local temporary tables go with it.
    ''' </summary>
    Public Sub Close()
        m_Connection.Close()
    End Sub
End Class
