Option Strict Off
Option Explicit On
Imports MezanBank
Module modRemote

    Public Function OpenConnection() As Boolean

        ' OpenConnection runs before every command in RetSock, so it must be cheap when a session
        ' already exists. Because of On Error Resume Next, each failing call only records Err and
        ' execution goes on. Success is judged once, at the end of the function.
        On Error Resume Next
        RunOnce()
        ' The value read here is not used. The call only touches the connection before the user-id
        ' test below.
        Mezan.System.SystemValue_Get("Sys_BusinessDate")
        'Is Connected 
        Dim UsId As Long = Mezan.System.Current_User_Id
        ' A user id of zero is taken to mean "not logged in". Only then is the whole sequence run:
        ' reconnect, log header, login, and caching of system values. With a live session the
        ' function goes straight to the result.
        If UsId = 0 Then
            ' Clears any error left by the probe above, so the final Err.Number check reflects
            ' only the setup steps.
            Err.Clear()

            'Make connecion
            Mezan.System.CloseConnection()
            Mezan.System.OpenConnection(RMT_Server, RMT_DataBase)

            'Make Event Log
            Log_Path = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' Adds a trailing backslash only when one is missing, so a folder such as
            ' C:\ProgramData becomes C:\ProgramData\ before the subfolders are added.
            If Not (Log_Path.Substring(Log_Path.Length - 1) = "\") Then Log_Path = Log_Path & "\"
            Log_Path = Log_Path & "Dordanor\Renritix\Log\"
            MkDir(Log_Path)

            Kill_lod_Log()

            Add_To_Log("######## Start on Server Name: " & Environ("Computername") & " ########", "", True, True)
            Add_To_Log("## Start at: " & Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss ##"), "", True, True)

            If FlagLog = 0 Then Add_To_Log("Read Remote Setting", "", True, True)
            WriteIn_to_Event_Log("Start on PC Name: " & Environ("Computername") & vbCrLf & _
                                 "Server: " & RMT_Server & vbCrLf & "Database: " & RMT_DataBase _
            & vbCrLf & "Port: " & Cmd_Port.ToString, EventLogEntryType.Information, 0)

            'Login
            Dim Branch = Format(Mezan.System.Branch_Id, "000")
            Dim Bnk = Format(Mezan.System.Bank_Id, "000")

            ' The login name is built from the bank and branch ids, each padded to three digits.
            ' For example, bank 1 and branch 23 give Msys001023. The password is built from the
            ' padded branch id.
            Dim L_Name = "Msys" & Bnk & Branch
            Dim L_Psw = "ps" & Branch
            ' Err is cleared right before Login so that a non-empty description afterwards can
            ' only come from the login. On failure the error is logged and the process is ended
            ' with Application.Exit and End.
            Err.Clear()
            Mezan.System.Login(L_Name, L_Psw, L_Name)
            If Err.Description <> "" Then
                Dim Mess = "Login Error: " & Err.Description
                Add_To_Log(Mess, "", False, False)
                WriteIn_to_Event_Log("End Server" & vbCrLf & Mess, EventLogEntryType.Error, 0)
                Application.Exit()
                End
            End If

            'Connection Variables
            UsId = Mezan.System.Current_User_Id
            Mezan.System.OpenAdvance("YOUR_ADVANCE_CODE")
            Mezan.App = App_Id
            ' The credit and debit transaction codes are cached in module state once per setup,
            ' not read again on each command.
            CTrCode = CInt(Mezan.System.SystemValue_Get("Tr_Credit"))
            DTrCode = CInt(Mezan.System.SystemValue_Get("Tr_Debit"))
            Read_MezanValues()

            If FlagLog = 0 Then Add_To_Log("Remote Version: " & RmtVer, "", True, True)
            If FlagLog = 0 Then Add_To_Log("MezanBank Version: " & Mezan_Bank_Version, "", True, True)
            If FlagLog = 0 Then Add_To_Log("Port: " & RMT_Port, "", True, True)
            If FlagLog = 0 Then Add_To_Log("Open Connection", "", True, True)
            If FlagLog = 0 Then Add_To_Log("Server Info: " & SysInfo_GetWindowsInfo, "", True, True)
            If FlagLog = 0 Then Add_To_Log("Server: " & RMT_Server, "", True, False)
            If FlagLog = 0 Then Add_To_Log("Database: " & RMT_DataBase, "", True, True)
            If FlagLog = 0 Then Add_To_Log("Mezan.System.Business_Date: " & Mezan.System.Business_Date, "", True, True)
            If FlagLog = 0 Then Add_To_Log("Branch Name: " & Mezan.System.Branch_Name, "", True, True)
            If FlagLog = 0 Then Add_To_Log("Branch Num: " & Mezan.System.Branch_Id, "", True, True)
            If FlagLog = 0 Then Add_To_Log("==========================", "", True, True)
            If Firewall Then Add_To_Log("Filewall: On", "", True, True) Else Add_To_Log("Filewall: Off", "", True, True)
            FlagLog = 1

        End If
        ' True only when no error is pending and the user id is non-zero. For example, an error
        ' with user id 5 gives False, and no error with user id 0 also gives False.
        OpenConnection = (Err.Number = 0) And CBool(UsId)
        If Err.Number <> 0 Then Add_To_Log("Open Connection Error " & Err.Description, "", True, True)
    End Function

    ''' <summary>
    ''' RetSock decodes one request received on a socket, validates it, runs the matching command
    ''' and returns the reply text. The decoded text is split on "|": field 0 is the order
    ''' "id^date^sign", field 1 the user id, field 2 the key, field 3 "branch!bank-command", field 4
    ''' the command text and field 5 the currency. Later fields are command-specific, and some
    ''' commands reuse fields 4 and 5 for their own arguments. The module-level DataResultType,
    ''' Cmd_Id, IsTransaction and LogId are all set here.
    ''' </summary>
    Public Function RetSock(ByVal txt As String, ByVal sok As Winsock) As String
        On Error Resume Next
        DataResultType = 0
        Dim Addonly As Boolean = False
        Dim Ret As String = ""
        OpenConnection()
        Dim os = Resecret(txt) 'Resecret
        Dim ss() As String = os.Split("|")
        ' Appending "^^" guarantees that splitting on "^" yields at least three elements, so
        ' indexes 1 and 2 exist even when the sender omitted the date or the sign.
        Dim Ord As String = Trim(ss(0)) & "^^" ' Add ^ for add date
        Dim UserId As Integer = Trim(ss(1))
        Dim Key As String = Trim(ss(2))
        ' The appended "-" makes index 1 exist. With field 3 of "12!1-120", FromBrn becomes
        ' Val("12!1") = 12 because Val stops at "!", and Cmd_Id becomes 120. With no command part,
        ' Cmd_Id is Val("") = 0.
        Dim BranchCmd As String = Trim(ss(3)) & "-"
        Dim BranchCmdParts() As String = BranchCmd.Split("-")
        Dim FromBrn As Integer = Val(BranchCmdParts(0))
        Cmd_Id = Val(BranchCmdParts(1))
        Dim Cmd As String = Trim(ss(4)) ',Acc,Ccy

        ' A command text without "." gets one prepended, so Split(".")(1) always holds the
        ' account. Both "X.123" and "123" yield "123".
        If InStr(Cmd, ".") = 0 Then Cmd = "." & Cmd
        Dim Acc As String = Trim((Cmd.Split(".")(1)))
        Dim Ccy As Integer = Val(ss(5))
        ' The connection tag used in log lines has the form remote IP, "$", the command id padded
        ' to three digits, "B", the key, "U" and the user id. For example, key 12, user 7 and
        ' command 1 give "...$001B12U7".
        Dim SockData As String = sok.RemoteHostIP & "$" & Format(Cmd_Id, "000") & "B" & Key & "U" & UserId.ToString

        '============================================================
        Dim ss_Ord() As String = Ord.Split("^")
        Dim Order As String = Trim(ss_Ord(0))
        Dim Order_Date As Date = Trim(ss_Ord(1))
        Dim Order_Sgin As String = Trim(ss_Ord(2))

        Dim LogOK As Boolean = False
        Dim LogVal As String = ""
        Dim BranchBank() As String = Microsoft.VisualBasic.Left(ss(3), InStr(ss(3) & "-", "-") - 1).Split("!")
        Dim BankNum As Integer = Val(BranchBank(1))
        ' A bank number that differs from the connected bank sets Cmd_Id to -1. That value matches
        ' no Case, and further down the reply is replaced by Error_12.
        If BankNum <> Mezan.System.Bank_Id Then Cmd_Id = -1
        ' LogVal joins the non-empty fields from index 4 onward with commas for the log. Fields
        ' "a.1", "", "5" give "a.1,5," and the trailing comma is then removed.
        For I = 4 To UBound(ss)
            If ss(I).Trim <> "" Then LogVal = LogVal & ss(I) & ","
        Next
        IsTransaction = (Cmd_Id = 120 Or Cmd_Id = 121 Or Cmd_Id = 130 Or Cmd_Id = 131) ' the transfers, set before ChkOrder checks them
        If LogVal.Substring(LogVal.Length - 1) = "," Then LogVal = LogVal.Substring(0, LogVal.Length - 1)

        ' The order signature is removed from the logged request text and passed to Add_To_Log as
        ' its own argument.
        Add_To_Log("Cmd=" & Cmd_Id.ToString.Trim & " < " & SockData & "-" & os.Replace(Order_Sgin, ""), Order_Sgin, False, False)

        ' Commands above 21999 skip ChkOrder because OrElse short-circuits. Otherwise ChkOrder can
        ' reject the request, put its error text in Ret through the ByRef msg, and may rewrite
        ' Cmd_Id to 999 so that later Cmd_Id tests do not match.
        If Cmd_Id > 21999 OrElse ChkOrder(Order, FromBrn, Cmd_Id, Order_Date, Ret) Then

            Select Case Cmd_Id

                Case 1 ' Get Customer all information
                    Dim UserName As String = Trim(ss(6))
                    LogOK = True
                    ' Addonly is always False here, so every command 1 registers the user. The key
                    ' is passed as the branch id.
                    If Not Addonly Then AddUser(Key, UserId, UserName)
                    Ret = Get_Cust_Info(Acc, Ccy, UserId, sok.IsHQ)

                Case 2, 200 ' History Account
                    LogOK = True
                    Dim StartDate As String = Trim(ss(6))
                    ' MonthPrev is True only when field 7 is exactly 1.
                    Dim MonthPrev As Boolean = Val(ss(7)) = 1
                    Dim nRec As Integer = Val(ss(8))

                    Ret = GetHistory(Acc, Ccy, UserId, StartDate, MonthPrev, sok.IsHQ, nRec)

                Case 201
                    LogOK = True
                    Dim Start_Trans_Id As Long = Val(ss(4))
                    Dim Branch As Integer = Val(ss(5))
                    Dim Last_Version As Long = Val(ss(6))
                    Dim groupCode As Long = Val(ss(7))

                    Ret = GetLast_Trans(Start_Trans_Id, Branch, Last_Version, groupCode)

                Case 202
                    LogOK = True
                    Dim Trans_Id As Long = Val(ss(4))
                    Ret = Get_Transacion_for_SMS(Trans_Id)

                Case 3
                    LogOK = True
                    Dim Typ As Integer = Val(ss(6))
                    Ret = GetSgin(Acc, Ccy, UserId, Typ, sok.IsHQ)
                    ' The signature result is sent as a file over the socket rather than as a
                    ' reply string. Ret is then cleared, and the log summary further down is
                    ' replaced with "Pic" plus the request fields.
                    sok.SendFile(Ret)
                    Ret = ""

                Case 4 'State Check
                    LogOK = True
                    Dim Num As Long = Val(ss(6))
                    Ret = Get_Chq_State(Acc, Ccy, Num, sok.IsHQ)

                ' Cases that leave LogOK False are not recorded in RMT_Orders_In. If such a case
                ' also leaves Ret empty, the reply becomes Error_10. This includes command 18,
                ' which always clears Ret.
                Case 5 'Find Renritix Code
                    Dim Acc_Id As Long = Val(ss(4))
                    Dim IsNew As Boolean = Val(ss(5)) = 1
                    Ret = Get_Renritix_Code(Acc_Id, IsNew)
                Case 6 'Mobile To Account Number
                    LogOK = True
                    Dim Mobile = Trim(ss(4))
                    Dim P_Code = Trim(ss(5))
                    Ret = GetAcFromMobile(Mobile, P_Code)

                Case 9 'Server Info
                    Ret = Get_Server_Info()

                Case 10
                    LogOK = True
                    Ret = Get_User_List()

                Case 15 'Remote Log files list
                    LogOK = True
                    Ret = Get_Logs_List()

                Case 16 'Get file by LastLine
                    LogOK = True
                    Dim Name = ss(4).Trim
                    Ret = Get_Log_Data(Name)

                Case 17 'Get file
                    LogOK = True
                    Dim Name = ss(4).Trim
                    Ret = Get_Log_File(Name)
                    ' As with command 3, the content travels as a text file and the reply string
                    ' is cleared.
                    sok.SendTextFile(Ret)
                    Ret = ""
                Case 18 'Reboot

                    Reboot()
                    Ret = ""

                Case 20 'Getting Orders in process list 
                    Ret = Get_Error_Trans_List(Key)
                Case 120 'Cach transfer add
                    LogOK = True

                    IsTransaction = True
                    Dim Amount As Decimal = Val(ss(6))
                    Dim ChqType As Long = Val(ss(7))
                    Dim Chq As Long = Val(ss(8))
                    Dim notes As String = ss(9)
                    Dim Remote_Tr As String = ss(10)
                    Ret = Cach_Add_Down(Acc, Ccy, Amount, ChqType, _
                     Chq, notes, Remote_Tr, _
                     Key, UserId, sok.IsHQ)

                Case 121 'Cach transfer remove
                    LogOK = True

                    IsTransaction = True
                    Dim Id As Integer = Trim(ss(4))
                    Ret = Cach_Delete_Down(Id)

                Case 130 'Cach transfer add
                    LogOK = True

                    IsTransaction = True
                    Dim Amount As Decimal = Val(ss(6))
                    Dim notes As String = ss(9)
                    ' Command 130 reads the remote reference from field 8 and the notes from field
                    ' 9. Command 120 uses fields 10 and 9, so senders must follow each command's
                    ' own layout.
                    Dim Remote_Tr As String = ss(8)
                    Ret = Cach_Add_Up(Acc, Ccy, Amount,
                     notes, Remote_Tr,
                      Key, UserId, sok.IsHQ)

                Case 131 'Cach transfer remove
                    LogOK = True

                    IsTransaction = True
                    Dim Id As Integer = Trim(ss(4))
                    Ret = Cach_Delete_Up(Id)

                Case 60 'Select Queries
                    LogOK = True

                    Dim Query = Trim(ss(4))
                    Dim subTotal As Boolean = Trim(ss(5)) = "1"
                    ' Only text starting with "SELECT " or "EXEC " (case-insensitive) is run.
                    ' Anything else clears LogOK and Ret, which turns the reply into Error_10.
                    If Query.Length >= 6 AndAlso (Query.ToUpper.StartsWith("SELECT ") Or Query.ToUpper.StartsWith("EXEC ")) Then
                        Ret = SRun(Query, subTotal)
                    Else
                        LogOK = False
                        Ret = ""
                    End If

                Case 601 'Execute a statement
                    LogOK = True

                    Dim Query = Trim(ss(4))

                    Ret = SRun_Execute(Query)
                Case 710
                    LogOK = True
                    Dim LedgerDate = Trim(ss(4))
                    Ret = GetGeneralLeadger(LedgerDate)
                Case 70 'Search for Acc Name in All Account
                    Dim Str_Name = Trim(ss(4)) 'Seaech by part of Account Name
                    Ret = SearchName(Str_Name)

                Case 80 'Chage System value

                    Dim sName As String = Trim(ss(4))
                    Dim sValue As String = Trim(ss(5))
                    Ret = Set_SysVal(sName, sValue)

                Case 210 ''Add Trasaction
                    Dim AccD As String = Trim(ss(4))
                    Dim AccC As String = Trim(ss(5))
                    ' Field 6 replaces the currency taken from field 5, and both account numbers
                    ' are resolved to ids in that currency.
                    Ccy = Val(ss(6))

                    Dim cd = Mezan.Account.Get_Acc_Id(AccD, Ccy)
                    Dim cc = Mezan.Account.Get_Acc_Id(AccC, Ccy)

                    Dim Tr = Val(ss(7))
                    Dim Amount = Val(ss(8))
                    Dim Chq = Val(ss(9))
                    Dim Note = Trim(ss(10))
                    Dim FuncId = Val(ss(11))

                    Ret = Add_TransByCode(FromBrn, cd, cc, Tr, Amount, Chq, Note, FuncId)

                Case 215 ''Delete Trasaction
                    Dim TrCode As Long = Trim(ss(4))
                    Ret = Delete_TransByCode(FromBrn, TrCode)

                Case 220 'Add Kaid
                    Dim FuncId = Val(ss(4))
                    Dim EntDesc = Trim(ss(5))
                    Ccy = Val(ss(6))

                    ' The twenty account/amount pairs sit at fields 5+2k and 6+2k for k = 1 to 20,
                    ' so pair 1 is at fields 7 and 8 and pair 20 at fields 45 and 46. Every
                    ' account is resolved in the single currency from field 6.
                    Dim strTransAcc = Trim(ss(7))
                    Dim C1 = Val(ss(8))
                    Dim acc1 = Mezan.Account.Get_Acc_Id(strTransAcc, Ccy)

                    Dim strToAcc2 = Trim(ss(9))
                    Dim C2 = Val(ss(10))
                    Dim acc2 = Mezan.Account.Get_Acc_Id(strToAcc2, Ccy)


                    Dim strToAcc3 = Trim(ss(11))
                    Dim C3 = Val(ss(12))
                    Dim acc3 = Mezan.Account.Get_Acc_Id(strToAcc3, Ccy)

                    Dim strToAcc4 = Trim(ss(13))
                    Dim C4 = Val(ss(14))
                    Dim acc4 = Mezan.Account.Get_Acc_Id(strToAcc4, Ccy)

                    Dim strToAcc5 = Trim(ss(15))
                    Dim C5 = Val(ss(16))
                    Dim acc5 = Mezan.Account.Get_Acc_Id(strToAcc5, Ccy)

                    Dim strToAcc6 = Trim(ss(17))
                    Dim C6 = Val(ss(18))
                    Dim acc6 = Mezan.Account.Get_Acc_Id(strToAcc6, Ccy)

                    Dim strToAcc7 = Trim(ss(19))
                    Dim C7 = Val(ss(20))
                    Dim acc7 = Mezan.Account.Get_Acc_Id(strToAcc7, Ccy)

                    Dim strToAcc8 = Trim(ss(21))
                    Dim C8 = Val(ss(22))
                    Dim acc8 = Mezan.Account.Get_Acc_Id(strToAcc8, Ccy)

                    Dim strToAcc9 = Trim(ss(23))
                    Dim C9 = Val(ss(24))
                    Dim acc9 = Mezan.Account.Get_Acc_Id(strToAcc9, Ccy)

                    Dim strToAcc10 = Trim(ss(25))
                    Dim C10 = Val(ss(26))
                    Dim acc10 = Mezan.Account.Get_Acc_Id(strToAcc10, Ccy)

                    Dim strToAcc11 = Trim(ss(27))
                    Dim C11 = Val(ss(28))
                    Dim acc11 = Mezan.Account.Get_Acc_Id(strToAcc11, Ccy)

                    Dim strToAcc12 = Trim(ss(29))
                    Dim C12 = Val(ss(30))
                    Dim acc12 = Mezan.Account.Get_Acc_Id(strToAcc12, Ccy)

                    Dim strToAcc13 = Trim(ss(31))
                    Dim C13 = Val(ss(32))
                    Dim acc13 = Mezan.Account.Get_Acc_Id(strToAcc13, Ccy)

                    Dim strToAcc14 = Trim(ss(33))
                    Dim C14 = Val(ss(34))
                    Dim acc14 = Mezan.Account.Get_Acc_Id(strToAcc14, Ccy)

                    Dim strToAcc15 = Trim(ss(35))
                    Dim C15 = Val(ss(36))
                    Dim acc15 = Mezan.Account.Get_Acc_Id(strToAcc15, Ccy)

                    Dim strToAcc16 = Trim(ss(37))
                    Dim C16 = Val(ss(38))
                    Dim acc16 = Mezan.Account.Get_Acc_Id(strToAcc16, Ccy)

                    Dim strToAcc17 = Trim(ss(39))
                    Dim C17 = Val(ss(40))
                    Dim acc17 = Mezan.Account.Get_Acc_Id(strToAcc17, Ccy)

                    Dim strToAcc18 = Trim(ss(41))
                    Dim C18 = Val(ss(42))
                    Dim acc18 = Mezan.Account.Get_Acc_Id(strToAcc18, Ccy)

                    Dim strToAcc19 = Trim(ss(43))
                    Dim C19 = Val(ss(44))
                    Dim acc19 = Mezan.Account.Get_Acc_Id(strToAcc19, Ccy)

                    Dim strToAcc20 = Trim(ss(45))
                    Dim C20 = Val(ss(46))
                    Dim acc20 = Mezan.Account.Get_Acc_Id(strToAcc20, Ccy)
                    '################################################################
                    Ret = Add_Kaid(FromBrn, FuncId, EntDesc,
                                        acc1, C1, acc2, C2, acc3, C3, acc4, C4, acc5, C5, acc6, C6, acc7, C7, acc8, C8,
                                        acc9, C9, acc10, C10, acc11, C11, acc12, C12, acc13, C13, acc14, C14, acc15, C15,
                                        acc16, C16, acc17, C17, acc18, C18, acc19, C19, acc20, C20)
                Case 225
                    Dim KaidId As Long = Trim(ss(4))
                    Ret = Delete_Kaid(FromBrn, KaidId)

                Case 9990
                    Dim IsHQstr = Trim(ss(4))

                    ' The per-socket IsHQ flag, later passed to the data functions, is set by
                    ' comparing field 4 with a fixed code. The reply is always "OK990_".
                    sok.IsHQ = (IsHQstr = "YOUR_ADVANCE_CODE")

                    Ret = "OK990_"

                Case 9999
                    ' When startUpdate returns True, the process ends immediately and no reply is
                    ' returned.
                    If startUpdate() Then
                        End
                    End If

            End Select
        End If

        ' Logged commands are stored in RMT_Orders_In with O_State 1 when the reply starts with
        ' "OK" and 0 otherwise. ChkOrder looks up this same table by OrderId to reject repeated
        ' orders.
        If LogOK Then 'Add to Orders history

            Dim t As String = Format(Mezan.System.Get_ServerDateTime(), "yyyy/MM/dd HH:mm:ss")

            Dim st As String = "0"
            If Ret.Substring(0, 2) = "OK" Then st = "1"
            ' Single quotes in the order id and request text are doubled so they stay inside the
            ' N'...' literals.
            Dim SQL As String = "INSERT INTO RMT_Orders_In (Branch, UserId, OrderId, O_Desc, O_Date, O_State, O_Command,O_BDate) VALUES (" _
            & Val(Key) & ", " & UserId & ", N'" & Replace(Order, "'", "''") & "',N'" & Replace(os, "'", "''") & "', '" & t & "'," & st & "," & Cmd_Id & ",'" & Mezan.System.Business_Date & "')"
            Mezan.Data.ExecuteNonQuery(SQL)


            Dim Rs As New DataTable
            ' @@IDENTITY is read right after the insert to obtain the new row's id for LogId.
            Rs = Mezan.Data.Fill_Table("select @@IDENTITY")
            LogId = FixNull(Rs.Rows(0)(0))
            Rs.Dispose()

        Else
            DataResultType = 0
            If Ret = "" Then Ret = "Error_10|" & "أمر غير صحيح"

        End If
        ' A bank mismatch overrides whatever reply was produced.
        If Cmd_Id = -1 Then Ret = "Error_12|" & "أمر غير معّرف"
        ' Ret1 is only the log summary. For several commands it is replaced by a short description
        ' so large payloads are not written to the log, while Ret remains what is sent.
        Dim Ret1 As String = Ret.Trim
        If Cmd_Id = 3 AndAlso InStr(Ret1.ToUpper, "ERROR_") = 0 Then
            Ret1 = "Pic " & LogVal
        End If
        If (Cmd_Id = 200 Or Cmd_Id = 202) AndAlso InStr(Ret1.ToUpper, "ERROR_") = 0 Then

            ' The row count is the number of "|"-separated pieces of the reply minus two.
            Ret1 = "History " & "Acc=" & os.Split("|")(4) & "-" & os.Split("|")(5) & " Date=" & os.Split("|")(6) & " Rows=" & (Ret.Split("|").Length - 2)
        End If
        If Cmd_Id = 9 Then Ret1 = "Server Info: " & "Database: " & RMT_DataBase & ", Branch Name: " & Mezan.System.Branch_Name
        If Cmd_Id = 15 Then Ret1 = "List Of Log files"
        If Cmd_Id = 16 Or (Cmd_Id = 17 AndAlso InStr(Ret1.ToUpper, "ERROR_") = 0) Then Ret1 = "LogFile " & LogVal
        If Cmd_Id = 60 Then

            ' For example, "a^b^c|1^2^3|" gives Rows = 3 - 1 = 2 and Cols = 3, taken from the "^"
            ' pieces of the first segment.
            Ret1 = " Rows =" & (Ret.Split("|").Length - 1) & ", Cols=" & (Ret.Split("|")(0)).Split("^").Length

        End If
        If Cmd_Id = 50 Then

            Ret1 = "Rep=" & os.Split("|")(4) & ",Date=" & os.Split("|")(5) & ",Start=" & os.Split("|")(6) & ",Linght=" & os.Split("|")(7) & ",Where=" & os.Split("|")(8)
        End If
        If Ret1 <> "" Then
            Add_To_Log(">" & SockData & "-" & Ret1, Order_Sgin, False, False)
        End If
        Dim Ret_Str As String
        ' DataResultType is reset to 0 at the start of RetSock. When it is still 0 the reply is
        ' encoded with Secret, the counterpart of the Resecret decoding of the input. Any other
        ' value sends Ret unchanged.
        If DataResultType = 0 Then
            Ret_Str = Secret(Ret)
        Else
            Ret_Str = Ret
        End If

        ' Records, in TickCount milliseconds, when the last command was handled.
        LastCommand = System.Environment.TickCount
        RetSock = Ret_Str

    End Function
    Public Sub ChangeIcon(ByVal i As Integer)

        ' Image i of ImageList1 is turned into an icon handle and used for both the form and the
        ' tray icon, so i must be a valid index in that list.
        frmMain.Icon = System.Drawing.Icon.FromHandle(CType(frmMain.ImageList1.Images(i), System.Drawing.Bitmap).GetHicon())

        frmMain.NotifyIcon1.Icon = frmMain.Icon

    End Sub
    Public Sub Refrish_RMT_State_Detaile()

        ' Rows are ordered by SV_Name, so Mode_EOD_State comes before RMT_RemoteActive, which
        ' comes before the Sys_ names. The code relies on that: row 0 is read as the end-of-day
        ' state and row 1 as RemoteActive. If either value is absent, the rows shift.
        Dim S = "SELECT SV_Name,SV_Value,GETDATE()AS Expr1 FROM DORDANOR_System_Values" _
                  & " WHERE(SV_Name = 'RMT_RemoteActive')OR(SV_Name='Mode_EOD_State')OR(SV_Name='Sys_BusinessDate')OR(SV_Name='Sys_BranchNum')OR(SV_Name='Sys_BankNum')OR(SV_Name='Sys_BankName')OR(SV_Name='Sys_BranchName')" _
                 & " ORDER BY SV_Name"
        ' Any failure is swallowed by the empty Catch, leaving the previous EOD_State,
        ' RemoteActive and ServerDate values in place.
        Try
            Dim Rs = Mezan.Data.Fill_Table(S)
            EOD_State = Rs.Rows(0).Item(1).ToString.Trim
            RemoteActive = Rs.Rows(1).Item(1).ToString.Trim
            ' The date comes from the GETDATE() column of the first row, so the server's clock is
            ' used rather than the local one.
            ServerDate = Rs.Rows(0).Item(2).ToString.Trim
            If IsDate(ServerDate) Then
                ServerDate = CDate(Format(CType(ServerDate, Date), "yyyy/MM/dd HH:mm:ss"))
            End If
            Rs.Dispose()

        Catch ex As Exception

        End Try


    End Sub

    Public Sub RefreshData(ByVal url As String)
        On Error Resume Next

        Dim Mesg As String = ""
        Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(url)

        Dim response As System.Net.WebResponse = request.GetResponse()
        Dim data = response.ContentLength
        response.Close()


        Dim x As String() = Mesg.Split(vbCr)
        For I = 0 To UBound(x)
            Dim k = x(I).Split(",")

            Dim thread As Integer = Val(k(0))
            Dim text1 As String = k(1).Trim
            Dim text2 As String = k(2).Trim
            Dim text3 As String = k(3).Trim
            Dim text4 As String = k(4).Trim


        Next
    End Sub


    ''' <summary>
    ''' Returns False to reject an order, putting the error text in msg and sometimes setting Cmd_Id
    ''' to 999. An order id already present in RMT_Orders_In is rejected with msg left empty, which
    ''' RetSock turns into Error_10. When IsExe() is False, both the duplicate check and the branch
    ''' check are skipped.
    ''' </summary>
    Public Function ChkOrder(ByVal ord As String, ByVal fromBrn As Integer, ByRef Cmd_Id As Integer, ByVal BuDate As Date, ByRef msg As String) As Boolean
        On Error Resume Next
        msg = ""

        ' The bank id is read from the three characters at positions 12 to 14 of the order id. For
        ' example, "...001" at those positions gives 1.
        Dim OBKId = Val(ord.Substring(11, 3))
        Dim Rs As New DataTable
        Rs = Mezan.Data.Fill_Table("SELECT * FROM RMT_Orders_In WHERE (OrderId = N'" & Replace(ord, "'", "''") & "')")

        ChkOrder = (Rs.Rows.Count = 0)
        If Not IsExe() Then ChkOrder = True

        Rs.Dispose()
        Dim EODState As Integer = Val(Mezan.System.SystemValue_Get("Mode_EOD_State"))
        ' Checks run in order and stop at the first failure: bank, branch, remote access off
        ' (RemoteActive 0), transactions needing RemoteActive of at least 2, and transactions
        ' whose order date differs from the business date.
        If ChkOrder = True Then
            If Mezan.System.Bank_Id <> OBKId Then
                msg = "Error_08| خطأ غير محدد في الإتصال"
                Cmd_Id = 999

                Add_To_Log("FromBank=" & OBKId & " , Bnk=" & Mezan.System.Bank_Id, "", False, False)
                ChkOrder = False
            ElseIf Mezan.System.Branch_Id <> fromBrn And IsExe() Then
                msg = "Error_09| خطأ غير محدد في الإتصال"
                Cmd_Id = 999
                ChkOrder = False
            ElseIf RemoteActive = 0 Then
                msg = "Error_05|" & "لا يمكن التعامل مع هذا الفرع عن بعد"
                Cmd_Id = 999
                ChkOrder = False
            ElseIf IsTransaction And RemoteActive < 2 Then
                msg = "Error_21|" & "لا يمكن إجراء عمليات على الفرع"
                ChkOrder = False
            ElseIf IsTransaction And (BuDate <> Mezan.System.Business_Date) Then
                msg = "Error_20|" & "تاريخ الفرع المطلوب غير مطابق"
                ChkOrder = False
            End If
        End If
        ' The end-of-day checks also run after a duplicate rejection, because that rejection
        ' leaves msg empty.
        If msg = "" Then
            ' And binds tighter than Or, so this reads as EODState = 1 Or (EODState = 2 And
            ' IsTransaction). State 1 blocks every command, while state 2 blocks only
            ' transactions.
            If EODState = 1 Or EODState = 2 And IsTransaction Then
                msg = "Error_30|" & "الفرع في طور اجراءات نهاية اليوم"
                Cmd_Id = 999
                ChkOrder = False
            ElseIf (EODState = 3) Then
                msg = "Error_31|" & "لم يتم الاتصال بقاعدة بيانات الفرع المطلوب"
                Cmd_Id = 999
                ChkOrder = False
            End If
        End If


    End Function

    ''' <summary>
    ''' Inserts a user row only when no row exists for the pair of user id and branch id, so
    ''' repeated command 1 requests do not add duplicates. Errors are swallowed.
    ''' </summary>
    Public Sub AddUser(ByVal BId As Integer, ByVal UId As Integer, ByVal UserName As String) 'UserAccess

        On Error Resume Next


        Dim Rs As New DataTable
        Rs = Mezan.Data.Fill_Table("Select * FROM RMT_Users WHERE Us_Id=" & UId & " And Br_Id=" & BId)
        If Rs.Rows.Count = 0 Then
            Mezan.Data.ExecuteNonQuery("INSERT INTO RMT_Users (Us_Id, Br_Id, Name, Active) VALUES (" _
            & UId & ", " & BId & ", " & "N'" & Replace(UserName, "'", "''") & "', 1)")
        End If
        Rs.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the last IPv4 ("InterNetwork") address found among the host's addresses, or an empty
    ''' string when there is none.
    ''' </summary>
    Public Function GetIP4Address() As String
        Dim IP4Address As String = String.Empty

        For Each ipa As System.Net.IPAddress In System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName())

            If ipa.AddressFamily.ToString() = "InterNetwork" Then
                IP4Address = ipa.ToString()
            End If
        Next

        Return IP4Address
    End Function

End Module
