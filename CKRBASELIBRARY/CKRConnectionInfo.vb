''' <summary>
''' The connection strings of the Com and Kei databases. The program that uses the library sets
''' them, as it would at its login.
''' </summary>
Public Class CKRConnectionInfo
    Public Shared Property ConnectionStringCom As String
    Public Shared Property ConnectionStringKei As String

    ''' <summary>
    ''' The Initial Catalog of ConnectionStringCom, so three-part names on the Kei connection name
    ''' the database that the Com connection opens.
    ''' </summary>
    Public Shared ReadOnly Property InitialDatabaseCom As String
        Get
            Return New SqlConnectionStringBuilder(ConnectionStringCom).InitialCatalog
        End Get
    End Property
End Class
