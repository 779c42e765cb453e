' Plain stand-in for the bank's core-banking system (a bank's server, not rebuilt here) behind
' CoreBankingIntegrationLib. It keeps balances and fund holds in its own tables
' corebanking.accounts and corebanking.holds (stubs/Libraries/corebanking.sql) and works through
' the command it is given.
Namespace CoreBankingIntegrationLib.CoreBankingIntegrationLib

    Public Class clsCoreBankingIntegration
        Public Enum enuIntegrationStatus
            Failed = 0
            Success = 1
        End Enum

        Public Enum enuOrderStage
            [Default]
            OMTAuth
            LeverageAuth
            OrderAuth
            MF_OrderCheck
            DeleteGTD
        End Enum

        Private Const INSUFFICIENT As String = "Insufficient Avail Bal"
        Private objCommand As SqlCommand

        ''' <summary>The setting decides at the callers whether core banking is asked at all; the
        ''' stand-in answers the same at every value, so it keeps only the command.</summary>
        Public Sub New(ByVal integrationSetting As Integer, ByVal command As SqlCommand)
            objCommand = command
        End Sub

        Private Function Run(ByVal sql As String, ByVal names As String(), ByVal values As Object()) As DataTable
            Return New IXNERIA.Data.Access.DataAccess(objCommand).GetTableBySQLQuery(sql, CommandType.Text, names, values)
        End Function

        ''' <summary>Lowers the balance by the amount only where it is enough; False otherwise.</summary>
        Private Function Debit(ByVal accountNo As String, ByVal amount As Decimal, ByRef message As String) As Boolean
            If Run("update corebanking.accounts set availablebalance = availablebalance - @Amount where accountno = @AccountNo and availablebalance >= @Amount returning accountno", _
                   New String() {"@Amount", "@AccountNo"}, New Object() {amount, accountNo}).Rows.Count > 0 Then Return True
            If Run("select accountno from corebanking.accounts where accountno = @AccountNo", New String() {"@AccountNo"}, New Object() {accountNo}).Rows.Count = 0 Then
                message = "Account " & accountNo & " is not held by core banking"
            Else
                message = INSUFFICIENT & " in account " & accountNo & " for " & amount.ToString()
            End If
            Return False
        End Function

        Public Function BalanceEnquiry(ByVal customerId As String, ByVal accountNo As String, ByVal user As String, ByRef status As enuIntegrationStatus, ByRef message As String) As Decimal
            Dim dtResult As DataTable = Run("select availablebalance from corebanking.accounts where customerid = @CustomerID and accountno = @AccountNo", _
                                            New String() {"@CustomerID", "@AccountNo"}, New Object() {customerId, accountNo})
            If dtResult.Rows.Count = 0 Then
                status = enuIntegrationStatus.Failed
                message = "Account " & accountNo & " of customer " & customerId & " is not held by core banking"
                Return 0
            End If
            status = enuIntegrationStatus.Success
            Return Convert.ToDecimal(dtResult.Rows(0)(0))
        End Function

        Public Sub ProcessOrderInCoreBanking(ByVal product As String, ByVal orderNo As Long, ByVal stage As enuOrderStage, ByVal value1 As Decimal, ByVal value2 As Decimal, ByVal user As String, ByRef status As enuIntegrationStatus, ByRef message As String)
            Dim dtResult As DataTable
            status = enuIntegrationStatus.Failed
            Select Case stage
                Case enuOrderStage.OMTAuth, enuOrderStage.LeverageAuth, enuOrderStage.OrderAuth
                    dtResult = Run("select amount, bankaccno from hdr_mforder where orderno = @OrderNo", New String() {"@OrderNo"}, New Object() {orderNo})
                    If dtResult.Rows.Count = 0 Then
                        message = "Order " & orderNo.ToString() & " not found"
                    ElseIf Debit(Convert.ToString(dtResult.Rows(0)("bankaccno")), Convert.ToDecimal(dtResult.Rows(0)("amount")), message) Then
                        Run("insert into corebanking.holds (holdrefno, product, orderno, accountno, amount) values (@HoldRefNo, @Product, @OrderNo, @AccountNo, @Amount)", _
                            New String() {"@HoldRefNo", "@Product", "@OrderNo", "@AccountNo", "@Amount"}, _
                            New Object() {product & orderNo.ToString(), product, orderNo, Convert.ToString(dtResult.Rows(0)("bankaccno")), Convert.ToDecimal(dtResult.Rows(0)("amount"))})
                        status = enuIntegrationStatus.Success
                    End If
                Case enuOrderStage.MF_OrderCheck
                    If Run("select holdrefno from corebanking.holds where product = @Product and orderno = @OrderNo", New String() {"@Product", "@OrderNo"}, New Object() {product, orderNo}).Rows.Count > 0 Then
                        status = enuIntegrationStatus.Success
                    Else
                        message = "No fund block for order " & orderNo.ToString()
                    End If
                Case enuOrderStage.DeleteGTD
                    dtResult = Run("delete from corebanking.holds where holdrefno = (select holdrefno from hdr_debtorder where orderno = @OrderNo) returning accountno, amount", New String() {"@OrderNo"}, New Object() {orderNo})
                    If dtResult.Rows.Count = 0 Then
                        message = "No hold found for debt order " & orderNo.ToString()
                    Else
                        Run("update corebanking.accounts set availablebalance = availablebalance + @Amount where accountno = @AccountNo", New String() {"@Amount", "@AccountNo"}, _
                            New Object() {Convert.ToDecimal(dtResult.Rows(0)("amount")), Convert.ToString(dtResult.Rows(0)("accountno"))})
                        status = enuIntegrationStatus.Success
                    End If
                Case Else
                    message = "Stage " & stage.ToString() & " is not handled by core banking"
            End Select
        End Sub

        Public Sub ProcessSIPCharges(ByVal calendarId As Long, ByVal user As String, ByRef status As enuIntegrationStatus, ByRef message As String)
            Dim dtResult As DataTable = Run("select sofbankaccountno, charges from tblsipcalender where id = @SIPCalenderID", New String() {"@SIPCalenderID"}, New Object() {calendarId})
            status = enuIntegrationStatus.Failed
            If dtResult.Rows.Count = 0 Then
                message = "SIP calendar entry " & calendarId.ToString() & " not found"
            ElseIf Debit(Convert.ToString(dtResult.Rows(0)("sofbankaccountno")), Convert.ToDecimal(dtResult.Rows(0)("charges")), message) Then
                status = enuIntegrationStatus.Success
            End If
        End Sub
    End Class

End Namespace
