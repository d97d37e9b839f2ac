Imports System.Net.Sockets
Imports MySqlConnector
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCaseOrderer("SelleVik.Tests.ByName", "SelleVik.Tests")>

''' <summary>Runs the tests of a class in the order of their names.</summary>
Public Class ByName
    Implements ITestCaseOrderer
    Public Function OrderTestCases(Of T As ITestCase)(testCases As IEnumerable(Of T)) As IEnumerable(Of T) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(c) c.TestMethod.Method.Name)
    End Function
End Class

''' <summary>
''' The program as the branch runs it: a fresh stand-in database (stubs/mariadb.sh) and log, the trust file
''' in the working folder, and the application's own main form on a thread with its message loop,
''' listening on Port. Db is a second connection for putting data in and reading rows back.
''' </summary>
Public Class Branch
    Implements IDisposable
    Public Const Port As Integer = 7891
    Public Const DbName As String = "SelleVikTest"
    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "sellevik-tests")
    Public ReadOnly Db As New MySqlConnection("Server=localhost;Database=" & DbName & ";User ID=mezan;CharacterSet=utf8mb4;SslMode=None")
    Public Form As SelleVik.frmMain
    Public ReadOnly UI As Thread

    Public Sub New()
        Run("bash", Path.Combine(Root, "stubs", "mariadb.sh") & " " & DbName)
        Dim logs As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dordanor", "Renritix", "Log")
        If Directory.Exists(logs) Then Array.ForEach(Directory.GetFiles(logs, "Zgl_*-" & DbName & "-*.log"), AddressOf File.Delete)
        Directory.CreateDirectory(Work)
        Environment.CurrentDirectory = Work
        File.WriteAllText("firewall", "firewall=off" & vbLf)
        Db.Open()
        SelleVik.modGlobal.Cmd_Server = "localhost"
        SelleVik.modGlobal.Cmd_Database = DbName
        SelleVik.modGlobal.Cmd_Port = Port
        Dim started As New ManualResetEvent(False)
        UI = New Thread(Sub()
                            Form = SelleVik.My.MyProject.Forms.frmMain
                            AddHandler Form.Shown, Sub() started.Set()
                            Application.Run(Form)
                        End Sub)
        UI.SetApartmentState(ApartmentState.STA)
        UI.Start()
        If Not started.WaitOne(60000) Then Throw New TimeoutException("The main form did not start.")
    End Sub

    Private Shared Function FindRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(d, "stubs"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    Public Shared Sub Run(ByVal program As String, ByVal args As String)
        Using p As Process = Process.Start(New ProcessStartInfo(program, args) With {.UseShellExecute = False})
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(program & " " & args & " failed: " & p.ExitCode)
        End Using
    End Sub

    ''' <summary>Runs program code on the form's thread, where the program runs it.</summary>
    Public Function OnUI(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    ''' <summary>A command on Db with its values as @p0, @p1, ...</summary>
    Private Function Command(ByVal statement As String, ByVal values() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(statement, Db)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    Public Function Sql(ByVal statement As String, ByVal ParamArray values() As Object) As Integer
        Using cmd As MySqlCommand = Command(statement, values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The first value of the query as text; Nothing where there is no row.</summary>
    Public Function Value(ByVal query As String, ByVal ParamArray values() As Object) As String
        Using cmd As MySqlCommand = Command(query, values)
            Dim v As Object = cmd.ExecuteScalar()
            Return If(v Is Nothing, Nothing, v.ToString)
        End Using
    End Function

    ''' <summary>Waits up to ten seconds for the condition.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If condition() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>The day's log file, each line decoded.</summary>
    Public Function LogLines() As String()
        Dim f As String = SelleVik.modGlobal.Log_Path & "Zgl_localhost-" & DbName & "-" & Format(Now, "yyyy-MM-dd") & ".log"
        Using r As New StreamReader(New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) SelleVik.modOthers.Resecret(l)).ToArray
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If UI.IsAlive Then Form.BeginInvoke(Sub() Application.ExitThread())
        Db.Close()
    End Sub
End Class

<CollectionDefinition("Branch")>
Public Class BranchCollection
    Implements ICollectionFixture(Of Branch)
End Class

''' <summary>A remote branch's connection: orders go Secret-encoded and end with &lt;EOM&gt;.</summary>
Public Class Remote
    Implements IDisposable
    Private Shared LastOrder As Integer
    Public ReadOnly Client As TcpClient
    Public ReadOnly Greeting As String

    Public Sub New(Optional ByVal port As Integer = Branch.Port)
        Client = New TcpClient("127.0.0.1", port)
        Client.ReceiveTimeout = 20000
        Greeting = Text.Encoding.Default.GetString(Receive())
    End Sub

    ''' <summary>Reads up to and with the next &lt;EOM&gt;; what the peer sent before it closed where it did.</summary>
    Public Function Receive() As Byte()
        Dim got As New List(Of Byte)
        Dim b(0) As Byte
        Do
            If Client.GetStream.Read(b, 0, 1) = 0 Then Return got.ToArray
            got.Add(b(0))
        Loop Until got.Count >= 5 AndAlso Text.Encoding.ASCII.GetString(got.ToArray, got.Count - 5, 5) = "<EOM>"
        Return got.ToArray
    End Function

    Public Sub Send(ByVal raw As String)
        Dim bytes() As Byte = Text.Encoding.Default.GetBytes(raw)
        Client.GetStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>A new order id: at least 14 characters, bank 001 at characters 12 to 14.</summary>
    Public Shared Function NewOrderId() As String
        Return "00000000000001" & Interlocked.Increment(LastOrder).ToString("000000")
    End Function

    ''' <summary>The request of user 7 of branch 9, from this branch (5) of bank 1 unless From says otherwise.</summary>
    Public Shared Function Request(ByVal cmd As String, ByVal args() As String, Optional ByVal From As String = "5!1", Optional ByVal id As String = Nothing) As String
        Return If(id, NewOrderId()) & "^" & Format(Today, "yyyy/MM/dd") & "^SG|7|9|" & From & "-" & cmd & "|" & String.Join("|", args)
    End Function

    Public Function Order(ByVal cmd As String, ByVal ParamArray args() As String) As String
        Return Ask(Request(cmd, args))
    End Function

    ''' <summary>Sends the request; the reply as it came, without its &lt;EOM&gt;.</summary>
    Public Function AskRaw(ByVal request As String) As Byte()
        Send(SelleVik.modOthers.Secret(request) & "<EOM>")
        Dim reply() As Byte = Receive()
        Assert.Equal("<EOM>", Text.Encoding.ASCII.GetString(reply, reply.Length - 5, 5))
        Return reply.Take(reply.Length - 5).ToArray
    End Function

    ''' <summary>Sends the request and decodes the reply.</summary>
    Public Function Ask(ByVal request As String) As String
        Return SelleVik.modOthers.Resecret(Text.Encoding.Default.GetString(AskRaw(request)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class
