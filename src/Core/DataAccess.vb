Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Runs SQL against the connection string "Dialysis" of web.config; values go in as @p0, @p1, ...</summary>
    Friend Module DataAccess
        Private Function NewCommand(ByVal con As NpgsqlConnection, ByVal sql As String, ByVal args() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, con)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("p" & i, If(args(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Private Function NewConnection() As NpgsqlConnection
            Return New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Dialysis").ConnectionString)
        End Function

        ''' <summary>
        ''' Fill opens the closed connection itself and closes it again, so no Open call is needed
        ''' here. The Using blocks dispose of the connection even when the query throws. An empty
        ''' result still returns a table with its columns.
        ''' </summary>
        Function GetTable(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            Dim dt As New DataTable
            Using con As NpgsqlConnection = NewConnection()
                Using da As New NpgsqlDataAdapter(NewCommand(con, sql, args))
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Function Execute(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Using con As NpgsqlConnection = NewConnection()
                con.Open()
                ' Returns the number of rows affected. The Using block closes the connection after
                ' this value is computed.
                Return NewCommand(con, sql, args).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The WHERE text of a Criteria, its fields named by columns; its values are added to args.</summary>
        Function WhereOf(ByVal _criteria As Criteria, ByVal columns As Dictionary(Of String, String), ByVal args As List(Of Object)) As String
            Dim sql As String = ""
            For Each item As Object() In _criteria.Items
                ' The first item opens with WHERE. Each later item is preceded by its join word,
                ' or by AND when that word is empty.
                sql &= If(sql = "", " WHERE ", " " & If(item(3) = "", "AND", item(3)) & " ")
                ' The field is looked up in columns, so a field missing from the dictionary throws
                ' KeyNotFoundException. The placeholder number is args.Count before the add, so
                ' numbering continues after any values the caller already put in args. With two
                ' values already there, the first item gets @p2.
                sql &= columns(item(0)) & " " & item(1) & " @p" & args.Count
                args.Add(item(2))
            Next
            Return sql
        End Function
    End Module
End Namespace
