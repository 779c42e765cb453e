' Small replacement for the maker's IXNERIA.Utilities.GenerateOrder library (not to be had):
' OrderUpload turns a standing-instruction request row into the order XML that OrderProcessing
' reads, and reads OrderProcessing's answer back. Only the members the program calls.
Namespace IXNERIA.Utilities.GenerateOrder.OrderUpload

    Public Class OrderUpload

        Public Class Input
            Public ReferenceNo As String
            Public ClientCode As String
            Public SchemeCode As String
            Public Amount As String
            Public BankAccountNo As String

            Public Sub AssignValuesToInput(ByVal row As DataRow)
                ReferenceNo = Convert.ToString(row("Reference_No"))
                ClientCode = Convert.ToString(row("ClientCode"))
                SchemeCode = Convert.ToString(row("SchemeCode"))
                Amount = Convert.ToString(row("Amount"))
                BankAccountNo = Convert.ToString(row("BankAccNo"))
            End Sub
        End Class

        Public Class OrderProcessReturnValue
            Public Property Status As String = ""
            Public Property OrderNo As String = "0"
            Public Property ExceptionMsg As String = ""

            Public Sub New()
            End Sub

            Public Sub New(ByVal answer As XmlDocument)
                Status = answer.SelectSingleNode("/OrderProcessReturn/Status").InnerText
                OrderNo = answer.SelectSingleNode("/OrderProcessReturn/OrderNo").InnerText
                ExceptionMsg = answer.SelectSingleNode("/OrderProcessReturn/ExceptionMsg").InnerText
            End Sub
        End Class

        Public Function CreateUserXmlDocument(ByVal input As Input) As XmlDocument
            Dim xmlDoc As New XmlDocument()
            Dim xmlOrder As XmlElement = xmlDoc.CreateElement("Order")
            xmlDoc.AppendChild(xmlOrder)
            For Each objField As KeyValuePair(Of String, String) In New Dictionary(Of String, String) From {
                    {"ReferenceNo", input.ReferenceNo}, {"ClientCode", input.ClientCode}, {"SchemeCode", input.SchemeCode},
                    {"Amount", input.Amount}, {"BankAccountNo", input.BankAccountNo}}
                xmlOrder.AppendChild(xmlDoc.CreateElement(objField.Key)).InnerText = objField.Value
            Next
            Return xmlDoc
        End Function

    End Class

End Namespace
