''' <summary>
''' Wraps calls into the Mezan transaction, data and account libraries and turns each result into a
''' delimited reply string: a status prefix such as "OK_210_", "OK200_" or
''' "Error_&lt;number&gt;|&lt;text&gt;", then fields joined by "^" and records joined by "|". The
''' posting and delete functions run under On Error Resume Next and read Err afterwards, so a failed
''' library call becomes an error string rather than an exception. Before deleting, the delete
''' functions query today's transaction tables and go ahead only when the record's branch matches
''' the caller's and its entry mode equals App_Id. Add_Kaid fills the shared Mezan.Transaction.Kaid
''' item buffer, so its clear, add and post steps must run in that order. The reporting functions
''' flatten library DataTables into the same "^" and "|" layout.
''' </summary>
Module modTransaction

    ''' <summary>
    ''' Posts one coded transaction between a credit account and a debit account. The untyped
    ''' parameters are passed straight through to TransByCode.Add. Any nonzero id returned counts as
    ''' success, so an id of 5123 yields "OK_210_5123".
    ''' </summary>
    Public Function Add_TransByCode(ByVal Brn, ByVal C_Accid, ByVal D_Accid, ByVal Tr, ByVal Amount, ByVal Chq, ByVal Desc, Optional ByVal FuncId = 1604) As String
        Dim Tr_Id As Long = 0
        On Error Resume Next
        ' Err is cleared first so that a leftover error from earlier code is not mistaken for a
        ' failure of this post.
        Err.Clear()
        Dim OUt = ""
        Tr_Id = Mezan.Transaction.TransByCode.Add(C_Accid, D_Accid, Tr, Amount, 0, Desc, "", Chq, Brn, Nothing, 0, FuncId, False, 1603)
        ' If Add throws, Resume Next skips the assignment, so Tr_Id stays 0 and Err holds the
        ' exception's details.
        If Tr_Id = 0 Then
            If Err.Description <> "" Then
                OUt = "Error_" & Err.Number & "|" & Err.Description
                Return OUt
            Else
                OUt = "Error_9000|لم يتم اجراء القيد"
                Return OUt
            End If
        End If
        OUt = "OK_210_" & Trim(Tr_Id.ToString)
        Return OUt
    End Function

    ''' <summary>
    ''' Deletes one of today's transactions by id, but only when the row is found with TR_DF below
    ''' 100, its branch equals Brn and its entry mode equals App_Id. Success returns "OK_215".
    ''' </summary>
    Public Function Delete_TransByCode(ByVal Brn As Integer, ByVal Tr_id As Long) As String
        On Error Resume Next
        Dim OUt = ""
        Dim Dt As DataTable = Mezan.Data.Fill_Table("SELECT TR_Branch,TR_EntryMode FROM ECS_Transaction_Today WHERE(TR_Id = " & Tr_id & ")AND(TR_DF < 100)")
        ' The ownership error is the default, and an empty string becomes the go-ahead flag. A
        ' missing row, a null branch or entry mode, or any mismatch all leave code 9002 as the
        ' reply.
        OUt = "Error_9002|هذه الحركة لاتحص فرعكم"
        If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
            Dim tBrn = Dt.Rows(0)("TR_Branch")
            Dim tAPP = Dt.Rows(0)("TR_EntryMode")
            If Not IsDBNull(tBrn) AndAlso Not IsDBNull(tAPP) AndAlso (Brn = tBrn And tAPP = App_Id) Then
                OUt = ""
            End If
        End If
        If OUt = "" Then
            ' The lookup ran under Resume Next as well, so Err is reset here so that the check
            ' below reflects only the delete call.
            Err.Clear()
            Mezan.Transaction.TransByCode.Delete(Tr_id)
            ' Delete returns nothing, so success is judged only by Err.Number being 0 after the
            ' call.
            If Err.Number <> 0 Then
                If Err.Description <> "" Then
                    OUt = "Error_" & Err.Number & "|" & Err.Description
                Else
                    OUt = "Error_9000|لم يتم اجراء القيد"
                End If
            Else
                OUt = "OK_215"
            End If
        End If
        Dt.Dispose()
        Return OUt
    End Function

    ''' <summary>
    ''' Deletes a grouped entry, identified by TG_Id, under the same branch and App_Id ownership
    ''' rule used for single transactions. Success returns "OK_225".
    ''' </summary>
    Public Function Delete_Kaid(ByVal Brn As Integer, ByVal Kaid_id As Long) As String
        On Error Resume Next
        Dim Out = ""
        ' Grouping by TG_Id gives at most one row, holding the MAX branch and MAX entry mode
        ' across the group's live lines. For lines in branches 3 and 5, BRN is 5, so only a caller
        ' passing Brn 5 passes the check. If the group has no line with TR_DF below 100, no row is
        ' returned and error 9002 stands.
        Dim Dt As DataTable = Mezan.Data.Fill_Table("SELECT MAX(TR_Branch)AS BRN,MAX(TR_EntryMode)AS APP FROM ECS_Transaction_Group INNER JOIN ECS_Transaction_Today ON TG_TrId = TR_Id WHERE(TR_DF < 100)AND(TG_Id = " & Kaid_id & ")GROUP BY TG_Id")
        Out = "Error_9002|هذه الحركة لاتحص فرعكم"
        If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
            Dim tBrn = Dt.Rows(0)("BRN")
            Dim tAPP = Dt.Rows(0)("APP")
            If Not IsDBNull(tBrn) AndAlso Not IsDBNull(tAPP) AndAlso (Brn = tBrn And tAPP = App_Id) Then
                Out = ""
            End If
        End If
        If Out = "" Then
            Err.Clear()
            Mezan.Transaction.Kaid.Kaid_Delete(Kaid_id)
            If Err.Number <> 0 Then
                If Err.Description <> "" Then
                    Out = "Error_" & Err.Number & "|" & Err.Description
                Else
                    Out = "Error_9000|لم يتم اجراء القيد"
                End If
            Else
                Out = "OK_225"
            End If
        End If

        Dt.Dispose()
        Return Out
    End Function

    ''' <summary>
    ''' Builds and posts a multi-line entry from up to twenty account and amount pairs. Items are
    ''' added in parameter order, 0 through 19, and a successful post returns "OK_220_&lt;id&gt;".
    ''' </summary>
    Public Function Add_Kaid(ByVal Brn, ByVal FuncId, ByVal entDesc, Optional ByVal AccId0 = 0, Optional ByVal amount0 = 0, _
                             Optional ByVal accId1 = 0, Optional ByVal amount1 = 0, _
                             Optional ByVal AccId2 = 0, Optional ByVal amount2 = 0, _
                             Optional ByVal accId3 = 0, Optional ByVal amount3 = 0, _
                             Optional ByVal accId4 = 0, Optional ByVal amount4 = 0, _
                             Optional ByVal accId5 = 0, Optional ByVal amount5 = 0, _
                             Optional ByVal accId6 = 0, Optional ByVal amount6 = 0, _
                             Optional ByVal accId7 = 0, Optional ByVal amount7 = 0, _
                             Optional ByVal accId8 = 0, Optional ByVal amount8 = 0, _
                             Optional ByVal accId9 = 0, Optional ByVal amount9 = 0, _
                             Optional ByVal AccId10 = 0, Optional ByVal amount10 = 0, _
                             Optional ByVal accId11 = 0, Optional ByVal amount11 = 0, _
                             Optional ByVal AccId12 = 0, Optional ByVal amount12 = 0, _
                             Optional ByVal accId13 = 0, Optional ByVal amount13 = 0, _
                             Optional ByVal accId14 = 0, Optional ByVal amount14 = 0, _
                             Optional ByVal accId15 = 0, Optional ByVal amount15 = 0, _
                             Optional ByVal accId16 = 0, Optional ByVal amount16 = 0, _
                             Optional ByVal accId17 = 0, Optional ByVal amount17 = 0, _
                             Optional ByVal accId18 = 0, Optional ByVal amount18 = 0, _
                             Optional ByVal accId19 = 0, Optional ByVal amount19 = 0) As String
        On Error Resume Next
        ' The Kaid item buffer is shared, so it is emptied before adding lines; otherwise lines
        ' left from an earlier call would be posted with this entry.
        Mezan.Transaction.Kaid.Clear()

        ' A pair is added only when both the account and the amount are nonzero. Omitted pairs
        ' default to 0 and are skipped, and so is a pair like account 12 with amount 0.
        If AccId0 <> 0 And amount0 <> 0 Then Mezan.Transaction.Kaid.Add_Item(AccId0, amount0, "", 0, 0, 0, Nothing, "", 0)
        If accId1 <> 0 And amount1 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId1, amount1, "", 0, 0, 0, Nothing, "", 0)
        If AccId2 <> 0 And amount2 <> 0 Then Mezan.Transaction.Kaid.Add_Item(AccId2, amount2, "", 0, 0, 0, Nothing, "", 0)
        If accId3 <> 0 And amount3 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId3, amount3, "", 0, 0, 0, Nothing, "", 0)
        If accId4 <> 0 And amount4 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId4, amount4, "", 0, 0, 0, Nothing, "", 0)
        If accId5 <> 0 And amount5 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId5, amount5, "", 0, 0, 0, Nothing, "", 0)
        If accId6 <> 0 And amount6 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId6, amount6, "", 0, 0, 0, Nothing, "", 0)
        If accId7 <> 0 And amount7 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId7, amount7, "", 0, 0, 0, Nothing, "", 0)
        If accId8 <> 0 And amount8 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId8, amount8, "", 0, 0, 0, Nothing, "", 0)
        If accId9 <> 0 And amount9 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId9, amount9, "", 0, 0, 0, Nothing, "", 0)
        If AccId10 <> 0 And amount10 <> 0 Then Mezan.Transaction.Kaid.Add_Item(AccId10, amount10, "", 0, 0, 0, Nothing, "", 0)
        If accId11 <> 0 And amount11 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId11, amount11, "", 0, 0, 0, Nothing, "", 0)
        If AccId12 <> 0 And amount12 <> 0 Then Mezan.Transaction.Kaid.Add_Item(AccId12, amount12, "", 0, 0, 0, Nothing, "", 0)
        If accId13 <> 0 And amount13 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId13, amount13, "", 0, 0, 0, Nothing, "", 0)
        If accId14 <> 0 And amount14 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId14, amount14, "", 0, 0, 0, Nothing, "", 0)
        If accId15 <> 0 And amount15 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId15, amount15, "", 0, 0, 0, Nothing, "", 0)
        If accId16 <> 0 And amount16 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId16, amount16, "", 0, 0, 0, Nothing, "", 0)
        If accId17 <> 0 And amount17 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId17, amount17, "", 0, 0, 0, Nothing, "", 0)
        If accId18 <> 0 And amount18 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId18, amount18, "", 0, 0, 0, Nothing, "", 0)
        If accId19 <> 0 And amount19 <> 0 Then Mezan.Transaction.Kaid.Add_Item(accId19, amount19, "", 0, 0, 0, Nothing, "", 0)


        Dim out As String = ""
        Dim Kaid_id As Long = 0
        ' Err is cleared here, so only an error raised by Kaid_Add reaches the reply; errors from
        ' the item calls above are not carried into it.
        Err.Clear()
        Kaid_id = Mezan.Transaction.Kaid.Kaid_Add(entDesc, False, False, False, Brn, 0, FuncId, 1600)
        If Kaid_id = 0 Then
            If Err.Description <> "" Then
                out = "Error_" & Err.Number & "|" & Err.Description
            Else
                out = "Error_9000|لم يتم اجراء القيد"
            End If
        Else
            out = "OK_220_" & Trim(Kaid_id.ToString)
        End If
        Return out
    End Function

    ''' <summary>
    ''' Builds an account statement from StartDate onward. CheckAcc resolves AcNum and CCY to an
    ''' internal id; when it fails, its message in AccStr is returned as the whole reply. On success
    ''' the reply is "OK200_" followed by a header, a Fy/Ent list and the records, with "|" between
    ''' the three parts.
    ''' </summary>
    Public Function GetHistory(ByVal AcNum As String, _
                               ByVal CCY As Integer, _
                               ByVal UserId As Long, _
                               ByVal StartDate As String, _
                               ByVal English As Boolean, _
                               ByVal isHQ As Boolean, _
                               Optional ByVal MaxRows As Integer = 0) As String

        StartDate = FixDate(StartDate)
        Dim Out As String = ""

        Dim AccId As Long = 0
        Dim AccStr As String = ""
        If Not CheckAcc(AcNum, CCY, isHQ, AccId, AccStr) Then
            Out = AccStr
            Return Out
        End If

        Dim out_str As String = ""
        Dim History2Out As String = ""

        ' Columns are read by position: 0 balance, 1 date, 2 Fy, 3 Ent, 4 description, 5 sign and
        ' 6 amount.
        Dim Dt As DataTable = Mezan.Transaction.GetHistory(AccId, StartDate, Nothing, English, MaxRows)
        Dim Last_Bal As Object = 0
        Dim Last_Bal_Date As Object = "01/01/01"
        ' The second row, at index 1, supplies the reference balance and date. With fewer than two
        ' rows, the reference balance is 0 and its date is empty, so no day differences are
        ' computed.
        If Dt.Rows.Count > 1 Then
            Last_Bal = Val(Dt.Rows(1)(0))
            Last_Bal_Date = FixNull(Dt.Rows(1)(1))
        Else
            Last_Bal = 0
            Last_Bal_Date = ""
        End If
        If IsDate(Last_Bal_Date) Then Last_Bal_Date = CDate(Last_Bal_Date)
        Dim AccInfo As String = Get_Acc_Info(AccId, isHQ)
        ' The header is "<balance>^<date>|<account info>", and its trailing "|" is removed after
        ' the loop.
        Dim Rech As String = Last_Bal.ToString.Trim & "^" & FixDate(Last_Bal_Date) & "|" & AccInfo & "|"

        For i As Integer = 0 To Dt.Rows.Count - 1
            Dim Bal As Object = Dt.Rows(i)(0).ToString.Trim
            Dim tDate As Object = FixDate(Dt.Rows(i)(1).ToString.Trim)
            Dim Fy As Object = Dt.Rows(i)(2).ToString.Trim
            Dim Ent As Object = Dt.Rows(i)(3).ToString.Trim
            Dim Desc As String = Dt.Rows(i)(4).ToString.Trim
            Dim Sign As Object = Dt.Rows(i)(5).ToString.Trim
            Dim Amount As Object = Dt.Rows(i)(6).ToString.Trim
            ' A zero amount is replaced by the negated sign value, so a sign of 1 gives -1.
            If Amount = 0 Then Amount = Sign * (-1)
            ' Balances are made relative to the reference balance: a row balance of 1500 against a
            ' reference of 1000 gives 500. A blank balance stays blank.
            If Bal <> "" Then
                Bal = Val(Bal) - Val(Last_Bal)
            End If
            Dim Day_Diff As String = ""
            ' Day_Diff counts the days from the reference date to the row date, so a row ten days
            ' later gives "10". It stays empty when either date is missing.
            If tDate <> "" And IsDate(Last_Bal_Date) Then
                Day_Diff = CInt(DateDiff(DateInterval.Day, CDate(Last_Bal_Date), CDate(tDate))).ToString
            End If
            ' Converting "^" and "|" to commas keeps a description from breaking the record
            ' layout. Double spaces are replaced in one pass only, so a run of four spaces becomes
            ' two.
            Desc = Desc.Replace("_", "").Replace("  ", " ").Replace("^", ",").Replace("|", ",")

            ' Each distinct Fy is recorded once, paired with the Ent of its first row. Wrapping
            ' the search in "^" on both sides keeps "12" from matching inside "112".
            If InStr("^" & History2Out, "^" & Fy & "^") = 0 Then
                History2Out = History2Out & Fy & "^" & Ent & "^"
            End If

            Dim rec As String = Bal & "^" & Day_Diff & "^" & Fy & "^" & Desc & "^" & Amount
            out_str = out_str & rec & "|"

        Next

        If History2Out <> "" Then
            History2Out = History2Out.Substring(0, History2Out.Length - 1)
        End If

        Rech = Rech.Substring(0, Len(Rech) - 1)

        ' With no rows, a single space is set so that the one-character trim below leaves an empty
        ' record section instead of failing.
        If out_str = "" Then out_str = " "
        out_str = out_str.Substring(0, Len(out_str) - 1)
        Out = "OK200_" & Rech & "|" & History2Out & "|" & out_str

        Return Out
    End Function

    ''' <summary>
    ''' Returns the general ledger for a date; a value that is not a date is passed to the library
    ''' as Nothing. The reply is "OK710_" followed by a caption row and then data rows, or
    ''' "Error_70|&lt;text&gt;" when the call raised an error.
    ''' </summary>
    Public Function GetGeneralLeadger(ByVal dat As String) As Object

        On Error Resume Next
        If IsDate(dat) = False Then
            dat = Nothing
        End If
        Dim Out As String = ""
        Dim resTable As DataTable = Mezan.Transaction.Fina_GetGeneralLeadger(dat)

        ' Err is tested before resTable is used, since a failed call under Resume Next leaves no
        ' usable table.
        If Err.Number = 0 Then
            For i As Integer = 0 To resTable.Columns.Count - 1
                Out = Out & resTable.Columns(i).Caption & "^"
            Next
            If Out <> "" Then
                Out = Out.Substring(0, Out.Length - 1)
            End If
            Out = Out & "|"
            For x As Integer = 0 To resTable.Rows.Count - 1
                For c As Integer = 0 To resTable.Columns.Count - 1
                    Out = Out & resTable.Rows(x)(c).ToString.Trim & "^"
                Next
                ' Removes the trailing "^" from the row just appended.
                If Out <> "" Then
                    Out = Out.Substring(0, Out.Length - 1)
                End If
                Out = Out & "|"
            Next
            ' Removes the final row separator, so the reply ends with the last field.
            If Out <> "" Then
                Out = Out.Substring(0, Out.Length - 1)
            End If
            Out = "OK710_" & Out
        Else
            Out = "Error_70|" & Err.Description
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Lists today's orders for a branch from the incoming and outgoing order tables, limited to
    ''' O_Command values 100 to 499. Each order becomes "I^&lt;id&gt;^&lt;state&gt;|" or
    ''' "O^&lt;id&gt;^&lt;state&gt;|", and the trailing "|" is kept.
    ''' </summary>
    Public Function Get_Error_Trans_List(ByVal brn As Integer) As Object
        Dim Out As String = "OK020_"
        Dim Sql As String = "SELECT OrderId ,O_State FROM RMT_Orders_In" _
                    & " WHERE(O_BDate = CONVERT(DATETIME,'" & Mezan.System.Business_Date & " 00:00:00',102))" _
                    & "AND(Branch =" & brn & ")AND(O_Command > 99 AND O_Command < 500)"
        Try
            Dim Dtin As DataTable = Mezan.Data.Fill_Table(Sql)
            For i As Int16 = 0 To Dtin.Rows.Count - 1 Step 1
                Dim rec As String = "I^" & FixNull(Dtin.Rows(i)(0)) & "^" & FixNull(Dtin.Rows(i)(1)) & "|"
                Out = Out & rec
            Next

            Sql = "SELECT OrderId ,O_State FROM RMT_Orders_Out" _
                    & " WHERE(O_BDate = CONVERT(DATETIME,'" & Mezan.System.Business_Date & " 00:00:00',102))" _
                    & "AND(Branch =" & brn & ")AND(O_Command > 99 AND O_Command < 500)"
            Dtin = Mezan.Data.Fill_Table(Sql)
            For i As Int16 = 0 To Dtin.Rows.Count - 1 Step 1
                Dim rec As String = "O^" & FixNull(Dtin.Rows(i)(0)) & "^" & FixNull(Dtin.Rows(i)(1)) & "|"
                Out = Out & rec
            Next
        Catch ex As Exception
            Out = "Error_" & Err.Number & "|" & Err.Description
        End Try

        Return Out
    End Function

    ''' <summary>
    ''' Prefixes the header "Date^Amount^Signal|" to the string returned by the account library,
    ''' which by default is asked for the last 3 transactions.
    ''' </summary>
    Public Function GetLast_Trans(ByVal AccId, Optional ByVal Flag = 0, Optional ByVal Count = 3, Optional ByVal Tr = 0) As Object
        Dim Out As Object = Mezan.Account.Renritix.GetLast_Trans(AccId, Flag, Count, Tr)
        Return "Date^Amount^Signal|" & Out

    End Function

    ''' <summary>
    ''' Lists transactions after Last_Tr in the shared layout: a caption row, then data rows. Fields
    ''' 0 through 8 are read by position, and field 1 is written as yyyy/MM/dd when it parses as a
    ''' date, otherwise left empty.
    ''' </summary>
    Public Function Get_Transacion_for_SMS(Optional ByVal Last_Tr As Long = 0) As Object
        Dim dt As DataTable = Mezan.Account.Renritix.Get_Transacion_for_SMS(Last_Tr)
        Dim Out As String = ""
        For c As Integer = 0 To dt.Columns.Count - 1
            Out = Out & dt.Columns(c).Caption & "^"
        Next
        If Out <> "" Then
            ' A "|" follows the caption row, so the final trim removes it when there are no data
            ' rows.
            Out = Out.Substring(0, Out.Length - 1) & "|"
        End If

        If dt.Rows.Count > 0 Then
            Dim out2 As String = ""
            For x As Integer = 0 To dt.Rows.Count - 1
                Dim Fos As String = ""
                If IsDate(dt.Rows(x)(1)) Then Fos = Format(CDate(dt.Rows(x)(1)), "yyyy/MM/dd")
                out2 = out2 & dt.Rows(x)(0).ToString.Trim & "^" & Fos & "^" & dt.Rows(x)(2).ToString.Trim & "^" & _
                dt.Rows(x)(3).ToString.Trim & "^" & dt.Rows(x)(4).ToString.Trim & "^" & _
                dt.Rows(x)(5).ToString.Trim & "^" & dt.Rows(x)(6).ToString.Trim & "^" & _
                dt.Rows(x)(7).ToString.Trim & "^" & dt.Rows(x)(8).ToString.Trim & "|"
            Next
            If out2 <> "" Then
                ' Each row already ends in "|", so this swap keeps exactly one trailing separator,
                ' which the final trim then removes.
                out2 = out2.Substring(0, out2.Length - 1) & "|"
            End If
            Out = Out & out2
        End If

        If Out <> "" Then
            Out = Out.Substring(0, Out.Length - 1)
        End If

        Return Out
    End Function

End Module
