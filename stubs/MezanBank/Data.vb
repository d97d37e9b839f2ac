' Stand-in for the MezanBank library's data layer (see Main.vb): one connection to the stand-in
' MariaDB database. The given T-SQL runs as written but for CONVERT with a style, which MariaDB's
' grammar can't take and which is rewritten here.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Public Class clsData
    Private Conn As MySqlConnection

    Friend Sub Open(ByVal Server As String, ByVal DataBase As String)
        Close()
        Dim hostPort() As String = Server.Split(","c)
        Dim b As New MySqlConnectionStringBuilder With {.Server = hostPort(0).Trim, .Database = DataBase, .UserID = "mezan",
            .CharacterSet = "utf8mb4", .SslMode = MySqlSslMode.None}
        If hostPort.Length > 1 Then b.Port = CUInt(hostPort(1))
        Conn = New MySqlConnection(b.ConnectionString)
        Conn.Open()
    End Sub

    Friend Sub Close()
        If Conn IsNot Nothing Then Conn.Dispose()
        Conn = Nothing
    End Sub

    Friend ReadOnly Property IsOpen As Boolean
        Get
            Return Conn IsNot Nothing AndAlso Conn.State = ConnectionState.Open
        End Get
    End Property

    ''' <summary>The server and database of the connection.</summary>
    Public ReadOnly Property Data_LCS As String
        Get
            If Conn Is Nothing Then Return ""
            Return "Server=" & Conn.DataSource & ";Database=" & Conn.Database
        End Get
    End Property

    Public Function Fill_Table(ByVal SQL As String) As DataTable
        Return Table(ToMariaDb(SQL))
    End Function

    Public Function ExecuteNonQuery(ByVal SQL As String) As Integer
        Return Execute(ToMariaDb(SQL))
    End Function

    ''' <summary>CONVERT(varchar, x, 120) and CONVERT(DATETIME, 'text', style) in MariaDB's words.</summary>
    Private Shared Function ToMariaDb(ByVal SQL As String) As String
        SQL = Regex.Replace(SQL, "convert\s*\(\s*varchar\s*,\s*([^,]+?)\s*,\s*120\s*\)", "DATE_FORMAT($1,'%Y-%m-%d %H:%i:%s')", RegexOptions.IgnoreCase)
        Return Regex.Replace(SQL, "convert\s*\(\s*datetime\s*,\s*('[^']*')\s*,\s*\d+\s*\)", "CAST($1 AS DATETIME)", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>The library's own queries: values go in as @p0, @p1, ...</summary>
    Friend Function Table(ByVal SQL As String, ByVal ParamArray Values() As Object) As DataTable
        Dim t As New DataTable
        Using cmd As MySqlCommand = Command(SQL, Values), adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(t)
        End Using
        Return t
    End Function

    Friend Function Execute(ByVal SQL As String, ByVal ParamArray Values() As Object) As Integer
        Using cmd As MySqlCommand = Command(SQL, Values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The first column of the first row; Nothing where there is no row.</summary>
    Friend Function Scalar(ByVal SQL As String, ByVal ParamArray Values() As Object) As Object
        Using cmd As MySqlCommand = Command(SQL, Values)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function Command(ByVal SQL As String, ByVal Values() As Object) As MySqlCommand
        If Not IsOpen Then Throw New InvalidOperationException("The connection to the database is not open.")
        Dim cmd As New MySqlCommand(SQL, Conn)
        For i As Integer = 0 To Values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, Values(i))
        Next
        Return cmd
    End Function
End Class
