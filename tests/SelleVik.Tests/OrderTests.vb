Imports System.Drawing

''' <summary>Every remote order and the rules they rest on, sent as a remote branch sends them.</summary>
Partial Public Class BranchTests

    ''' <summary>A confirmed account of currency 1 that remote branches may work on; its id.</summary>
    Private Function NewAccount(ByVal num As String, Optional ByVal name As String = "زبون", Optional ByVal state As Integer = 0, Optional ByVal mobile As String = "") As String
        ' Every account gets currency 1 and 'R1' in MA_Renritix_Id, which order 6 later matches
        ' together with the mobile; Ma_AcState defaults to 0, while states 1 and 2 make orders
        ' answer Error_91.
        B.Sql("INSERT INTO ECS_Master (Ma_AcNum, Ma_Ccy, Ma_Name, Ma_AcState, Ma_Mobile, MA_Renritix_Id) VALUES (@p0, 1, @p1, @p2, @p3, 'R1')", num, name, state, mobile)
        ' The generated id is read back by account number, so each test uses its own number and
        ' this lookup finds the row just inserted.
        Dim id As String = B.Value("SELECT Ma_AccId FROM ECS_Master WHERE Ma_AcNum = @p0", num)
        ' The ECS_Master_SC row is keyed by the generated id, so it can only be written after the
        ' read above.
        B.Sql("INSERT INTO ECS_Master_SC (MS_AccId, MA_SC39) VALUES (@p0, '10')", id)
        Return id
    End Function

    ''' <summary>
    ''' Rows are written as branch 5 with entry mode 10, the pair that order 215 accepts; positive
    ''' amounts are deposits and negative ones withdrawals, as the history and ledger replies show.
    ''' </summary>
    Private Sub Entry(ByVal trId As Integer, ByVal acc As String, ByVal amount As Decimal, ByVal code As Integer, ByVal day As String, ByVal desc As String)
        B.Sql("INSERT INTO ECS_Transaction_Today (TR_Id, TR_AccId, TR_Amount, TR_Code, TR_Desc, TR_Branch, TR_EntryMode, TR_Date) VALUES (@p0, @p1, @p2, @p3, @p4, 5, 10, @p5)", trId, acc, amount, code, desc, day)
    End Sub

    <Fact>
    Public Sub Order1_CustomerInformationRegistersTheRemoteUser()
        Dim acc As String = NewAccount("2001", "سعيد")
        Entry(70001, acc, 700, 5, "2026-01-05", "dep")
        Using r As New Remote
            ' The '^'-separated reply puts the status and customer name in field 0, the balance
            ' with three decimals in field 7 (the 700 deposit gives 700.000), the account id in
            ' field 16 and the account number in field 29.
            Dim f() As String = r.Order("1", "2001", "1", "samer").Split("^"c)
            Assert.Equal({"OK001_سعيد", "700.000", acc, "2001"}, {f(0), f(7), f(16), f(29)})
        End Using
        ' The fourth order argument is stored as the remote user's name, here under user 7 and
        ' branch 9.
        Assert.Equal("samer", B.Value("SELECT Name FROM RMT_Users WHERE Us_Id = 7 AND Br_Id = 9"))
        ' The incoming order is recorded in RMT_Orders_In with its command and with its arguments
        ' in O_Desc, and this one ends in state 1.
        Assert.Equal("1", B.Value("SELECT O_State FROM RMT_Orders_In WHERE O_Command = 1 AND O_Desc LIKE '%|2001|%'"))
        ' Once Ma_CustClass may be NULL and is NULL for this account, the same order answers
        ' Error_13 instead of OK001_.
        B.Sql("ALTER TABLE ECS_Master MODIFY Ma_CustClass INT NULL DEFAULT 0")
        B.Sql("UPDATE ECS_Master SET Ma_CustClass = NULL WHERE Ma_AccId = @p0", acc)
        Using r As New Remote
            Assert.StartsWith("Error_13|", r.Order("1", "2001", "1", "samer"))
        End Using
    End Sub

    <Fact>
    Public Sub Order2And200_AccountHistory()
        Dim acc As String = NewAccount("2002")
        Entry(70002, acc, 1000, 5, "2026-01-05", "dep")
        Entry(70003, acc, -300, 3, "2026-02-01", "wd")
        Using r As New Remote
            ' The arguments are account number, currency, start date and two flags; the reply
            ' starts with OK200_ even for order 2, followed by '|'-separated rows of '^' fields.
            Dim reply As String = r.Order("2", "2002", "1", "2026/01/10", "0", "0")
            Assert.StartsWith("OK200_1000^2026/01/10|زبون^", reply)
            Assert.Contains("|0^^3^سحب|", reply)
            ' The last row's second field counts the days from the start date to the entry:
            ' 2026/01/10 to 2026-02-01 gives 22, and the same entry seen from 2026/01/01 below
            ' gives 31.
            Assert.EndsWith("|0^0^0^رصيد سابق^0|-300^22^3^wd^-300", reply)
            ' Order 200 with both flags set to 1 returns the same rows with English labels, where
            ' order 2 with flags 0 gave the other labels.
            reply = r.Order("200", "2002", "1", "2026/01/01", "1", "1")
            Assert.StartsWith("OK200_1000^2026/01/01|", reply)
            Assert.Contains("|0^^3^Withdrawal|-300^", reply)
            Assert.EndsWith("^0^Current balance^0|0^0^0^Previous balance^0|-300^31^3^wd^-300", reply)
        End Using
    End Sub

    <Fact>
    Public Sub Order201And202_LastTransactionsAndTransactionsForSms()
        Dim acc As String = NewAccount("2201", mobile:="0933000201")
        Entry(80001, acc, 500, 5, "2026-03-01", "in")
        Entry(80002, acc, -20, 3, "2026-03-02", "out")
        Using r As New Remote
            ' Order 201 takes the account id rather than its number and lists the newest entry
            ' first, with the amount unsigned and a separate '+' or '-' column: -20 becomes 20.000
            ' with '-'.
            Assert.Equal("Date^Amount^Signal|2026/03/02^20.000^-|2026/03/01^500.000^+", r.Order("201", acc, "0", "5", "0"))
            ' Order 202 takes a transaction id; from 80001 its list, after a header row, includes
            ' the later 80002 with the account's mobile and the signed amount -20.000.
            Dim rows() As String = r.Order("202", "80001").Split("|"c)
            Assert.Equal("TR_Id^TR_Date^Ma_AcNum^Ma_Ccy^Ma_Name^Ma_Mobile^TR_Amount^TR_Code^TR_Desc", rows(0))
            Assert.Contains("80002^2026/03/02^2201^1^زبون^0933000201^-20.000^3^out", rows)
        End Using
    End Sub

    <Fact>
    Public Sub Order3_SignatureIsSentAsCompressedJpeg()
        Dim acc As String = NewAccount("2003")
        Using bmp As New Bitmap(40, 20), ms As New MemoryStream
            ' The signature is stored as an uncompressed bitmap, so the JPEG markers checked below
            ' come from the order's conversion.
            bmp.Save(ms, Imaging.ImageFormat.Bmp)
            B.Sql("INSERT INTO ECS_Signatures (SG_AccId, SG_Image) VALUES (@p0, @p1)", acc, ms.ToArray)
        End Using
        Using r As New Remote
            ' AskRaw keeps the binary reply as bytes; the reply starts with the JPEG marker FF D8
            ' FF and keeps the 40 by 20 size.
            Dim pic() As Byte = r.AskRaw(Remote.Request("3", {"2003", "1", "1"}))
            Assert.Equal({&HFF, &HD8, &HFF}, pic.Take(3).Select(Function(x) CInt(x)).ToArray)
            Using img As Image = Image.FromStream(New MemoryStream(pic))
                Assert.Equal(New Size(40, 20), img.Size)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Order4To6_ChequeStateSmsCodeAccountFromMobile()
        Dim acc As String = NewAccount("2004", "هدى", mobile:="0933000004")
        ' The values are inserted by column position as the account id, 555 and 3; order 4 asked
        ' for 555 replies with that 3.
        B.Sql("INSERT INTO ECS_Cheques VALUES (@p0, 555, 3)", acc)
        Using r As New Remote
            Assert.Equal("OK004_3", r.Order("4", "2004", "1", "555"))
            ' Order 5 takes the account id and answers a four-digit code that it also stores in
            ' MA_Renritix_Code; Substring(6) drops 'OK005_' so the two can be compared.
            Dim code As String = r.Order("5", acc, "1")
            Assert.Matches("^OK005_[0-9]{4}$", code)
            Assert.Equal(code.Substring(6), B.Value("SELECT MA_Renritix_Code FROM ECS_Master WHERE Ma_AccId = @p0", acc))
            ' Order 6 finds the account by mobile and 'R1' and replies with the id, the number,
            ' currency 1, the currency's name, the customer name and two empty fields.
            Assert.Equal("OK_" & acc & "^2004^1^ليرة سورية^هدى^^", r.Order("6", "0933000004", "R1"))
        End Using
    End Sub

    <Fact>
    Public Sub Order9And10_ServerInformationAndRemoteUsers()
        Using r As New Remote
            ' Order 9 answers '|'-separated server details: field 0 carries branch number 5 after
            ' OK009_, field 7 the host and field 8 the database name.
            Dim f() As String = r.Order("9", "x").Split("|"c)
            Assert.Equal({"OK009_5", "0", "2", "localhost", Branch.DbName, "1"}, {f(0), f(2), f(5), f(7), f(8), f(13)})
            ' Order 10 lists the remote users as id '^' name, each followed by '|'.
            Assert.Equal("OK010_2^سامر|", r.Order("10", "x"))
        End Using
    End Sub

    <Fact>
    Public Sub Order15To17_LogFilesListedDecodedAndSent()
        ' Log files are named Zgl_, host, database and today's date, so this is the file being
        ' written while the test runs.
        Dim name As String = "Zgl_localhost-" & Branch.DbName & "-" & Format(Now, "yyyy-MM-dd") & ".log"
        Using r As New Remote
            Assert.Contains(name & "|", r.Order("15", "x"))
            ' Order 16 with '0' returns a decoded log, which already holds the line for the order
            ' 15 just sent from 127.0.0.1.
            Dim decoded As String = r.Order("16", "0")
            Assert.StartsWith("OK016_localhost-^^Log File " & name & "|", decoded)
            Assert.Contains("^SG^Cmd=15 < 127.0.0.1$015B9U7-", decoded)
            Dim sent() As Byte = r.AskRaw(Remote.Request("17", {name}))
            ' Only the first sent.Length bytes are compared, because each order is logged and the
            ' file keeps growing after order 17 has read it.
            Assert.Equal(sent, File.ReadAllBytes(SelleVik.modGlobal.Log_Path & name).Take(sent.Length).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub Order18_RebootReachesOnlyTheShutdownStandIn()
        Dim recorded As String = Path.Combine(Environ("Temp"), "shutdown.args")
        ' Deleting the record first ensures that a file found below was written for this order.
        File.Delete(recorded)
        Using r As New Remote
            r.Order("18", "x")
        End Using
        ' The record can appear after the reply has arrived, so the test polls for it instead of
        ' reading it at once.
        Assert.True(Branch.WaitFor(Function() File.Exists(recorded)))
        Assert.Equal("/f -r -t 00", File.ReadAllText(recorded).Trim)
    End Sub

    <Fact>
    Public Sub Order120To131_CashTransfersDownAndUp()
        Dim acc As String = NewAccount("2120")
        Using r As New Remote
            ' The order 120 arguments are account number, currency, amount, two zeros, description
            ' and the sender's transaction id 31; the request is kept so that its id can be found
            ' in order 20's list.
            Dim request As String = Remote.Request("120", {"2120", "1", "400.25", "0", "0", "from 9", "31"})
            ' Substring(6) strips the status prefix and leaves the local transaction id, which
            ' order 121 uses later.
            Dim down As String = r.Ask(request).Substring(6)
            ' Only rows with TR_DF below 100 are counted; 400.25 is stored as 400.250.
            Assert.Equal("400.250", B.Value("SELECT SUM(TR_Amount) FROM ECS_Transaction_Today WHERE TR_AccId = @p0 AND TR_DF < 100", acc))
            ' The journal links the local id to remote id 31, with function 21 and state 1 until
            ' the transfer is confirmed.
            Assert.Equal("21^31^1", B.Value("SELECT CONCAT_WS('^', Func, R_Trans_Id, State) FROM RMT_Trans_Jornal WHERE L_Trans_Id = @p0", down))
            Assert.Contains("I^" & request.Split("^"c)(0) & "^1|", r.Order("20", "x"))
            ' Order 121 confirms the down transfer and moves its journal state to 100.
            Assert.Equal("OK121_", r.Order("121", down))
            Assert.Equal("100", B.Value("SELECT State FROM RMT_Trans_Jornal WHERE L_Trans_Id = @p0", down))
            ' Order 130 takes account, currency, amount, a zero, remote id 41 and then the
            ' description, which is a different order from order 120.
            Dim up As String = r.Order("130", "2120", "1", "250.75", "0", "41", "to 9").Substring(6)
            ' The sum is -250.750 and not 400.250 - 250.750 = 150.000, because the confirmed
            ' transfer's rows no longer have TR_DF below 100.
            Assert.Equal("-250.750", B.Value("SELECT SUM(TR_Amount) FROM ECS_Transaction_Today WHERE TR_AccId = @p0 AND TR_DF < 100", acc))
            Assert.Equal("31^41^1", B.Value("SELECT CONCAT_WS('^', Func, R_Trans_Id, State) FROM RMT_Trans_Jornal WHERE L_Trans_Id = @p0", up))
            Assert.Equal("OK131_", r.Order("131", up))
            ' With the journal table renamed, order 120 fails; the rename is undone in Finally so
            ' later tests still find the table.
            B.Sql("RENAME TABLE RMT_Trans_Jornal TO RMT_Trans_Jornal_Off")
            Try
                Assert.StartsWith("Error_", r.Order("120", "2120", "1", "5", "0", "0", "no journal", "32"))
            Finally
                B.Sql("RENAME TABLE RMT_Trans_Jornal_Off TO RMT_Trans_Jornal")
            End Try
            ' The empty sum shows that the failed order left no row and that order 131 also took
            ' the up transfer out of the sum.
            Assert.Equal("", B.Value("SELECT SUM(TR_Amount) FROM ECS_Transaction_Today WHERE TR_AccId = @p0 AND TR_DF < 100", acc))
        End Using
    End Sub

    <Fact>
    Public Sub Order60And601_SelectOnlyAndExecute()
        NewAccount("2060", "ماهر")
        Using r As New Remote
            ' Order 60 runs SELECT statements and replies with a header row and then the data
            ' rows; a DELETE answers Error_10.
            Assert.Equal("OK60_Ma_AcNum^Ma_Name|2060^ماهر", r.Order("60", "SELECT Ma_AcNum, Ma_Name FROM ECS_Master WHERE Ma_AcNum = '2060'", "0"))
            Assert.StartsWith("Error_10|", r.Order("60", "DELETE FROM ECS_Master WHERE Ma_AcNum = '2060'", "0"))
            ' With '1' as the last argument, datetimes come back as yyyy/MM/dd HH:mm:ss.
            Assert.Equal("OK60_d|2026/01/02 15:04:05", r.Order("60", "SELECT CAST('2026-01-02 15:04:05' AS DATETIME) AS d", "1"))
            ' Order 601 executes the statement and replies with an empty string; the change is
            ' checked after the session closes.
            Assert.Equal("", r.Order("601", "UPDATE ECS_Master SET Ma_Email = 'm@x' WHERE Ma_AcNum = '2060'"))
        End Using
        Assert.Equal("m@x", B.Value("SELECT Ma_Email FROM ECS_Master WHERE Ma_AcNum = '2060'"))
    End Sub

    <Fact>
    Public Sub Order70And710And80_SearchLedgerSystemValue()
        Dim acc As String = NewAccount("2070", "إبراهيم الأسعد")
        Entry(90001, acc, -45, 3, "2026-04-01", "x")
        Using r As New Remote
            ' The search text differs from the stored name in its first letter and still matches
            ' it.
            Assert.Contains("2070^1^إبراهيم الأسعد|", r.Order("70", "ابراهيم"))
            Dim ledger As String = r.Order("710", "2026/12/31")
            Assert.StartsWith("OK710_AccNum^Ccy^Name^Debit^Credit^Balance|", ledger)
            ' In the ledger up to 2026/12/31, a -45 entry shows as debit 45.000, credit 0.000 and
            ' balance -45.000.
            Assert.Contains("|2070^1^إبراهيم الأسعد^45.000^0.000^-45.000", ledger)
            ' Order 80 sets the named system value, which is checked in ECS_System_Values below.
            Assert.Equal("OK080_OK", r.Order("80", "RMT_HTTP_Bdata", "http://hq"))
        End Using
        Assert.Equal("http://hq", B.Value("SELECT SV_Value FROM ECS_System_Values WHERE SV_Name = 'RMT_HTTP_Bdata'"))
    End Sub

    <Fact>
    Public Sub Order210And215_TransactionByCode()
        Dim debit As String = NewAccount("2210"), credit As String = NewAccount("2211")
        Using r As New Remote
            ' The order 210 arguments are debit account number, credit account number, currency,
            ' 5, amount, 0, description and 1; Substring(7) leaves the new transaction id that
            ' both rows share.
            Dim tr As String = r.Order("210", "2210", "2211", "1", "5", "150", "0", "by code", "1").Substring(7)
            ' The debit row holds -150 with branch 5 and entry mode 10, and the credit row holds
            ' +150 under the same TR_Id.
            Assert.Equal("-150.000^5^10", B.Value("SELECT CONCAT_WS('^', TR_Amount, TR_Branch, TR_EntryMode) FROM ECS_Transaction_Today WHERE TR_Id = @p0 AND TR_AccId = @p1", tr, debit))
            Assert.Equal("150.000", B.Value("SELECT TR_Amount FROM ECS_Transaction_Today WHERE TR_Id = @p0 AND TR_AccId = @p1", tr, credit))
            ' Order 215 refuses with Error_9002 when the rows' branch is not 5 or their entry mode
            ' is NULL, and it succeeds once both values are restored.
            B.Sql("UPDATE ECS_Transaction_Today SET TR_Branch = 6 WHERE TR_Id = @p0", tr)
            Assert.StartsWith("Error_9002|", r.Order("215", tr))
            B.Sql("UPDATE ECS_Transaction_Today SET TR_Branch = 5, TR_EntryMode = NULL WHERE TR_Id = @p0", tr)
            Assert.StartsWith("Error_9002|", r.Order("215", tr))
            B.Sql("UPDATE ECS_Transaction_Today SET TR_EntryMode = 10 WHERE TR_Id = @p0", tr)
            Assert.Equal("OK_215", r.Order("215", tr))
        End Using
        ' After order 215, every row of the debit account has TR_DF of at least 100.
        Assert.Equal("100", B.Value("SELECT MIN(TR_DF) FROM ECS_Transaction_Today WHERE TR_AccId = @p0", debit))
    End Sub

    <Fact>
    Public Sub Order220And225_JournalEntry()
        NewAccount("2220") : NewAccount("2221") : NewAccount("2222")
        ' The arguments are 5, a description, the currency, and then account and amount pairs that
        ' sum to zero (-100 + 60 + 40).
        Dim lines As New List(Of String) From {"5", "kaid", "1", "2220", "-100", "2221", "60", "2222", "40"}
        ' The request is padded with empty strings to 43 arguments in all.
        lines.AddRange(Enumerable.Repeat("", 34))
        Using r As New Remote
            Dim kaid As String = r.Order("220", lines.ToArray).Substring(7)
            ' The group holds three rows that sum to 0; Replace turns '3^0.000' into '3^0'.
            Assert.Equal("3^0", B.Value("SELECT CONCAT_WS('^', COUNT(*), SUM(TR_Amount)) FROM ECS_Transaction_Today INNER JOIN ECS_Transaction_Group ON TR_Id = TG_TrId WHERE TG_Id = @p0 AND TR_DF < 100", kaid).Replace(".000", ""))
            Dim entryMode As String = "UPDATE ECS_Transaction_Today SET TR_EntryMode = @p1 WHERE TR_Id IN (SELECT TG_TrId FROM ECS_Transaction_Group WHERE TG_Id = @p0)"
            ' A NULL entry mode makes order 225 refuse the journal entry with Error_9002.
            B.Sql(entryMode, kaid, DBNull.Value)
            Assert.StartsWith("Error_9002|", r.Order("225", kaid))
            B.Sql(entryMode, kaid, 10)
            Assert.Equal("OK_225", r.Order("225", kaid))
            ' A second order 225 for the same entry is refused as well.
            Assert.StartsWith("Error_9002|", r.Order("225", kaid))
        End Using
    End Sub

    <Fact>
    Public Sub Order9990_HeadOfficeSessionPassesAccountState()
        NewAccount("2990", state:=1)
        Using r As New Remote
            ' An account in state 1 is refused until order 9990 opens a head-office session on
            ' this connection, after which the same order succeeds.
            Assert.StartsWith("Error_91|", r.Order("1", "2990", "1", "u"))
            Assert.Equal("OK990_", r.Order("9990", "YOUR_ADVANCE_CODE"))
            Assert.StartsWith("OK001_", r.Order("1", "2990", "1", "u"))
        End Using
    End Sub

    <Fact>
    Public Sub Rule_RepeatedOrderIdAndWrongBranchAreRefused()
        NewAccount("2301")
        ' The same request text is sent twice: the first send answers OK004_0 because no cheque
        ' row was inserted, and the repeat answers Error_10.
        Dim request As String = Remote.Request("4", {"2301", "1", "1"})
        Using r As New Remote
            Assert.Equal("OK004_0", r.Ask(request))
            Assert.StartsWith("Error_10|", r.Ask(request))
            ' A sender of '6!1' answers Error_09, while '5!2' in the session tests gets Error_12.
            Assert.StartsWith("Error_09|", r.Ask(Remote.Request("4", {"2301", "1", "1"}, From:="6!1")))
        End Using
    End Sub

    <Fact>
    Public Sub Rule_RemoteAccessOffAndEndOfDayStatesRefuse()
        NewAccount("2302")
        Using r As New Remote
            Try
                ' A Mode_EOD_State of 1 refuses with Error_30 and a state of 3 with Error_31; at 0
                ' orders run again.
                B.Sql("UPDATE ECS_System_Values SET SV_Value = '1' WHERE SV_Name = 'Mode_EOD_State'")
                Assert.StartsWith("Error_30|", r.Order("4", "2302", "1", "1"))
                B.Sql("UPDATE ECS_System_Values SET SV_Value = '3' WHERE SV_Name = 'Mode_EOD_State'")
                Assert.StartsWith("Error_31|", r.Order("4", "2302", "1", "1"))
                B.Sql("UPDATE ECS_System_Values SET SV_Value = '0' WHERE SV_Name = 'Mode_EOD_State'")
                ' With RMT_RemoteActive at 1, order 1 still runs but transfer order 120 answers
                ' Error_21; at 0, order 1 runs and order 4 answers Error_05.
                B.Sql("UPDATE ECS_System_Values SET SV_Value = '1' WHERE SV_Name = 'RMT_RemoteActive'")
                Assert.StartsWith("OK001_", r.Order("1", "2302", "1", "u"))
                Assert.StartsWith("Error_21|", r.Order("120", "2302", "1", "10", "0", "0", "x", "1"))
                B.Sql("UPDATE ECS_System_Values SET SV_Value = '0' WHERE SV_Name = 'RMT_RemoteActive'")
                Assert.StartsWith("OK001_", r.Order("1", "2302", "1", "u"))
                Assert.StartsWith("Error_05|", r.Order("4", "2302", "1", "1"))
            Finally
                ' The system values are reset to 0 and 2 in Finally, so a failed assertion doesn't
                ' leave later tests refused.
                B.Sql("UPDATE ECS_System_Values SET SV_Value = '0' WHERE SV_Name = 'Mode_EOD_State'")
                B.Sql("UPDATE ECS_System_Values SET SV_Value = '2' WHERE SV_Name = 'RMT_RemoteActive'")
                ' OnUI is given a function, so the lambda returns 0 although only the refresh call
                ' matters.
                B.OnUI(Function()
                           SelleVik.modRemote.Refrish_RMT_State_Detaile()
                           Return 0
                       End Function)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Rule_AccountMissingFrozenOrWithNotesIsRefused()
        NewAccount("2303", state:=2)
        Dim noted As String = NewAccount("2304")
        B.Sql("INSERT INTO ECS_Notes (NT_AccId, NT_Text) VALUES (@p0, 'stop')", noted)
        Using r As New Remote
            ' An unknown account number answers Error_90, state 2 answers Error_91, and an account
            ' with a row in ECS_Notes answers Error_92.
            Assert.StartsWith("Error_90|", r.Order("4", "9999999", "1", "1"))
            Assert.StartsWith("Error_91|", r.Order("4", "2303", "1", "1"))
            Assert.StartsWith("Error_92|", r.Order("120", "2304", "1", "10", "0", "0", "x", "1"))
        End Using
        ' The refused transfer wrote no transaction for the account with the note.
        Assert.Null(B.Value("SELECT TR_Id FROM ECS_Transaction_Today WHERE TR_AccId = @p0", noted))
    End Sub
End Class
