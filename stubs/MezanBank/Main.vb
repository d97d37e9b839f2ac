' Stand-in for the bank's MezanBank library, which is the maker's and is not served here. It holds
' only the members that SelleVik calls, each doing the plain work on the stand-in database
' (MariaDB, see stubs/mezan_schema.sql). Amounts are signed: a credit is positive, a debit negative.

''' <summary>The library's entry point: one connection, the calling application and its parts.</summary>
Public Class Main
    ''' <summary>The application id that entries are written under (TR_EntryMode).</summary>
    Public App As Integer
    Public ReadOnly Data As clsData
    Public ReadOnly System As clsSystem
    Public ReadOnly Account As clsAccount
    Public ReadOnly Cheque As clsCheque
    Public ReadOnly Currency As clsCurrency
    Public ReadOnly Clearans As clsClearans
    Public ReadOnly Transaction As clsTransaction

    Public Sub New()
        Data = New clsData
        System = New clsSystem(Me)
        Account = New clsAccount(Me)
        Cheque = New clsCheque(Me)
        Currency = New clsCurrency(Me)
        Clearans = New clsClearans(Me)
        Transaction = New clsTransaction(Me)
    End Sub
End Class

Public Class clsStructer
    Public Structure Balances
        Public Balance As Decimal
        Public Faci As Decimal
        Public Resirve As Decimal
    End Structure
End Class

Public Class clsSystem
    Private ReadOnly M As Main
    Private UserId As Long

    Friend Sub New(ByVal owner As Main)
        M = owner
    End Sub

    ''' <summary>Server is a host name, or "host,port" as SQL Server writes it.</summary>
    Public Sub OpenConnection(ByVal Server As String, ByVal DataBase As String)
        M.Data.Open(Server, DataBase)
    End Sub

    Public Sub CloseConnection()
        M.Data.Close()
        UserId = 0
    End Sub

    ''' <summary>Raises an error where the user and password don't match.</summary>
    Public Sub Login(ByVal UserName As String, ByVal Password As String, Optional ByVal Station As String = "")
        Dim id As Object = M.Data.Scalar("SELECT US_Id FROM ECS_Users WHERE US_LoginName = @p0 AND US_Password = @p1 AND Us_IsDeleted = 0", UserName, Password)
        If id Is Nothing Then Throw New UnauthorizedAccessException("Wrong user name or password: " & UserName)
        UserId = CLng(id)
    End Sub

    ''' <summary>The bank library's advanced mode; nothing in this stand-in depends on it.</summary>
    Public Sub OpenAdvance(ByVal Code As String)
    End Sub

    ''' <summary>0 until a user has logged in on an open connection.</summary>
    Public ReadOnly Property Current_User_Id As Long
        Get
            If Not M.Data.IsOpen Then Return 0
            Return UserId
        End Get
    End Property

    Public Function SystemValue_Get(ByVal Name As String) As String
        Dim v As Object = M.Data.Scalar("SELECT SV_Value FROM ECS_System_Values WHERE SV_Name = @p0", Name)
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return v.ToString.Trim
    End Function

    ''' <summary>Changes a system value; an unknown name raises an error.</summary>
    Public Sub SystemValue_Set(ByVal Name As String, ByVal Value As String)
        ' The connection counts matched rows, so an unchanged value still counts 1.
        If M.Data.Execute("UPDATE ECS_System_Values SET SV_Value = @p1 WHERE SV_Name = @p0", Name, Value) = 0 Then
            Throw New ArgumentException("Unknown system value: " & Name)
        End If
    End Sub

    ''' <summary>The business date as yyyy/MM/dd.</summary>
    Public ReadOnly Property Business_Date As String
        Get
            Return Format(CDate(SystemValue_Get("Sys_BusinessDate")), "yyyy/MM/dd")
        End Get
    End Property

    Public ReadOnly Property Branch_Id As Integer
        Get
            Return CInt(Val(SystemValue_Get("Sys_BranchNum")))
        End Get
    End Property

    Public ReadOnly Property Branch_Name As String
        Get
            Return SystemValue_Get("Sys_BranchName")
        End Get
    End Property

    Public ReadOnly Property Branch_Type As String
        Get
            Return SystemValue_Get("Sys_BranchType")
        End Get
    End Property

    Public ReadOnly Property Bank_Id As Integer
        Get
            Return CInt(Val(SystemValue_Get("Sys_BankNum")))
        End Get
    End Property

    Public ReadOnly Property Bank_Name As String
        Get
            Return SystemValue_Get("Sys_BankName")
        End Get
    End Property

    Public ReadOnly Property Version As String
        Get
            Return GetType(Main).Assembly.GetName().Version.ToString
        End Get
    End Property

    Public Function Get_ServerDateTime() As Date
        Return CDate(M.Data.Scalar("SELECT NOW()"))
    End Function
End Class

Public Class clsCheque
    Private ReadOnly M As Main

    Friend Sub New(ByVal owner As Main)
        M = owner
    End Sub

    ''' <summary>The state of a cheque of the account; 0 where the cheque is not known.</summary>
    Public Function GetChqState(ByVal AccId As Integer, ByVal ChqNum As Long) As Integer
        Dim v As Object = M.Data.Scalar("SELECT CH_State FROM ECS_Cheques WHERE CH_AccId = @p0 AND CH_Num = @p1", AccId, ChqNum)
        If v Is Nothing Then Return 0
        Return CInt(v)
    End Function
End Class

Public Class clsCurrency
    Private ReadOnly M As Main

    Friend Sub New(ByVal owner As Main)
        M = owner
    End Sub

    Public Function Get_Format(ByVal Ccy As Integer) As String
        Return CStr(If(M.Data.Scalar("SELECT COALESCE(CCY_Format, '') FROM ECS_Currency WHERE CCY_Id = @p0", Ccy), ""))
    End Function

    Public Function Get_Power(ByVal Ccy As Integer) As Long
        Return CLng(If(M.Data.Scalar("SELECT COALESCE(CCY_Power, 0) FROM ECS_Currency WHERE CCY_Id = @p0", Ccy), 0))
    End Function
End Class

Public Class clsClearans
    Private ReadOnly M As Main

    Friend Sub New(ByVal owner As Main)
        M = owner
    End Sub

    ''' <summary>The sum of the account's cheques still in clearing (CL_State 0).</summary>
    Public Function GetClearanceSum(ByVal AccId As Integer) As Decimal
        Return CDec(M.Data.Scalar("SELECT COALESCE(SUM(CL_Amount), 0) FROM ECS_Clearance WHERE CL_AccId = @p0 AND CL_State = 0", AccId))
    End Function
End Class
