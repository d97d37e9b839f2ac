Imports SevenZip

Module modMezan
    ''' <summary>
    ''' Shared by the whole module. Get_Cust_Info and Get_Chq_State set it to 0, and GetSgin sets it
    ''' to 1 only after its account check passes. It therefore reflects the most recent of these
    ''' calls, and a failed GetSgin leaves the earlier value in place.
    ''' </summary>
    Public DataResultType As Integer
    Public App_Id As Int32 = 10
    ''' <summary>
    ''' Declared without a type, so each is an Object. Nothing in this module assigns them, yet
    ''' Get_Acc_Info and Get_Server_Info place them in their replies, where an unassigned one joins
    ''' in as an empty field.
    ''' </summary>
    Public RemoteActive, ServerDate, EOD_State, Mezan_Bank_Version
    ''' <summary>
    ''' Replies "OK001_" followed by the caret-joined record from Get_Acc_Info, or with CheckAcc's
    ''' "Error_9x|..." text when the account is missing, blocked or not allowed.
    ''' </summary>
    Public Function Get_Cust_Info(ByVal AcNum As String, ByVal CCY As Integer, ByVal UserId As Long, ByVal isHQ As Boolean) As String
        ' Any failure, including the exception Get_Acc_Info rethrows, falls through to the Err
        ' check below instead of leaving the function.
        On Error Resume Next

        OpenConnection()
        DataResultType = 0
        Dim Res As String = ""
        Dim AccId As Integer = 0
        Dim ErrDesc As String = ""
        Dim R As Boolean = CheckAcc(AcNum, CCY, isHQ, AccId, ErrDesc)
        If R = False Then
            Res = ErrDesc
        Else
            Res = "OK001_" & Get_Acc_Info(AccId, isHQ)
        End If


        If Err.Number = 0 Then
        Else
            ' A reply that already starts with "Error_" keeps its own code; otherwise the raised
            ' error becomes the reply. Example: if Get_Acc_Info throws on the OK line, Res is
            ' still "", so the reply becomes "Error_" plus Err.Number, "|" and Err.Description.
            If Left(Res, 6) <> "Error_" Then Res = "Error_" & Err.Number & "|" & Err.Description
        End If
        Return Res

    End Function

    ''' <summary>
    ''' On success the reply is a file path rather than an "OK" string, which is why DataResultType
    ''' is switched to 1 below. A failed account check instead returns CheckAcc's error text.
    ''' </summary>
    Public Function GetSgin(ByVal AcNum As String, ByVal CCY As Integer, ByVal UserId As Long, ByVal CompressFlag As Integer, ByVal isHQ As Boolean) As String
        On Error Resume Next

        OpenConnection()
        Dim Res As String = ""
        Dim AccId As Integer = 0
        Dim ErrDesc As String = ""
        Dim R As Boolean = CheckAcc(AcNum, CCY, isHQ, AccId, ErrDesc)
        If R = False Then
            Res = ErrDesc
        Else
            DataResultType = 1
            Err.Clear()
            ' Example: AcNum "1234" gives RMTs_1234.jpg in the folder named by the Temp
            ' environment variable, so repeated calls for one account reuse one file name.
            Dim FileName As String = Environ("Temp") & "\RMTs_" & AcNum & ".jpg"
            ' Removes a file left by an earlier call; when none exists, Kill raises and On Error
            ' Resume Next moves on.
            Kill(FileName)
            Mezan.Account.Get_Signature(AccId, FileName)
            CompressPic(FileName)
            ' No Err check follows, so the path is the reply whenever the account check passed,
            ' whatever the three steps above raised.
            Res = FileName

        End If


        Return Res

    End Function
    ''' <summary>
    ''' Replies "OK004_" plus the number GetChqState returns for this cheque on the resolved
    ''' account.
    ''' </summary>
    Public Function Get_Chq_State(ByVal AcNum As String, ByVal CCY As Integer, ByVal Chq As Integer, ByVal isHQ As Boolean) As String
        On Error Resume Next

        OpenConnection()
        DataResultType = 0
        Dim Res As String = ""
        Dim AccId As Integer = 0
        Dim ErrDesc As String = ""
        Dim R As Boolean = CheckAcc(AcNum, CCY, isHQ, AccId, ErrDesc)
        If R = False Then
            Res = ErrDesc
        Else
            ' Drops any error left over from OpenConnection or CheckAcc, so only the cheque lookup
            ' can turn the reply into an error.
            Err.Clear()
            Dim v As Integer = Mezan.Cheque.GetChqState(AccId, Chq)

            Res = "OK004_" & v
        End If


        If Err.Number = 0 Then
        Else

            ' Unlike Get_Cust_Info, this overwrites any reply once Err is set, including
            ' CheckAcc's error text.
            Res = "Error_" & Err.Number & "|" & Err.Description

        End If
        Return Res

    End Function
    ''' <summary>
    ''' Lists users who are not new, not deleted and not the admin login, and who hold at least one
    ''' permission whose function id starts with RMT. The GROUP BY over the derived table collapses
    ''' a user with several such permissions into one row, ordered by id.
    ''' </summary>
    Public Function Get_User_List()
        Dim Res As String = "OK010_"
        Dim SQL As String = "SELECT US_Id,Us_Name FROM(SELECT ECS_Users.US_Id,ECS_Users.Us_Name " & _
                               "FROM ECS_Users INNER JOIN ECS_User_Permission ON ECS_Users.US_Id = ECS_User_Permission.UP_User_Id WHERE(ECS_Users.Us_New = 0)AND(ECS_Users.Us_IsDeleted = 0)AND(ECS_Users.US_LoginName <> N'admin')AND(ECS_User_Permission.UP_Function_Id LIKE N'RMT%'))AS derivedtbl_1 " & _
                                "GROUP BY US_Id,Us_Name ORDER BY US_Id"
        Try

            Dim UserT As DataTable = Mezan.Data.Fill_Table(SQL)
            For i As Int16 = 0 To UserT.Rows.Count - 1
                ' Each user adds "id^name|", so two users give "OK010_1^A|2^B|" with a trailing
                ' pipe, and no users leave just "OK010_".
                Res &= FixNull(UserT.Rows(i).Item(0).ToString()) & "^" & FixNull(UserT.Rows(i).Item(1).ToString()) & "|"
            Next
        Catch ex As Exception
            ' The partial list built so far is discarded.
            Res = "Error_8000|" & ex.Message
        End Try

        Return Res
    End Function
    ''' <summary>
    ''' Posts Amount from the RMT_Waseet_IN account into the customer's account. It then writes one
    ''' RMT_Trans_Jornal row with Func 21 that holds both the local TrId and the caller's Remote_Tr.
    ''' </summary>
    Public Function Cach_Add_Down(ByVal AcNum As String, ByVal CCY As Integer, ByVal Amount As Decimal, ByVal ChqType As Integer, ByVal Chq As Integer, ByVal Desc As String, ByVal Remote_Tr As Long, ByVal Brn As Integer, ByVal UsrId As Integer, ByVal isHQ As Boolean) As String
        On Error Resume Next
        OpenConnection()
        Dim Res As String = ""
        Dim AccId As Integer = 0
        Dim ErrDesc As String = ""
        Dim R As Boolean = CheckAcc(AcNum, CCY, isHQ, AccId, ErrDesc)
        If R = False Then
            Res = ErrDesc
        Else
            Err.Clear()

            Dim RMT_Waseet As Integer = Mezan.Account.Get_Acc_Id(RMT_Waseet_IN)
            ' A customer with any notes on the account is refused with Error_92 before anything is
            ' posted.
            Dim ResulteNot As Integer = Mezan.Account.Get_Nots_Count(AccId)
            If ResulteNot = 0 Then
                Dim TrId As Integer
                If ChqType = 1 Then
                    TrId = Mezan.Transaction.TransByCode.Add(RMT_Waseet, AccId, 5, Amount, 0, Desc, "", 0, Brn, Date.MinValue, 0, False, False, 1604)
                Else
                    TrId = Mezan.Transaction.TransByCode.Add(RMT_Waseet, AccId, 5, Amount, 0, Desc, "", 0, Brn, Date.MinValue, 0, False, False, 1604)
                End If
                ' Set before the checks below, which replace it on any failure, so "OK120_" plus
                ' the new id survives only when both the posting and the journal insert succeed.
                Res = "OK120_" & TrId

                ' A zero TrId with no raised error also counts as a failure.
                If Err.Number = 0 And TrId <> 0 Then
                    Dim SQLJ As String = "INSERT INTO RMT_Trans_Jornal (Func, Brn, L_Trans_Id, R_Trans_Id, Bu_Date, User_Id,State,Side,R_AccId, Amount,IsChq,Chq)"
                    ' Values are concatenated in as literals. With Brn 3, TrId 812, Remote_Tr 55,
                    ' UsrId 7, AccId 40 and Amount 150, the row gets Func 21, State 1, Side 'R'
                    ' and the business date in quotes. ChqType and Chq land in the IsChq and Chq
                    ' columns.
                    SQLJ = SQLJ & " VALUES(21, " & Brn & ", " & TrId & ", " & Remote_Tr & ",'" & Mezan.System.Business_Date & "'," & UsrId & ",1,'R'," & AccId & "," & Amount & "," & ChqType & "," & Chq & ")"


                    Mezan.Data.ExecuteNonQuery(SQLJ)
                    If Err.Number <> 0 Then ' without its journal row the posting is undone
                        Res = "Error_" & Err.Number & "|" & Err.Description
                        Mezan.Transaction.TransByCode.Delete(TrId, True, False)
                    End If
                Else
                    Dim ErrMsg As Object = Err.Description
                    ' When Add returned 0 without raising, Err.Description is empty, so a fixed
                    ' Arabic message is used and the reply reads "Error_0|" plus that message.
                    If ErrMsg = "" Then
                        ErrMsg = "لم يتم تنفيذ العملية"
                    End If

                    Res = "Error_" & Err.Number & "|" & ErrMsg
                End If
            Else
                ' Uses the same code CheckAcc returns for a disallowed account, but with its own
                ' message naming the notes as the cause.
                Res = "Error_92|لا يمكن إجراء عمليات لهذا الزبون. بسبب وجود ملاحظات عليه"

            End If


        End If
        Return Res
    End Function
    ''' <summary>
    ''' Deletes the local transaction and, only if that raised nothing, sets State 100 on every
    ''' journal row whose L_Trans_Id matches.
    ''' </summary>
    Public Function Cach_Delete_Down(ByVal TrId As Integer) As String
        ' Called before On Error Resume Next, so a failure to open the connection propagates to
        ' the caller instead of becoming an "Error_" reply.
        OpenConnection()
        On Error Resume Next
        Err.Clear()
        Mezan.Transaction.TransByCode.Delete(TrId, True, False)

        Dim Res As String = "OK121_"
        If Err.Number = 0 Then

            Dim SQLJ As String = "UPDATE RMT_Trans_Jornal Set State=100 WHERE (L_Trans_Id = " & TrId & ")"
            ' The update's outcome is not checked; the reply stays "OK121_" once the delete has
            ' succeeded.
            Mezan.Data.ExecuteNonQuery(SQLJ)
        Else
            Dim desc As Object = Err.Description
            If desc = "" Then
                desc = "لم يتم تنفيذ العملية"
            End If

            Res = "Error_" & Err.Number & "|" & desc
        End If
        Return Res
    End Function
    ''' <summary>
    ''' Mirrors Cach_Add_Down in the other direction. The customer's account is the first account
    ''' passed to Add and RMT_Waseet the second, with code 3, and the journal row carries Func 31
    ''' and no cheque columns.
    ''' </summary>
    Public Function Cach_Add_Up(ByVal AcNum As String, ByVal CCY As Integer, ByVal Amount As Decimal, ByVal Desc As String, ByVal Remote_Tr As Long, ByVal Brn As Integer, ByVal UsrId As Integer, ByVal isHQ As Boolean) As String
        On Error Resume Next
        OpenConnection()
        Dim Res As String = ""
        Dim AccId As Integer = 0
        Dim ErrDesc As String = ""
        Dim R As Boolean = CheckAcc(AcNum, CCY, isHQ, AccId, ErrDesc)
        If R = False Then
            Res = ErrDesc
        Else
            Err.Clear()

            Dim RMT_Waseet As Integer = Mezan.Account.Get_Acc_Id(RMT_Waseet_IN)
            Dim ResulteNot As Integer = Mezan.Account.Get_Nots_Count(AccId)
            If ResulteNot = 0 Then
                ' Held as an Object, so the TrId <> 0 test and the string building below go
                ' through late-bound conversion.
                Dim TrId As Object = Mezan.Transaction.TransByCode.Add(AccId, RMT_Waseet, 3, Amount, 0, Desc, "", 0, Brn, Date.MinValue, 0, False, False, 1604)
                Res = "OK130_" & TrId

                If Err.Number = 0 And TrId <> 0 Then
                    Dim SQLJ As String = "INSERT INTO RMT_Trans_Jornal (Func, Brn, L_Trans_Id, R_Trans_Id, Bu_Date, User_Id,State,Side,R_AccId, Amount)"
                    SQLJ = SQLJ & " VALUES(31, " & Brn & ", " & TrId & ", " & Remote_Tr & ",'" & Mezan.System.Business_Date & "'," & UsrId & ",1,'R'," & AccId & "," & Amount & ")"
                    Mezan.Data.ExecuteNonQuery(SQLJ)
                    If Err.Number <> 0 Then ' without its journal row the posting is undone
                        Res = "Error_" & Err.Number & "|" & Err.Description
                        Mezan.Transaction.TransByCode.Delete(TrId, True, False)
                    End If
                Else
                    Dim ErrMsg As Object = Err.Description
                    If ErrMsg = "" Then
                        ErrMsg = "لم يتم تنفيذ العملية"
                    End If

                    Res = "Error_" & Err.Number & "|" & ErrMsg
                End If
                ' Checked after the posting attempt. When RMT_Waseet_IN resolves to no account id,
                ' it overrides whatever reply was built above, an "OK130_" one included.
                If RMT_Waseet = 0 Then
                    Res = "Error_93|حساب الوسيط غير معرف في الفرع البعيد"

                End If
            Else
                Res = "Error_92|لا يمكن إجراء عمليات لهذا الزبون. بسبب وجود ملاحظات عليه"

            End If


        End If
        Return Res
    End Function
    ''' <summary>
    ''' Same steps as Cach_Delete_Down with the reply "OK131_". Both mark journal rows by L_Trans_Id
    ''' alone, whichever Func created them.
    ''' </summary>
    Public Function Cach_Delete_Up(ByVal TrId As Integer) As String
        OpenConnection()
        On Error Resume Next
        Err.Clear()

        Mezan.Transaction.TransByCode.Delete(TrId, True, False)
        Dim Res As String = "OK131_"

        If Err.Number = 0 Then

            Dim SQLJ As String = "UPDATE RMT_Trans_Jornal SET State=100 WHERE (L_Trans_Id = " & TrId & ")"
            Mezan.Data.ExecuteNonQuery(SQLJ)
        Else
            Dim desc As Object = Err.Description
            If desc = "" Then
                desc = "لم يتم تنفيذ العملية"
            End If

            Res = "Error_" & Err.Number & "|" & desc
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Upserts the RMT_Master row keyed by BrId and AccId. A lookup decides between INSERT and
    ''' UPDATE, so a second call for the same key updates the row rather than adding one.
    ''' </summary>
    Public Sub AddCustToMsater(ByVal Brid As Integer, ByVal AccId As Integer, ByVal AcNum As String, ByVal CCY As Integer, ByVal AcName As String, ByVal frmt As String, ByVal Pr As Integer)
        Dim tbl As DataTable = Mezan.Data.Fill_Table($"SELECT * FROM RMT_Master WHERE (BrId = {Brid}) AND (AccId = {AccId})")
        Dim SQL As String
        ' Single quotes are doubled so the text values stay inside their N'' literals, e.g. a'b
        ' becomes a''b. The numeric arguments are formatted in directly.
        Dim sAcNum As String = Replace(AcNum, "'", "''")
        Dim sAcName As String = Replace(AcName, "'", "''")
        Dim sFrmt As String = Replace(frmt, "'", "''")
        If tbl.Rows.Count = 0 Then
            SQL = $"INSERT INTO RMT_Master (BrId, AccId, AccNum, CCY, AccName, Format, Power) VALUES ({Brid}, {AccId}, N'{sAcNum}', {CCY}, N'{sAcName}', N'{sFrmt}', {Pr})"

        Else
            SQL = $"UPDATE RMT_Master SET AccNum = N'{sAcNum}', CCY = {CCY}, AccName = N'{sAcName}', Format = N'{sFrmt}', Power =  {Pr} WHERE (BrId = {Brid}) AND (AccId =  {AccId})"
        End If
        ' There is no error handling here, so a failing query propagates to the caller.
        Mezan.Data.ExecuteNonQuery(SQL)
        tbl.Dispose()
    End Sub


    ''' <summary>
    ''' Builds an "OK009_" reply of 19 pipe-separated fields describing the branch, the database
    ''' server and the host. Each query runs in its own Try, so one that fails leaves only its own
    ''' fields empty rather than failing the reply.
    ''' </summary>
    Public Function Get_Server_Info() As String
        Dim SQLVer As String = ""
        Dim RmtActive As String = ""
        Dim State As String = ""
        Dim Platfrom As String = Environment.OSVersion.ToString
        Dim FIRW As String
        Dim T As DataTable
        Dim M_D As String = ""

        ' Encoded as "1" or "0" for the reply.
        If Firewall = True Then FIRW = "1" Else FIRW = "0"
        Try

            T = Mezan.Data.Fill_Table("SELECT SERVERPROPERTY('productversion'), SERVERPROPERTY ('productlevel'), SERVERPROPERTY ('edition')")
            SQLVer = FixNull(T.Rows(0).Item(0).ToString) & " - " & FixNull(T.Rows(0).Item(1).ToString) & " - " & FixNull(T.Rows(0).Item(2).ToString)
        Catch ex As Exception
        End Try
        Try

            ' ORDER BY SV_Name puts Mode_EOD_State before RMT_RemoteActive, so row 0 is the EOD
            ' state and row 1 the remote flag. If only one row exists, reading row 1 throws first
            ' and both fields stay "".
            T = Mezan.Data.Fill_Table("SELECT SV_Value FROM ECS_System_Values WHERE(SV_Name = 'RMT_RemoteActive')OR(SV_Name = 'Mode_EOD_State')ORDER BY SV_Name")
            RmtActive = FixNull(T.Rows(1).Item(0).ToString)
            State = FixNull(T.Rows(0).Item(0).ToString)

        Catch ex As Exception
        End Try
        Try

            ' Style 120 returns the server clock as yyyy-mm-dd hh:mi:ss text.
            T = Mezan.Data.Fill_Table("select convert(varchar,getDate(),120)")
            M_D = FixNull(T.Rows(0).Item(0).ToString)


        Catch ex As Exception
        End Try
        Dim Bdate As Object = Mezan.System.Business_Date
        Dim branchname As Object = Mezan.System.Branch_Type & " " & Mezan.System.Branch_Name
        Dim bank As Object = Mezan.System.Bank_Id
        Dim pDate As Object = "2000/05/01"

        ' Fields are positional and unescaped, so a pipe inside any value, such as the branch
        ' name, shifts every later field.
        Dim Res As Object = "OK009_" & Mezan.System.Branch_Id & "|" & branchname & "|" & State & "|" & "5.9.599" & "|" & Bdate & "|" & RmtActive & "|" & RmtVer & "|" & RMT_Server & "|" & RMT_DataBase & "|" & Mezan.Data.Data_LCS & "|" & Platfrom & "|" & SQLVer & "|" & FIRW & "|" & bank & "|" & Mezan.System.Bank_Name & "|" & M_D & "|" & pDate & "|" & Mezan_Bank_Version & "|" & SysInfo_GetWindowsInfo()
        ' T holds the last table that was filled, and stays Nothing if every query threw.
        If T IsNot Nothing Then T.Dispose()
        Return Res
    End Function
    ''' <summary>
    ''' Returns the caret-joined profile of one account, or "" when AccId matches no row. Every
    ''' lookup table is LEFT JOINed, so a missing code, name or currency row yields null columns
    ''' rather than dropping the account.
    ''' </summary>
    Public Function Get_Acc_Info(ByVal AccId As Integer, ByVal isHQ As Boolean) As String
        Dim Res As String = ""


        Dim SQL = " SELECT Ma_AcNum,Ma_Name,MN_LatinName,Ma_Ccy,Cc_Desc,CCY_Short,CCY_Desc,CT_Desc,At_Desc," & _
     "Ma_AcState,Ma_ConfAcc,Ma_AccType,Ma_CustType ,Ma_CustClass,Ma_Mobile,MA_National_Id,Ma_Tel1,Ma_Tel2,Ma_Email,Ma_AcOpenDate," & _
     "Ma_StateDate,Ma_Sc13,MA_SC34,Cd_Ar_Desc,Ma_BDate,Ma_Fax ,MA_Renritix_Id," & _
                   "MA_Renritix_Pass,MA_Renritix_Code,MA_Renritix_Attrib " & _
        "FROM ECS_Master LEFT OUTER JOIN(SELECT Cd_Id,Cd_Ar_Desc FROM ECS_Codes WHERE(Cd_Type = 1))AS NatDesc ON Ma_Nat = Cd_Id " & _
        "LEFT OUTER JOIN ECS_Master_Names ON Ma_AccId = MN_Acc_Id " & _
        "LEFT OUTER JOIN ECS_Master_SC ON Ma_AccId = MS_AccId " & _
        "LEFT OUTER JOIN ECS_CustClass ON Ma_CustClass = Cc_Id " & _
        "LEFT OUTER JOIN ECS_Currency ON Ma_Ccy = CCY_Id " & _
        "LEFT OUTER JOIN ECS_CustType ON Ma_CustType = CT_Id " & _
        "LEFT OUTER JOIN ECS_AccountType ON Ma_AccType = At_Id " & _
        "WHERE Ma_AccId = " & AccId.ToString

        Try


            Dim AcTable As DataTable = Mezan.Data.Fill_Table(SQL)

            If AcTable.Rows.Count > 0 Then


                Dim Acnum As String = FixNull(AcTable.Rows(0).Item("MA_AcNum").ToString)


                ' These implicit conversions from the FixNull text throw on a non-numeric value,
                ' and the Catch below passes that exception on.
                Dim ccy As Integer = FixNull(AcTable.Rows(0).Item("Ma_Ccy").ToString)
                Dim ccyd As String = FixNull(AcTable.Rows(0).Item("CCY_Desc").ToString)
                Dim ccyS = FixNull(AcTable.Rows(0).Item("CCY_Short").ToString)
                Dim NameA As String = FixNull(AcTable.Rows(0).Item("Ma_Name").ToString)
                Dim NameL As String = FixNull(AcTable.Rows(0).Item("MN_LatinName").ToString)
                Dim actype As String = FixNull(AcTable.Rows(0).Item("At_Desc").ToString)
                Dim custtype As String = FixNull(AcTable.Rows(0).Item("CT_Desc").ToString)
                Dim custclass As String = FixNull(AcTable.Rows(0).Item("Cc_Desc").ToString)
                Dim actypeid As Integer = FixNull(AcTable.Rows(0).Item("Ma_AccType").ToString)
                Dim ctypeid As Integer = FixNull(AcTable.Rows(0).Item("Ma_CustType").ToString)
                Dim clssid As Integer = FixNull(AcTable.Rows(0).Item("Ma_CustClass").ToString)
                Dim state As Long = FixNull(AcTable.Rows(0).Item("Ma_AcState").ToString)
                Dim confAcc As Boolean = FixNull(AcTable.Rows(0).Item("Ma_ConfAcc").ToString)
                Dim s_confAcc As Integer = 0
                If confAcc = True Then s_confAcc = 1

                Dim iOpenDate As String = FixNull(AcTable.Rows(0).Item("Ma_AcOpenDate").ToString)

                ' Dates that parse are reformatted to yyyy/MM/dd; any other text is sent as it is.
                If IsDate(iOpenDate) Then iOpenDate = Format(CDate(iOpenDate), "yyyy/MM/dd")
                Dim StateDate As String = FixNull(AcTable.Rows(0).Item("Ma_StateDate").ToString)

                If IsDate(StateDate) Then StateDate = Format(CDate(StateDate), "yyyy/MM/dd")
                Dim Mobile As String = FixNull(AcTable.Rows(0).Item("Ma_Mobile").ToString)
                Dim NatId As String = FixNull(AcTable.Rows(0).Item("MA_National_Id").ToString)
                Dim natDese As String = FixNull(AcTable.Rows(0).Item("Cd_Ar_Desc").ToString)
                Dim sc_13 As String = FixNull(AcTable.Rows(0).Item("Ma_Sc13").ToString)
                Dim sc_34 As String = FixNull(AcTable.Rows(0).Item("Ma_Sc34").ToString)
                Dim Bdate As String = FixNull(AcTable.Rows(0).Item("Ma_BDate").ToString)

                If IsDate(Bdate) Then Bdate = Format(CDate(Bdate), "yyyy/MM/dd")
                Dim Tel1 As String = FixNull(AcTable.Rows(0).Item("Ma_Tel1").ToString)
                Dim Tel2 As String = FixNull(AcTable.Rows(0).Item("Ma_Tel2").ToString)
                Dim Tel3 As String = FixNull(AcTable.Rows(0).Item("Ma_Fax").ToString)

                Dim Email As String = FixNull(AcTable.Rows(0).Item("Ma_Email").ToString)
                Dim SHamlaId = FixNull(AcTable.Rows(0).Item("MA_Renritix_Id").ToString)
                Dim SHamlaPass = FixNull(AcTable.Rows(0).Item("MA_Renritix_Pass").ToString)
                Dim SHamlaatb = FixNull(AcTable.Rows(0).Item("MA_Renritix_Attrib").ToString)


                ' Mobile falls back to Tel1 and then Tel2. With Mobile "", Tel1 "" and Tel2 "555",
                ' the reply carries 555.
                If Mobile = "" And Tel1 <> "" Then
                    Mobile = Tel1
                End If
                If Mobile = "" And Tel2 <> "" Then
                    Mobile = Tel2
                End If


                Dim frmt As String = Mezan.Currency.Get_Format(ccy)
                Dim power As Long = Mezan.Currency.Get_Power(ccy)
                Dim Signature As Long = Mezan.Account.Get_Signature_Id(AccId)
                Dim ErrCode As Integer = 0
                Dim Balance As MezanBank.clsStructer.Balances = Nothing
                Dim clear As Object = ""
                ' Re-runs the account check from the number and currency. If it fails, the
                ' balances and the clearance sum are sent as 0 and ErrCode becomes 1.
                If CheckAcc(Acnum, ccy, isHQ, 0) = True Then
                    Balance = Mezan.Transaction.GetBalanceDetailed(AccId, 0)
                    clear = Mezan.Clearans.GetClearanceSum(AccId)
                Else
                    Balance.Balance = 0
                    Balance.Faci = 0
                    Balance.Resirve = 0
                    ErrCode = 1
                    clear = 0
                End If

                Dim NotCount As Integer = Mezan.Account.Get_Nots_Count(AccId)
                Refrish_RMT_State_Detaile()
                AcTable.Dispose()

                ' The reply has 42 caret-separated fields whose meaning comes only from their
                ' position. Inserting a field moves every later one, and a caret inside a name or
                ' email shifts them too.
                Res = NameA & "^" & actype & "^" & custtype & "^" & custclass & "^" & ccyd & "^" & state & "^" & s_confAcc & "^" & Balance.Balance & "^" & Balance.Faci & "^" & Balance.Resirve & "^" & Signature & "^" & actypeid & "^" & ctypeid & "^" & clssid & "^" & power & "^" & frmt & "^" & AccId & "^" & NotCount & "^" & ErrCode & "^" & NameL & "^" & NatId & "^" & Mobile & "^" & Mezan.System.Business_Date & "^" & Mezan.System.Branch_Id & "^" & RemoteActive & "^" & EOD_State & "^" & Email & "^" & clear & "^" & ccyS & "^" & Acnum & "^" & ccy & "^" & SHamlaId & "^" & SHamlaPass & "^" & iOpenDate & "^" & StateDate & "^" & sc_13 & "^" & sc_34 & "^" & natDese & "^" & ServerDate & "^" & Bdate & "^" & SHamlaatb & "^" & Tel3


                Return Res
            End If
        Catch ex As Exception
            Throw ' the caller answers the error
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Replies "OK005_" plus the code from Get_Random_SMS_Code, or "Error_10000|" when it is empty.
    ''' If the call raises, Code stays Nothing, which compares equal to "", so the same error reply
    ''' results.
    ''' </summary>
    Public Function Get_Renritix_Code(ByVal Acc_Id As Long, Optional ByVal IsNew As Boolean = False) As String
        On Error Resume Next
        Dim Code As Object = Mezan.Account.Renritix.Get_Random_SMS_Code(Acc_Id, IsNew, 4)
        Dim Res As String = ""
        If Code <> "" Then
            Res = "OK005_" & Code
        Else
            Res = "Error_10000|"
        End If
        Return Res
    End Function
    ''' <summary>
    ''' Resolves the id from the number and currency and returns the flag at Pos; any error yields
    ''' False, the Boolean default.
    ''' </summary>
    Public Function Get_Account_Attrib(ByVal AcNum As String, ByVal CCY As Integer, ByVal Pos As Integer) As Boolean
        On Error Resume Next
        Dim aid As Object = Mezan.Account.Get_Acc_Id(AcNum, CCY)

        Return Mezan.Account.Get_Account_Attrib(aid, Pos)
    End Function
    ''' <summary>
    ''' Sets the ByRef AccId before checking, so callers get the resolved id even when the check
    ''' fails.
    ''' </summary>
    Public Function CheckAcc(ByVal AcNum As String, ByVal CCY As Integer, ByVal isHQ As Boolean, Optional ByRef AccId As Integer = Nothing, Optional ByRef ErrDesc As String = "") As Boolean
        On Error Resume Next
        AccId = Mezan.Account.Get_Acc_Id(AcNum, CCY)
        Return CheckAcc(AccId, isHQ, ErrDesc)
    End Function

    ''' <summary>
    ''' Returns True only when the account passes every rule below; on failure ErrDesc holds an
    ''' "Error_9x|" reply. With isHQ True, only a zero AccId is rejected.
    ''' </summary>
    Public Function CheckAcc(ByVal AccId As Integer, ByVal isHQ As Boolean, Optional ByRef ErrDesc As String = "") As Boolean
        On Error Resume Next
        Dim Res As Boolean = False
        ErrDesc = ""
        Dim Sc39 As String = ""
        Dim state As Integer = 0
        Err.Clear()
        ' Returns a row only for accounts with Ma_ConfAcc = 1. For any other account Sc39 stays ""
        ' and state 0, so a non-HQ call then fails the flag rule with Error_92, unless it is the
        ' HQ account.
        Dim SQLAC = "SELECT MA_SC39,Ma_AcState,Ma_ConfAcc FROM ECS_Master_SC INNER JOIN ECS_Master ON MS_AccId = ECS_Master.Ma_AccId WHERE Ma_ConfAcc = 1 and MA_AccId=" & AccId
        Dim AC As DataTable = Mezan.Data.Fill_Table(SQLAC)


        If AC.Rows.Count > 0 Then
            Sc39 = AC.Rows(0).Item("MA_SC39").ToString.Trim
            state = Val(AC.Rows(0).Item("Ma_AcState").ToString.Trim)
        End If
        ' Pads with zeros to 20 characters so the first two positions always exist. "1" becomes
        ' "1000…", giving Sc39Up 1 and Sc39Dw 0, and an empty value gives 0 and 0.
        Sc39 = Left$(Sc39 & "00000000000000000000", 20)
        ' A non-digit character makes Convert.ToInt16 throw; under Resume Next the variable keeps
        ' its default of 0.
        Dim Sc39Up As Integer = Convert.ToInt16(Sc39.Substring(0, 1))

        Dim Sc39Dw As Integer = Convert.ToInt16(Sc39.Substring(1, 1))
        ' The account numbered AccNum_Hq_A always counts as Up 1 and Down 0, so its stored flags
        ' never block it.
        Dim HQAccId As Integer = Mezan.Account.Get_Acc_Id(AccNum_Hq_A)
        If AccId = HQAccId Then
            Sc39Up = 1
            Sc39Dw = 0
        End If
        ' Tested first among the rules, so a missing account reports Error_90 even though its
        ' empty flags would also fail the Error_92 rule.
        If AccId = 0 Then

            ErrDesc = "Error_90|هذا الحساب غير موجود"
            GoTo Finished
        End If

        ' Only states 0 and 9 are accepted for non-HQ calls; for example, state 2 gives Error_91.
        If state <> 0 And state <> 9 And isHQ = False Then

            ErrDesc = "Error_91|لا يمكن التعامل مع حساب مجمد او مقفل"
            GoTo Finished
        End If

        ' Blocked when the first flag is 0 or the second is 1: "10" passes, while "00", "11" and
        ' "01" fail.
        If (Sc39Up = 0 Or Sc39Dw = 1) And isHQ = False Then
            ErrDesc = "Error_92|لا يمكن التعامل مع هذا الحساب"
            GoTo Finished
        End If


        Res = True
Finished:
        Return Res
    End Function
    ''' <summary>
    ''' Returns "OK080_OK" on success, but an empty string rather than an "Error_" reply when
    ''' SystemValue_Set raises.
    ''' </summary>
    Public Function Set_SysVal(key As String, value As String) As String
        On Error Resume Next
        Dim re As String = ""
        Mezan.System.SystemValue_Set(key, value)
        If Err.Number = 0 Then
            re = "OK080_" & "OK"
        End If
        Return re
    End Function
    ''' <summary>
    ''' Reads the first row by position: id, number, currency, currency text, two names and a date.
    ''' The reply uses the prefix "OK_" and falls back to "Error_10000|" when no row or a
    ''' non-positive id comes back. Exceptions propagate to the caller.
    ''' </summary>
    Public Function GetAcFromMobile(tel As String, RenritixId As String) As String
        Dim T As DataTable = Mezan.Account.Renritix.Get_Acc_From_Mobile(tel, RenritixId)
        Dim Re As Object = "Error_10000|"
        If T.Rows.Count > 0 Then
            Dim id As Object = T.Rows(0).Item(0)
            Dim Acnum As Object = T.Rows(0).Item(1).ToString.Trim
            Dim cc As Object = T.Rows(0).Item(2)
            Dim ccd As Object = T.Rows(0).Item(3).ToString.Trim
            Dim namea As Object = T.Rows(0).Item(4).ToString.Trim
            Dim namel As Object = T.Rows(0).Item(5).ToString.Trim
            Dim bdate As Object = T.Rows(0).Item(6).ToString.Trim
            If id > 0 Then
                Re = "OK_" & id & "^" & Acnum & "^" & cc & "^" & ccd & "^" & namea & "^" & namel & "^" & bdate
            End If
        End If
        Return Re
    End Function
    ''' <summary>
    ''' Serialises any query result as "OK60_", then the column captions joined by ^, then one
    ''' "|"-prefixed group per row. Columns A and B with two rows give OK60_A^B|a1^b1|a2^b2, each
    ''' value having passed through FixSplit; no rows give OK60_A^B.
    ''' </summary>
    Public Function SRun(ByVal SQL As String, Optional ByVal IsFullDate As Boolean = False) As String
        Dim Re As String = ""
        Dim cp As String = ""
        Dim cve As String = ""
        Dim cv As String = ""
        Dim ct As DataTable = New DataTable
        Try

            ' If Fill_Table throws, ct stays the empty table created above.
            ct = Mezan.Data.Fill_Table(SQL)
        Catch ex As Exception
        End Try
        If Err.Number = 0 Then
            Dim count As Long = ct.Columns.Count
            Dim rc As Long = ct.Rows.Count
            For i As Int16 = 0 To count - 1
                cp = cp & ct.Columns(i).Caption & "^"

            Next
            If cp <> "" Then cp = cp.Substring(0, cp.Length - 1)
            For z As Integer = 0 To rc - 1
                For i As Int32 = 0 To count - 1
                    Dim ColType As String = ct.Columns(i).DataType.Name

                    If IsDBNull(ct.Rows(z).Item(i)) Then
                        cv = ""
                    Else
                        cv = Trim(ct.Rows(z).Item(i).ToString)
                    End If

                    ' Binary columns are always sent empty, whatever they hold.
                    If ColType = "Byte[]" Then cv = ""

                    ' Only DateTime columns are reformatted; a date-like string column passes
                    ' through as it is.
                    If IsDate(cv) And ColType = "DateTime" Then

                        If IsFullDate Then
                            cv = Format(CDate(cv), "yyyy/MM/dd HH:mm:ss")
                        Else
                            cv = Format(CDate(cv), "yyyy/MM/dd")
                        End If
                    End If

                    ' Booleans become "0" or "1": null, "False" or "0" give "0", and anything else
                    ' gives "1".
                    If ColType = "Boolean" Then
                        If cv = "" Or cv = "False" Or cv = "0" Then
                            cv = "0"
                        Else
                            cv = "1"
                        End If
                    End If
                    cve = cve & FixSplit(cv) & "^"

                Next
                ' For each row, the trailing caret is cut and a pipe added. After the loop the
                ' final pipe is cut and one is put in front, separating the rows from the caption
                ' line.
                If cve <> "" Then cve = cve.Substring(0, Len(cve) - 1)
                cve &= "|"
            Next

            If cve <> "" Then cve = cve.Substring(0, Len(cve) - 1)


            If cve <> "" Then cve = "|" & cve

            Re = "OK60_" & cp & cve
        Else
            Re = "Error_60|" & Err.Description
        End If
        ct.Dispose()
        Return Re
    End Function
    ''' <summary>
    ''' Returns "" on success and an "Error_" reply on failure; only a statement that succeeded is
    ''' passed to Add_To_Log.
    ''' </summary>
    Public Function SRun_Execute(ByVal SQL As String) As String
        On Error Resume Next
        Dim Re As String = ""
        Mezan.Data.ExecuteNonQuery(SQL)
        If Err.Number <> 0 Then
            Re = "Error_" & Err.Number & "|" & Err.Description
        Else
            Add_To_Log(SQL, "", False, False)
        End If
        Return Re
    End Function
    ''' <summary>
    ''' Matches names by containment after normalising both sides: FixArabName on the search text
    ''' and dbo.NetArabName on Ma_Name, with single quotes doubled. Each hit adds
    ''' "number^currency^name|" after "OK070_".
    ''' </summary>
    Public Function SearchName(ByVal txt As String) As String
        On Error Resume Next


        Err.Clear()
        Dim SQL As String = ""
        SQL = "Select Ma_AcNum,Ma_CCy,Ma_Name from Ecs_Master where dbo.NetArabName(Ma_Name) like N'%" & Replace(FixArabName(txt), "'", "''") & "%'"
        Err.Clear()
        Dim de As New DataTable
        Dim Res As String = "OK070_"
        ' If Fill_Table raises, de stays the empty table created above, and Err sends the reply
        ' down the Error_70 branch.
        de = Mezan.Data.Fill_Table(SQL)
        If Err.Number = 0 Then
            Dim l As Long = de.Rows.Count
            Dim acnum As String
            Dim namea As String
            Dim ccy As String
            For i As Int16 = 0 To l - 1
                If IsDBNull(de.Rows(i).Item(0)) Then
                    acnum = ""
                Else
                    acnum = Trim(de.Rows(i).Item(0).ToString)
                End If
                If IsDBNull(de.Rows(i).Item(1)) Then
                    ccy = ""
                Else
                    ccy = Trim(de.Rows(i).Item(1).ToString)
                End If
                If IsDBNull(de.Rows(i).Item(2)) Then
                    namea = ""
                Else
                    namea = Trim(de.Rows(i).Item(2).ToString)
                End If

                Res &= acnum & "^" & ccy & "^" & namea & "|"

            Next
        Else
            Res = "Error_70|" & Err.Description
        End If
        de.Dispose()
        Return Res
    End Function

End Module
