''' <summary>
''' The stand-in's databases as the tests reach them: through SqlClient for CKRMOT, and straight
''' through PostgreSQL for their own rows. stubs/up must have run.
''' </summary>
Module Db
    Public Const ConnectionStringCom = "Data Source=127.0.0.1,11433;Initial Catalog=CKRCOM;User ID=sa;Password=stand-in"
    Public Const ConnectionStringKei = "Data Source=127.0.0.1,11433;Initial Catalog=CKRKEI;User ID=sa;Password=stand-in"
    Private Const Postgres = "Host=/var/run/postgresql;Username=root;Database=ckrmot"

    ''' <summary>
    ''' The connections open to the stand-in, from any client on this machine.
    ''' </summary>
    Public Function OpenSockets() As Integer
        Return IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = 11433 AndAlso c.State = TcpState.Established)
    End Function

    ''' <summary>
    ''' Empties every table of both databases.
    ''' </summary>
    Public Sub Reset()
        Using con As New NpgsqlConnection(Postgres)
            con.Open()
            Using cmd As New NpgsqlCommand("TRUNCATE ckrcom.kf22, ckrcom.kf23, ckrkei.kf04, ckrkei.kf10, ckrkei.kf71, ckrkei.kf72, ckrkei.kf76, ckrkei.kf80", con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts one row into schema.table from name, value pairs; a number column not named gets 0.
    ''' </summary>
    Public Sub Insert(ByVal Table As String, ByVal ParamArray Pairs() As Object)
        Dim names = Table.Split("."c)
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Using con As New NpgsqlConnection(Postgres)
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT column_name, data_type FROM information_schema.columns WHERE table_schema = @s AND table_name = @t", con)
                cmd.Parameters.AddWithValue("s", names(0))
                cmd.Parameters.AddWithValue("t", names(1))
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        values(reader.GetString(0)) = If(reader.GetString(1) = "integer" OrElse reader.GetString(1) = "bigint", CObj(0), DBNull.Value)
                    End While
                End Using
            End Using
            For i = 0 To Pairs.Length - 1 Step 2
                values(CStr(Pairs(i))) = Pairs(i + 1)
            Next
            Dim columns = values.Keys.ToList()
            Using cmd As New NpgsqlCommand(String.Format("INSERT INTO {0} (""{1}"") VALUES ({2})", Table, String.Join(""", """, columns), String.Join(", ", columns.Select(Function(c, i) "@p" & i))), con)
                For i = 0 To columns.Count - 1
                    cmd.Parameters.AddWithValue("p" & i, values(columns(i)))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Copies the temporary table on the Kei connection that made it into a plain table, and
    ''' returns its number columns row by row, in the order OrderBy gives.
    ''' </summary>
    Public Function Rows(ByVal Kei As COMLIBRARY.DataConnection, ByVal TempTable As String, ByVal OrderBy As String) As List(Of Dictionary(Of String, Long?))
        Dim result As New List(Of Dictionary(Of String, Long?))
        Using con As New NpgsqlConnection(Postgres)
            con.Open()
            Using cmd As New NpgsqlCommand("DROP TABLE IF EXISTS ckrkei.copied", con)
                cmd.ExecuteNonQuery()
            End Using
            Kei.ExecuteNonQuery("SELECT * INTO COPIED FROM " & TempTable)
            Using cmd As New NpgsqlCommand("SELECT * FROM ckrkei.copied ORDER BY " & OrderBy, con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim row As New Dictionary(Of String, Long?)(StringComparer.OrdinalIgnoreCase)
                        For i = 0 To reader.FieldCount - 1
                            Dim value = reader.GetValue(i)
                            If IsDBNull(value) Then
                                row(reader.GetName(i)) = Nothing
                            ElseIf TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Decimal Then
                                row(reader.GetName(i)) = CLng(value)
                            End If
                        Next
                        result.Add(row)
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function
End Module
