' Stand-in for the MezanBank library's accounts (see Main.vb).

Public Class clsAccount
    Private ReadOnly M As Main
    Public ReadOnly Renritix As clsRenritix

    Friend Sub New(ByVal owner As Main)
        M = owner
        Renritix = New clsRenritix(owner)
    End Sub

    ''' <summary>The account's id by its number, in the currency given (0: any); 0 where none is found.</summary>
    Public Function Get_Acc_Id(ByVal AcNum As String, Optional ByVal Ccy As Integer = 0) As Integer
        Dim v As Object = M.Data.Scalar("SELECT Ma_AccId FROM ECS_Master WHERE Ma_AcNum = @p0 AND (@p1 = 0 OR Ma_Ccy = @p1) ORDER BY Ma_AccId LIMIT 1", Trim(AcNum), Ccy)
        If v Is Nothing Then Return 0
        Return CInt(v)
    End Function

    ''' <summary>How many active notes stand on the account.</summary>
    Public Function Get_Nots_Count(ByVal AccId As Integer) As Integer
        Return CInt(M.Data.Scalar("SELECT COUNT(*) FROM ECS_Notes WHERE NT_AccId = @p0 AND NT_Active = 1", AccId))
    End Function

    ''' <summary>Writes the account's newest signature picture to the file named.</summary>
    Public Sub Get_Signature(ByVal AccId As Integer, ByVal FileName As String)
        Dim img As Object = M.Data.Scalar("SELECT SG_Image FROM ECS_Signatures WHERE SG_AccId = @p0 ORDER BY SG_Id DESC LIMIT 1", AccId)
        If img Is Nothing Then Throw New IO.FileNotFoundException("The account has no signature.")
        IO.File.WriteAllBytes(FileName, CType(img, Byte()))
    End Sub

    Public Function Get_Signature_Id(ByVal AccId As Integer) As Long
        Return CLng(M.Data.Scalar("SELECT COALESCE(MAX(SG_Id), 0) FROM ECS_Signatures WHERE SG_AccId = @p0", AccId))
    End Function

    ''' <summary>Whether the account's attribute at Pos (1 = first) is set ("1").</summary>
    Public Function Get_Account_Attrib(ByVal AccId As Integer, ByVal Pos As Integer) As Boolean
        Dim a As Object = M.Data.Scalar("SELECT MA_Renritix_Attrib FROM ECS_Master WHERE Ma_AccId = @p0", AccId)
        Return Mid(If(a, "").ToString, Pos, 1) = "1"
    End Function
End Class

''' <summary>The SMS service's side of the accounts.</summary>
Public Class clsRenritix
    Private ReadOnly M As Main
    Private Shared ReadOnly Rnd As New Random

    Friend Sub New(ByVal owner As Main)
        M = owner
    End Sub

    ''' <summary>The account's SMS code, made anew when IsNew or when it has none; "" for no account.</summary>
    Public Function Get_Random_SMS_Code(ByVal AccId As Long, ByVal IsNew As Boolean, ByVal Length As Integer) As String
        Dim t As DataTable = M.Data.Table("SELECT MA_Renritix_Code FROM ECS_Master WHERE Ma_AccId = @p0", AccId)
        If t.Rows.Count = 0 Then Return ""
        Dim code As String = t.Rows(0)(0).ToString.Trim
        If IsNew OrElse code = "" Then
            code = ""
            For i As Integer = 1 To Length
                code &= Rnd.Next(10).ToString
            Next
            M.Data.Execute("UPDATE ECS_Master SET MA_Renritix_Code = @p1 WHERE Ma_AccId = @p0", AccId, code)
        End If
        Return code
    End Function

    ''' <summary>Accounts of the mobile number and SMS id: id, number, currency, its name, name, Latin name, birth date.</summary>
    Public Function Get_Acc_From_Mobile(ByVal Mobile As String, ByVal RenritixId As String) As DataTable
        Return M.Data.Table("SELECT Ma_AccId, Ma_AcNum, Ma_Ccy, CCY_Desc, Ma_Name, MN_LatinName, Ma_BDate FROM ECS_Master " &
            "LEFT JOIN ECS_Currency ON Ma_Ccy = CCY_Id LEFT JOIN ECS_Master_Names ON Ma_AccId = MN_Acc_Id " &
            "WHERE Ma_Mobile = @p0 AND MA_Renritix_Id = @p1 ORDER BY Ma_AccId", Mobile, RenritixId)
    End Function

    ''' <summary>
    ''' The account's last Count transactions, newest first, as "yyyy/MM/dd^amount^+" (credit) or "-"
    ''' (debit) joined by "|". Flag 1 keeps credits, 2 debits; Tr keeps one transaction code.
    ''' </summary>
    Public Function GetLast_Trans(ByVal AccId As Long, ByVal Flag As Integer, ByVal Count As Integer, ByVal Tr As Integer) As String
        Dim t As DataTable = M.Data.Table("SELECT TR_Date, TR_Amount FROM ECS_Transaction_Today WHERE TR_AccId = @p0 AND TR_DF < 100 " &
            "AND (@p1 = 0 OR (@p1 = 1 AND TR_Amount > 0) OR (@p1 = 2 AND TR_Amount < 0)) AND (@p3 = 0 OR TR_Code = @p3) " &
            "ORDER BY TR_Line DESC LIMIT @p2", AccId, Flag, Count, Tr)
        Dim rows As New List(Of String)
        For Each r As DataRow In t.Rows
            Dim amount As Decimal = CDec(r(1))
            rows.Add(Format(CDate(r(0)), "yyyy/MM/dd") & "^" & Math.Abs(amount).ToString & "^" & If(amount > 0, "+", "-"))
        Next
        Return String.Join("|", rows)
    End Function

    ''' <summary>Transactions after Last_Tr on accounts that have a mobile number, oldest first.</summary>
    Public Function Get_Transacion_for_SMS(ByVal Last_Tr As Long) As DataTable
        Return M.Data.Table("SELECT TR_Id, TR_Date, Ma_AcNum, Ma_Ccy, Ma_Name, Ma_Mobile, TR_Amount, TR_Code, TR_Desc " &
            "FROM ECS_Transaction_Today INNER JOIN ECS_Master ON TR_AccId = Ma_AccId " &
            "WHERE TR_Id > @p0 AND TR_DF < 100 AND COALESCE(Ma_Mobile, '') <> '' ORDER BY TR_Id, TR_Line", Last_Tr)
    End Function
End Class
