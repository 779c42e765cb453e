' One test a job through the program's own clsMWISIPProcess and start, then the branches they rest on.
Public Class JobTests

    ''' <summary>
    ''' Clients 101 and 102 share fund 301, which has schemes 201 and 202. Judging by the
    ''' failing-entry test's comments, the fund's 100 and 500 are the multiple and the minimum that
    ''' amounts are checked against.
    ''' </summary>
    Private Sub AddClientAndSchemes()
        Exec("insert into hdr_client values (101, 101), (102, 102); insert into dtl_clientindividual values (101, null, null, null), (102, null, null, null)")
        Exec("insert into hdr_mutualfund values (301, 100, 500); insert into schemedata values (201, 301), (202, 301)")
    End Sub

    ''' <summary>A calendar entry dated today plus the given days, with one detail row per amount.</summary>
    Private Sub AddEntry(ByVal id As Integer, ByVal customer As String, ByVal account As String, ByVal days As Integer, ByVal charges As Decimal, ByVal accountType As String, ByVal orderAccount As String, ParamArray amounts As Decimal())
        ' The header's net amount is the sum of the detail amounts, so amounts 1000 and 2000 give
        ' 3000. Its date is today plus days, so -1 means yesterday.
        Exec("insert into tblsipcalender (id, customerid, sofbankaccountno, sidate, netinvestmentamount, charges, accounttype) values (@p0, @p1, @p2, current_date + @p3, @p4, @p5, @p6)",
             id, customer, account, days, amounts.Sum(), charges, accountType)
        For i As Integer = 0 To amounts.Length - 1
            ' The client code alternates with the entry's id: an odd id gives 100+1+1=102, and an
            ' even id gives 100+0+1=101. Security codes count up from 201, and only schemes 201
            ' and 202 are inserted.
            Exec("insert into tblsipcalenderdetail (sipcalenderid, clientcode, securitycode, netratioamt, netcharges, accountcode, omnibus) values (@p0, @p1, @p2, @p3, 0, @p4, 'N')",
                 id, 100 + id Mod 2 + 1, 201 + i, amounts(i), orderAccount)
        Next
    End Sub

    ''' <summary>
    ''' The column name is spliced into the SQL; only the id is a parameter.
    ''' </summary>
    Private Function Calendar(ByVal id As Integer, ByVal column As String) As Object
        Return Value("select " & column & " from tblsipcalender where id = @p0", id)
    End Function

    <Fact>
    Public Sub Log_AllFourWriteToLogOverloadsLandInTheDatedFolder()
        Reset(0)
        Dim objProcess As New clsMWISIPProcess()
        Dim strFolder As String = objProcess.GetLogginFolder()
        ' The folder path is relative and resolves against the working directory that Db's
        ' constructor set.
        Assert.Equal(Path.Combine("logs", "MWISIPProcess.Log", DateTime.Now.ToString("yyyy-MM-dd")), strFolder)
        Dim objLogger As New Logger(strFolder, "LogTest", True)
        objProcess.WriteToLog(objLogger, "plain message")
        objProcess.WriteToLog(objLogger, "levelled message", Logger.enuLoggingLevel.Warning)
        objProcess.WriteToLog(objLogger, New InvalidOperationException("first failure"))
        objProcess.WriteToLog(objLogger, New InvalidOperationException("second failure"), "PREFIX-7")
        Dim strLog As String = File.ReadAllText(Path.Combine(strFolder, "LogTest.log"))
        ' The first three texts come from one overload each. PREFIX-7 and "second failure" both
        ' come from the fourth overload.
        For Each strText As String In {"plain message", "levelled message", "first failure", "PREFIX-7", "second failure"}
            Assert.Contains(strText, strLog)
        Next
    End Sub

    <Fact>
    Public Sub SIP_Job_CreatesOrdersAndPostsCharges()
        ' The integration parameter is 0. Entry 1 has two amounts and should get two buy orders.
        ' Entry 2 has no detail rows and only a charge of 50.
        Reset(0)
        AddClientAndSchemes()
        Exec("insert into corebanking.accounts values ('C1', 'ACC1', 1000)")
        AddEntry(1, "C1", "ACC1", 0, 0, "P", "ACC1", 1000, 2000)
        AddEntry(2, "C1", "ACC1", 0, 50, "P", "ACC1")
        Call New clsMWISIPProcess().Process_SIP()
        ' Equal(Of Object) compares boxed values, so the type matters: count(*) is a bigint (2L),
        ' status is compared as an Integer, and money columns are Decimals.
        Assert.Equal(Of Object)(2L, Value("select count(*) from hdr_mforder where sipcalenderid = 1 and status = 'N' and trantype = 'B'"))
        Assert.Equal(Of Object)(2, Calendar(1, "status"))
        ' The order numbers are 1 and 2 because Reset restarted identities.
        Assert.Equal(Of Object)("1,2", Calendar(1, "orderref"))
        Assert.Equal(Of Object)(2L, Value("select count(*) from tblorderauthstatuslog where authstatus = 'A' and authtypeid = 3"))
        Assert.Equal(Of Object)(2, Calendar(2, "status"))
        Assert.Equal(Of Object)(50D, Value("select amount from tblsipchargesledger where sipcalenderid = 2"))
        ' Only the charge of 50 comes off the balance, leaving 1000 - 50 = 950. The 3000 of orders
        ' does not reduce it in this mode.
        Assert.Equal(Of Object)(950D, Value("select availablebalance from corebanking.accounts"))
    End Sub

    <Fact>
    Public Sub SIP_FailingEntriesGetStatus4AndTheirError()
        ' The hard-warning parameter is 1 here, and the integration parameter stays at 0.
        Reset(0, hardWarning:=1)
        AddClientAndSchemes()
        ' Client 102's rating ended yesterday, while client 101's rating stays valid for 100 more
        ' days.
        Exec("insert into tblclientcrr values (102, 3, current_date - 1), (101, 3, current_date + 100)")
        AddEntry(1, "C1", "ACC1", 0, 0, "P", "ACC1", 1000) ' client 102, risk profile lapsed yesterday
        AddEntry(2, "C1", "ACC1", 0, 0, "P", "ACC1", 1050) ' client 101, not a multiple of 100
        AddEntry(3, "C1", "ACC1", 0, 0, "P", "ACC1", 300) ' client 102, under the minimum of 500
        Dim objProcess As New clsMWISIPProcess()
        objProcess.Process_SIP()
        ' The last failed entry's command has given its connection back.
        Dim objCommand As SqlClient.SqlCommand = GetType(clsMWISIPProcess).GetField("objSqlCommand", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(objProcess)
        Assert.Equal(ConnectionState.Closed, objCommand.Connection.State)
        Assert.Equal(Of Object)(4, Calendar(1, "status"))
        Assert.Contains("Client risk rating is expired", CStr(Calendar(1, "errordescription")))
        Assert.Equal(Of Object)(4, Calendar(2, "status"))
        Assert.Contains("multiple of", CStr(Calendar(2, "errordescription")))
        Assert.Equal(Of Object)(4, Calendar(3, "status"))
        ' None of the three failing entries may leave an order behind.
        Assert.Equal(Of Object)(0L, Value("select count(*) from hdr_mforder"))
    End Sub

    <Fact>
    Public Sub SIP_ShortFundedEntry_RejectedWhenPastDated_LeftWhenToday()
        ' The integration parameter is 3, and the account holds only 10 against orders of 1000.
        Reset(3)
        AddClientAndSchemes()
        Exec("insert into corebanking.accounts values ('C1', 'ACC1', 10)")
        AddEntry(1, "C1", "ACC1", -1, 0, "P", "ACC1", 1000)
        AddEntry(2, "C1", "ACC1", 0, 0, "P", "ACC1", 1000)
        AddEntry(3, "C9", "NOACC", -1, 0, "P", "ACC1", 1000) ' core banking does not know the account
        Call New clsMWISIPProcess().Process_SIP()
        ' The past-dated, short-funded entry gets status 4, while today's entry stays at status 1.
        ' Entry 3's customer and account have no row in corebanking.accounts.
        Assert.Equal(Of Object)(4, Calendar(1, "status"))
        Assert.Equal(Of Object)(1, Calendar(2, "status"))
        Assert.Equal(Of Object)(4, Calendar(3, "status"))
        Assert.Equal(Of Object)(0L, Value("select count(*) from hdr_mforder"))
    End Sub

    <Fact>
    Public Sub SIP_CoreBanking_BlocksFundsOrRollsBack()
        Reset(3)
        AddClientAndSchemes()
        ' ACC3 could cover 3000, but entry 3 orders from ACC4, which holds only 100.
        Exec("insert into corebanking.accounts values ('C1', 'ACC1', 5000), ('C2', 'ACC2', 5000), ('C3', 'ACC3', 5000), ('C3', 'ACC4', 100)")
        AddEntry(1, "C1", "ACC1", 0, 0, "P", "ACC1", 1000)
        AddEntry(2, "C2", "ACC2", 0, 0, "E", "ACC2", 2000)
        AddEntry(3, "C3", "ACC3", 0, 0, "P", "ACC4", 3000) ' the order's own account is short
        Call New clsMWISIPProcess().Process_SIP()
        ' Account type P leads to order status N and a direct debit, so ACC1 goes from 5000 to
        ' 4000.
        Assert.Equal(Of Object)("N", Value("select status from hdr_mforder where sipcalenderid = 1"))
        Assert.Equal(Of Object)(4000D, Value("select availablebalance from corebanking.accounts where accountno = 'ACC1'"))
        ' Account type E leads to order status A and a hold of 2000 instead of a debit.
        Assert.Equal(Of Object)("A", Value("select status from hdr_mforder where sipcalenderid = 2"))
        Assert.Equal(Of Object)(2000D, Value("select h.amount from corebanking.holds h join hdr_mforder o on o.orderno = h.orderno where o.sipcalenderid = 2"))
        ' The short order gets status U and a pending auth-log remark. ACC4 keeps its 100, and the
        ' calendar entry gets status 2.
        Assert.Equal(Of Object)("U", Value("select status from hdr_mforder where sipcalenderid = 3"))
        Assert.Contains("Insufficient Avail Bal", CStr(Value("select authremarks from tblorderauthstatuslog l join hdr_mforder o on o.orderno = l.orderno where o.sipcalenderid = 3 and l.authstatus = 'P'")))
        Assert.Equal(Of Object)(100D, Value("select availablebalance from corebanking.accounts where accountno = 'ACC4'"))
        Assert.Equal(Of Object)(2, Calendar(3, "status"))
    End Sub

    <Fact>
    Public Sub GTD_Job_CancelsExpiredOrdersAndReleasesTheirHold()
        Reset(3)
        ' Hold H1 blocks 250 on ACC1. Orders 1 and 2 are past their dates and order 3 is not; only
        ' order 1 has a hold.
        Exec("insert into corebanking.accounts values ('C1', 'ACC1', 1000); insert into corebanking.holds values ('H1', 'DB', 1, 'ACC1', 250)")
        Exec("insert into hdr_debtorder values (1, 'H1', current_date - 2, 'O'), (2, null, current_date - 1, 'O'), (3, null, current_date + 5, 'O')")
        Call New clsMWISIPProcess().Process_GTD()
        Assert.Equal(Of Object)(2L, Value("select count(*) from hdr_debtorder where status = 'X' and orderno in (1, 2)"))
        Assert.Equal(Of Object)("O", Value("select status from hdr_debtorder where orderno = 3"))
        Assert.Equal(Of Object)(0L, Value("select count(*) from corebanking.holds"))
        ' Releasing H1 returns its 250, so the balance becomes 1000 + 250 = 1250.
        Assert.Equal(Of Object)(1250D, Value("select availablebalance from corebanking.accounts"))
    End Sub

    <Fact>
    Public Sub GTD_HoldUnknownToCoreBanking_StillCancelledAndRollbackLogged()
        Reset(3)
        ' Order 44 names a hold that corebanking.holds does not contain.
        Exec("insert into hdr_debtorder values (44, 'H404', current_date - 1, 'O')")
        Call New clsMWISIPProcess().Process_GTD()
        Assert.Equal(Of Object)("X", Value("select status from hdr_debtorder where orderno = 44"))
        ' The log holds only this run's lines, because Reset deleted the file.
        Assert.Contains("GDT Process Rollback : Core Banking Error Message - No hold found for debt order 44", Log())
    End Sub

    Private Sub AddRequest(ByVal reference As Integer, ByVal status As String, ByVal account As String, ByVal amount As Decimal)
        ' The reference is bound both as text (@p0) and as an integer (@p1). The channel suffix is
        ' 2 + reference mod 3: reference 11 gives 'CHANNEL_004' and reference 12 gives
        ' 'CHANNEL_002'. The registration id is 'REG' plus the reference, such as 'REG11'.
        Exec("insert into tblorderupload (reference_no, orderchannel, clientcode, schemecode, amount, bankaccno, platform_id, regrefid) values (@p0, 'CHANNEL_00' || (2 + @p1 % 3), 101, 201, @p2, @p3, 'WEB', 'REG' || @p0)",
             reference.ToString(), reference, amount, account)
        ' Using the reference as the systematic code links this row to its upload row. The due
        ' date is today.
        Exec("insert into dtl_mforderSystematic (systematiccode, status, nextduedate) values (@p0, @p1, current_date)", reference, status)
    End Sub

    <Fact>
    Public Sub SI_Job_MakesAnOrderForEachRequestOnWorkerThreads()
        Reset(0)
        For intReference As Integer = 11 To 13
            ' These are references 11, 12 and 13, with amounts 1100, 1200 and 1300.
            AddRequest(intReference, "A", "ACC2", intReference * 100)
        Next
        ' This runs the program itself, so the built DLL and its .config file must be in the
        ' output folder.
        Start("SI")
        ' Each of the three requests must be linked through every join. Its order amount must
        ' equal code × 100, and its upload, systematic and order flags must all be updated.
        Assert.Equal(Of Object)(3L, Value("select count(*) from dtl_mforderSystematic s join hdr_mforder o on o.orderno = s.orderno and o.amount = s.systematiccode * 100 " &
                               "join tblorderupload u on u.reference_no = s.systematiccode::text and u.orderno = o.orderno " &
                               "where s.status = 'E' and s.ordergenerated = 1 and u.status = 1 and o.autogenorder = 1 and o.fk_systematiccode = s.systematiccode and o.regrefid = 'REG' || u.reference_no"))
        ' With three requests, the log is expected to report two threads of two requests each.
        Assert.Contains("ThreadCount 2 SIP allocated per thread 2", Log())
    End Sub

    <Fact>
    Public Sub SI_ShortAccountFails_AndNonApprovedRequestIsSkipped()
        Reset(3)
        ' ACC5 holds 10 against 1000. Request 21 is approved (A), while request 22 is still at
        ' status P.
        Exec("insert into corebanking.accounts values ('C5', 'ACC5', 10)")
        AddRequest(21, "A", "ACC5", 1000)
        AddRequest(22, "P", "ACC5", 1000)
        Start("SI")
        Assert.Equal(Of Object)(1L, Value("select count(*) from tblsipalert where systematiccode = 21"))
        ' A scalar read by amount works here because only request 21 is expected to produce an
        ' order.
        Assert.Equal(Of Object)("C", Value("select status from hdr_mforder where amount = 1000"))
        Assert.Equal(Of Object)("F", Value("select status from dtl_mforderSystematic where systematiccode = 21"))
        Assert.Equal(Of Object)(1, Value("select retryattempts from dtl_mforderSystematic where systematiccode = 21"))
        Assert.Equal(Of Object)(2, Value("select status from tblorderupload where reference_no = '21'"))
        ' The non-approved request keeps its status P, and its upload row gets status 3.
        Assert.Equal(Of Object)(3, Value("select status from tblorderupload where reference_no = '22'"))
        Assert.Equal(Of Object)("P", Value("select status from dtl_mforderSystematic where systematiccode = 22"))
    End Sub

End Class
