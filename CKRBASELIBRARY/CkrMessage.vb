''' <summary>
''' Messages for the user. The library has no window, so they go to standard error.
''' </summary>
Public Class CkrMessage
    ''' <summary>
    ''' Shows the exception's message.
    ''' </summary>
    Public Shared Sub ShowErrorMessage(ByVal ex As Exception)
        Console.Error.WriteLine(ex.Message)
    End Sub
End Class
