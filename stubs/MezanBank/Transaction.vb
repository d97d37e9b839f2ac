' Stand-in for the MezanBank library's transactions (see Main.vb). A transaction is one TR_Id with
' a row (TR_Line) for each account it moves; its rows add up to zero. TR_DF 100 marks it deleted.

Public Class clsTransaction
    Private ReadOnly M As Main
    Public ReadOnly TransByCode As clsTransByCode
    Public ReadOnly Kaid As clsKaid

    Friend Sub New(ByVal owner As Main)
        M = owner
        TransByCode = New clsTransByCode(owner)
        Kaid = New clsKaid(owner)
    End Sub

    ''' <summary>The account's balance, facility and reserve; Flag is taken for the call's form.</summary>
    Public Function GetBalanceDetailed(ByVal AccId As Integer, Optional ByVal Flag As Integer = 0) As clsStructer.Balances
        Dim b As clsStructer.Balances
        b.Balance = CDec(M.Data.Scalar("SELECT COALESCE(SUM(TR_Amount), 0) FROM ECS_Transaction_Today WHERE TR_AccId = @p0 AND TR_DF < 100", AccId))
        Dim t As DataTable = M.Data.Table("SELECT Ma_Faci, Ma_Reserve FROM ECS_Master WHERE Ma_AccId = @p0", AccId)
        If t.Rows.Count > 0 Then
            b.Faci = CDec(t.Rows(0)(0))
            b.Resirve = CDec(t.Rows(0)(1))
        End If
        Return b
    End Function

    ''' <summary>
    ''' The account's history from StartDate (all where it is not a date) to EndDate, at most the
    ''' last MaxRows entries (0: all). Columns: Balance, TDate, Code, CodeDesc, Description, Debit,
    ''' Credit. Row 0 is the current balance, row 1 the balance before the first entry shown, then
    ''' the entries oldest first with the balance after each.
    ''' </summary>
    Public Function GetHistory(ByVal AccId As Long, ByVal StartDate As Object, ByVal EndDate As Object, ByVal English As Boolean, Optional ByVal MaxRows As Integer = 0) As DataTable
        Dim entries As DataTable = M.Data.Table("SELECT TR_Date, TR_Code, " & If(English, "TC_LatinDesc", "TC_Desc") & ", TR_Desc, TR_Amount " &
            "FROM ECS_Transaction_Today LEFT JOIN ECS_TransCodes ON TR_Code = TC_Id WHERE TR_AccId = @p0 AND TR_DF < 100 " &
            "AND (@p1 IS NULL OR TR_Date <= @p1) ORDER BY TR_Date, TR_Line", AccId, If(IsDate(EndDate), CDate(EndDate), CType(DBNull.Value, Object)))
        Dim first As Integer = 0
        If IsDate(StartDate) Then
            While first < entries.Rows.Count AndAlso CDate(entries.Rows(first)(0)) < CDate(StartDate)
                first += 1
            End While
        End If
        If MaxRows > 0 Then first = Math.Max(first, entries.Rows.Count - MaxRows)
        Dim opening As Decimal = 0
        Dim closing As Decimal = 0
        For i As Integer = 0 To entries.Rows.Count - 1
            If i < first Then opening += CDec(entries.Rows(i)(4))
            closing += CDec(entries.Rows(i)(4))
        Next

        Dim t As New DataTable
        t.Columns.Add("Balance", GetType(Decimal))
        t.Columns.Add("TDate", GetType(Date))
        t.Columns.Add("Code", GetType(Integer))
        t.Columns.Add("CodeDesc", GetType(String))
        t.Columns.Add("Description", GetType(String))
        t.Columns.Add("Debit", GetType(Decimal))
        t.Columns.Add("Credit", GetType(Decimal))
        Dim openingDate As Date = If(IsDate(StartDate), CDate(StartDate), If(first < entries.Rows.Count, CDate(entries.Rows(first)(0)), CDate(M.System.Business_Date)))
        t.Rows.Add(closing, CDate(M.System.Business_Date), 0, "", If(English, "Current balance", "الرصيد الحالي"), 0D, 0D)
        t.Rows.Add(opening, openingDate, 0, "", If(English, "Previous balance", "رصيد سابق"), 0D, 0D)
        Dim balance As Decimal = opening
        For i As Integer = first To entries.Rows.Count - 1
            Dim r As DataRow = entries.Rows(i)
            Dim amount As Decimal = CDec(r(4))
            balance += amount
            t.Rows.Add(balance, r(0), r(1), r(2), r(3), Math.Max(-amount, 0D), Math.Max(amount, 0D))
        Next
        Return t
    End Function

    ''' <summary>Debit, credit and balance of each account up to the date given (all where it is not a date).</summary>
    Public Function Fina_GetGeneralLeadger(ByVal ToDate As Object) As DataTable
        Return M.Data.Table("SELECT Ma_AcNum AS AccNum, Ma_Ccy AS Ccy, Ma_Name AS Name, " &
            "SUM(CASE WHEN TR_Amount < 0 THEN -TR_Amount ELSE 0 END) AS Debit, SUM(CASE WHEN TR_Amount > 0 THEN TR_Amount ELSE 0 END) AS Credit, " &
            "SUM(TR_Amount) AS Balance FROM ECS_Transaction_Today INNER JOIN ECS_Master ON TR_AccId = Ma_AccId " &
            "WHERE TR_DF < 100 AND (@p0 IS NULL OR TR_Date <= @p0) GROUP BY Ma_AccId, Ma_AcNum, Ma_Ccy, Ma_Name ORDER BY Ma_AcNum, Ma_Ccy",
            If(IsDate(ToDate), CDate(ToDate), CType(DBNull.Value, Object)))
    End Function

    ''' <summary>Writes a balanced transaction of the items (account, signed amount) and returns its TR_Id.</summary>
    Friend Function Post(ByVal Items As List(Of KeyValuePair(Of Integer, Decimal)), ByVal TrCode As Integer, ByVal Desc As String, ByVal Chq As Long, ByVal Branch As Integer, ByVal FuncId As Integer) As Long
        If Items.Count < 2 Then Throw New ArgumentException("A transaction needs two accounts at least.")
        Dim sum As Decimal = 0
        For Each item In Items
            If item.Value = 0 Then Throw New ArgumentException("An amount is zero.")
            If M.Data.Scalar("SELECT Ma_AccId FROM ECS_Master WHERE Ma_AccId = @p0", item.Key) Is Nothing Then Throw New ArgumentException("Account " & item.Key & " does not exist.")
            sum += item.Value
        Next
        If sum <> 0 Then Throw New ArgumentException("The transaction does not balance: " & sum.ToString)
        Dim trId As Long = CLng(M.Data.Scalar("SELECT COALESCE(MAX(TR_Id), 0) + 1 FROM ECS_Transaction_Today"))
        Dim bDate As Date = CDate(M.System.Business_Date)
        For Each item In Items
            M.Data.Execute("INSERT INTO ECS_Transaction_Today (TR_Id, TR_AccId, TR_Amount, TR_Code, TR_Desc, TR_Chq, TR_Branch, TR_EntryMode, TR_Func, TR_User, TR_Date, TR_Time) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, NOW())",
                trId, item.Key, item.Value, TrCode, Desc, Chq, Branch, M.App, FuncId, M.System.Current_User_Id, bDate)
        Next
        Return trId
    End Function

    ''' <summary>Marks the transactions deleted; an error where none of them is active.</summary>
    Friend Sub Cancel(ByVal Where As String, ByVal Id As Long)
        If M.Data.Execute("UPDATE ECS_Transaction_Today SET TR_DF = 100 WHERE TR_DF < 100 AND " & Where, Id) = 0 Then
            Throw New ArgumentException("No active transaction " & Id & ".")
        End If
    End Sub
End Class

Public Class clsTransByCode
    Private ReadOnly M As Main

    Friend Sub New(ByVal owner As Main)
        M = owner
    End Sub

    ''' <summary>
    ''' Moves Amount from the debit account to the credit account under the transaction code, for
    ''' the branch, and returns the TR_Id. Fee, Desc2, ValueDate, Ref, Flag1 and Flag2 are taken for
    ''' the call's form: the entry takes the business date.
    ''' </summary>
    Public Function Add(ByVal DebitAccId As Integer, ByVal CreditAccId As Integer, ByVal TrCode As Integer, ByVal Amount As Decimal, ByVal Fee As Decimal,
                        ByVal Desc As String, ByVal Desc2 As String, ByVal Chq As Long, ByVal Branch As Integer, ByVal ValueDate As Date,
                        ByVal Ref As Long, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal FuncId As Integer) As Long
        If Amount <= 0 Then Throw New ArgumentException("The amount must be above zero.")
        Dim items As New List(Of KeyValuePair(Of Integer, Decimal)) From {
            New KeyValuePair(Of Integer, Decimal)(DebitAccId, -Amount), New KeyValuePair(Of Integer, Decimal)(CreditAccId, Amount)}
        Return M.Transaction.Post(items, TrCode, Desc, Chq, Branch, FuncId)
    End Function

    Public Sub Delete(ByVal TrId As Long, Optional ByVal Flag1 As Boolean = False, Optional ByVal Flag2 As Boolean = False)
        M.Transaction.Cancel("TR_Id = @p0", TrId)
    End Sub
End Class

''' <summary>A journal entry (Kaid): the items added since Clear, posted as one group.</summary>
Public Class clsKaid
    Private ReadOnly M As Main
    Private ReadOnly Items As New List(Of KeyValuePair(Of Integer, Decimal))

    Friend Sub New(ByVal owner As Main)
        M = owner
    End Sub

    Public Sub Clear()
        Items.Clear()
    End Sub

    ''' <summary>Adds a line: a signed amount (credit positive) on the account. The other arguments are taken for the call's form.</summary>
    Public Sub Add_Item(ByVal AccId As Integer, ByVal Amount As Decimal, ByVal Desc As String, ByVal Chq As Long, ByVal Ref As Long, ByVal Fee As Decimal,
                        ByVal ValueDate As Date, ByVal Desc2 As String, ByVal Flag As Integer)
        Items.Add(New KeyValuePair(Of Integer, Decimal)(AccId, Amount))
    End Sub

    ''' <summary>Posts the lines under the transaction code for the branch and returns the group's id (TG_Id).</summary>
    Public Function Kaid_Add(ByVal Desc As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Flag3 As Boolean, ByVal Branch As Integer,
                             ByVal Chq As Long, ByVal TrCode As Integer, ByVal FuncId As Integer) As Long
        Dim trId As Long = M.Transaction.Post(Items, TrCode, Desc, Chq, Branch, FuncId)
        M.Data.Execute("INSERT INTO ECS_Transaction_Group (TG_TrId, TG_Desc) VALUES (@p0, @p1)", trId, Desc)
        Return CLng(M.Data.Scalar("SELECT LAST_INSERT_ID()"))
    End Function

    Public Sub Kaid_Delete(ByVal KaidId As Long)
        M.Transaction.Cancel("TR_Id IN (SELECT TG_TrId FROM ECS_Transaction_Group WHERE TG_Id = @p0)", KaidId)
    End Sub
End Class
