' Small replacement for the maker's IXNERIA.WealthOrder.Processing library (not to be had):
' OrderProcessing makes a mutual-fund purchase order in hdr_mforder from the order XML and, with
' core-banking integration on, has its amount blocked. Only the members the program calls.
Imports CoreBankingIntegrationLib.CoreBankingIntegrationLib
Imports IXNERIA.Utilities.Common

Namespace IXNERIA.WealthOrder.Processing.Input.Common
    Public Class Enumerations
        Public Enum AssetClass
            MutualFunds
        End Enum
        Public Enum RequestSource
            SystematicInvestment
        End Enum
        Public Enum OrderStage
            [Default]
        End Enum
    End Class
End Namespace

Namespace IXNERIA.WealthOrder.Processing

    Public Class OrderProcessing
        Private objCommand As SqlCommand
        Private objLogger As Logger

        Public Sub New(ByVal command As SqlCommand, ByVal logger As Logger)
            objCommand = command
            objLogger = logger
        End Sub

        Private Function Scalar(ByVal sql As String, ByVal names As String(), ByVal values As Object()) As Object
            Return New IXNERIA.Data.Access.DataAccess(objCommand).ExecuteScalar(sql, CommandType.Text, names, values)
        End Function

        ''' <summary>Answers Success with the order number, or Failure with the order number
        ''' ("0" when none was made) and the reason.</summary>
        Public Function CreateOrder(ByVal asset As Input.Common.Enumerations.AssetClass, ByVal source As Input.Common.Enumerations.RequestSource, ByVal stage As Input.Common.Enumerations.OrderStage, ByVal order As XmlDocument) As XmlDocument
            Dim strOrderNo As String = "0"
            Dim strStatus As String = "Failure"
            Dim strMessage As String = ""
            Try
                Dim objField = Function(name As String) order.SelectSingleNode("/Order/" & name).InnerText
                strOrderNo = Convert.ToString(Scalar("insert into hdr_mforder (clientcode, schemecode, trandate, amount, bankaccno, status, trantype) values (@ClientCode, @SchemeCode, getdate(), @Amount, @BankAccNo, 'N', 'B') returning orderno", _
                    New String() {"@ClientCode", "@SchemeCode", "@Amount", "@BankAccNo"}, _
                    New Object() {Convert.ToDecimal(objField("ClientCode")), Convert.ToDecimal(objField("SchemeCode")), Convert.ToDecimal(objField("Amount")), objField("BankAccountNo")}))
                objLogger.WriteLog("OrderProcessing - MF order " & strOrderNo & " created for request " & objField("ReferenceNo"))
                Dim intIntegration As Integer = CInt(Scalar("Select dbo.ufn_GetParaValueByParaCode('FAW_IXNERIACoreBankingIntegration_Order_0032', 'DEVFA')", New String() {}, New Object() {}))
                Dim enuStatus As clsCoreBankingIntegration.enuIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                If intIntegration > 0 Then
                    Call New clsCoreBankingIntegration(intIntegration, objCommand).ProcessOrderInCoreBanking("MF", CLng(strOrderNo), clsCoreBankingIntegration.enuOrderStage.OrderAuth, 0, 0, "SYSTEM", enuStatus, strMessage)
                End If
                If enuStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success Then strStatus = "Success"
            Catch ex As Exception
                strMessage = ex.Message
            End Try
            Dim xmlAnswer As New XmlDocument()
            xmlAnswer.LoadXml("<OrderProcessReturn><Status/><OrderNo/><ExceptionMsg/></OrderProcessReturn>")
            xmlAnswer.SelectSingleNode("/OrderProcessReturn/Status").InnerText = strStatus
            xmlAnswer.SelectSingleNode("/OrderProcessReturn/OrderNo").InnerText = strOrderNo
            xmlAnswer.SelectSingleNode("/OrderProcessReturn/ExceptionMsg").InnerText = strMessage
            Return xmlAnswer
        End Function
    End Class

End Namespace
