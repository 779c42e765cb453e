' Turns due systematic investment plan calendar rows into mutual-fund orders, posts charge-only
' instalments, cancels expired debt good-till-date orders, and spreads standing-instruction order
' requests over worker threads. Process_SIP drives the plan path: for each due calendar row it
' checks funds, then calls ProcessSIPCharges or ProcessSIPCalander, and when integration is on it
' passes each new order through ProcessCoreBankingIntegration. The fields objConnection,
' objSqlCommand and objCoreBankingIntegration are replaced for each calendar row or order, while
' objDataAccess keeps the command made in the constructor. Failures travel back through ByRef
' status and message pairs and the log, not as exceptions. Process_StandingInstructionRequests
' claims upload rows and starts one ProcessRequestForOrderGeneration thread per chunk, and each
' thread uses its own connection.
Option Explicit On

Imports IXNERIA.WealthOrder.Processing.Input
Imports System.Data.SqlClient
Imports CoreBankingIntegrationLib.CoreBankingIntegrationLib
Imports IXNERIA.Data.Access
Imports IXNERIA.Utilities.Common
Imports IXNERIA.WealthOrder.Processing
Imports System.Configuration
Imports System.Threading
Imports System.Xml

Imports IXNERIA.Utilities.GenerateOrder.OrderUpload

Public Class clsMWISIPProcess

    ''' <summary>
    ''' Built once in the constructor and never rebuilt, so every helper query (risk, amount and
    ''' authorisation lookups, reference batches) goes through this object even after Process_SIP or
    ''' Process_GTD have put a new command in objSqlCommand.
    ''' </summary>
    Private objDataAccess As DataAccess
    ''' <summary>
    ''' Created in the constructor and lazily again by WriteLog if it is Nothing. The same instance
    ''' is used by every worker thread and is also passed to OrderProcessing.
    ''' </summary>
    Private objLogger As Logger
    Private objConnection As Connection
    Private strSql As String
    Private lngSIPCalenderID As Long
    ''' <summary>
    ''' User id written on every auto-authorisation log entry, on core-banking calls and on the
    ''' charge ledger posting.
    ''' </summary>
    Private strAuthorizedBy As String = "THR_SIP_PRO"
    Private objSqlCommand As SqlCommand
    ''' <summary>
    ''' Holds no lasting state: callers replace it with a new instance bound to the current command
    ''' before each use. ProcessCoreBankingIntegration relies on the caller having done this.
    ''' </summary>
    Private objCoreBankingIntegration As clsCoreBankingIntegration
    ''' <summary>
    ''' Set only by GetHostName, from the SQL Server HOST_NAME() of the connection it opens.
    ''' </summary>
    Private strMachineName As String
    Private Const LOGGING_PREFIX As String = "QuavaLor"   ' Do not localise.
    Private clsLogger As Logger

#Region "Constructor...."

    ''' <summary>
    ''' Opens the default command through Connection and binds DataAccess to it, so the class can
    ''' query the database as soon as it is constructed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        objConnection = New Connection()
        objSqlCommand = objConnection.GetCommandObject(False)
        objDataAccess = New DataAccess(objSqlCommand)
        ' The log folder name includes the date taken at this moment. A run that crosses midnight
        ' keeps writing to the folder of the day it started.
        objLogger = New Logger(GetLogginFolder(), "SIRequestGeneration", True)
    End Sub

#End Region

#Region "Functions "

    ''' <summary>
    ''' Reads the integration setting that every process checks. Values above zero switch on the
    ''' core-banking steps, and Process_SIP also tests for 3 or 8 before making a live balance
    ''' enquiry. A non-numeric setting makes the Integer conversion throw.
    ''' </summary>
    Private Function CoreBankingIntegration() As Integer
        Return CType(objDataAccess.ExecuteScalar("Select dbo.ufn_GetParaValueByParaCode('FAW_IXNERIACoreBankingIntegration_Order_0032', 'DEVFA')", CommandType.Text, New String() {}, New Object() {}), Integer)
    End Function

    ''' <summary>
    ''' Callers read only Agreedprofile and CRRExpiryDate from the first row. An empty table is
    ''' treated as "risk profiling not done".
    ''' </summary>
    Private Function FetchCRRDetails(ByVal fiClientCode As Long) As DataTable
        Return objDataAccess.GetTableBySQLQuery("usp_GetCRRDetails", CommandType.StoredProcedure, New String() {"@ClientCode"}, New Object() {fiClientCode})
    End Function

    ''' <summary>
    ''' Returns a rating only from an approved record (approvestatus 2) whose effective window
    ''' contains the current time. When no such row exists, the caller's Convert.ToString followed
    ''' by Val turns the missing or null scalar into 0.
    ''' </summary>
    Private Function FetchSecurityRating(ByVal fiSecurityCode As Long, ByVal fsAsset As String) As Object
        Return objDataAccess.ExecuteScalar("SELECT ISNULL(agreedproductriskrating, 0) FROM tblProductAdditionalDetails WHERE GETDATE() BETWEEN witheffectdate AND nextreviewdate AND approvestatus = 2 AND productclass = @ProductClass AND productcode = @ProductCode", CommandType.Text, New String() {"@ProductClass", "@ProductCode"}, New Object() {fsAsset, fiSecurityCode})
    End Function

    ''' <summary>
    ''' TOP 1 keeps a single row for the client. The caller takes the head client code and up to
    ''' three joint-holder codes from it.
    ''' </summary>
    Private Function FetchJointHolders(ByVal fiClientCode As Long) As DataTable
        Return objDataAccess.GetTableBySQLQuery("SELECT TOP 1 B.HEAD_CLIENTCODE, JH1CLIENTCODE, JH2CLIENTCODE, JH3CLIENTCODE FROM DTL_CLIENTINDIVIDUAL A INNER JOIN HDR_CLIENT B ON A.CLIENTCODE = B.CLIENT_CODE WHERE  A.CLIENTCODE = @ClientCode", CommandType.Text, New String() {"@ClientCode"}, New Object() {fiClientCode})
    End Function

    ''' <summary>
    ''' The scalar goes through Int16 first, so any non-zero value switches on the risk-profile
    ''' checks in ValidateRiskRating. A non-numeric value throws.
    ''' </summary>
    Private Function ShowHardWarning() As Boolean
        Return Convert.ToBoolean(Convert.ToInt16(objDataAccess.ExecuteScalar("Select dbo.ufn_GetParaValueByParaCode('FAW_Order_ShowHardWarning_0026', 'DEVFA')", CommandType.Text, New String() {}, New Object() {})))
    End Function

    ''' <summary>
    ''' Process_GTD reads the OrderNo and HoldRefNo columns of each returned row.
    ''' </summary>
    Private Function FetchDebtGTDOrders() As DataTable
        Return objDataAccess.GetTableBySQLQuery("Exec usp_select_Debt_GTD_Transactions", CommandType.Text, New String() {}, New Object() {})
    End Function

    ''' <summary>
    ''' Records which authorisation type (1, 2 or 3 as chosen by the callers) the order needs,
    ''' before the matching status log entry is written.
    ''' </summary>
    Private Sub UpdateAuthReqForOrder(ByVal parstrAssetClass As String, _
                                  ByVal parintAuthTypeID As Integer, ByVal parlngOrderNo As Long)
        objDataAccess.ExecuteNonQuery("usp_UpdateAuthReqForOrder", CommandType.StoredProcedure, _
                                       New String() {"@AssetClass", "@OrderNo", "@AuthTypeID"}, _
                                       New Object() {parstrAssetClass, parlngOrderNo, parintAuthTypeID})
    End Sub

    ''' <summary>
    ''' Callers write status "A" when they auto-authorise an order and "P" when they roll that
    ''' authorisation back after a core-banking refusal.
    ''' </summary>
    Private Sub UpdateAuthStatusLog(ByVal parstrAssetClass As String, _
                                  ByVal parintAuthTypeID As Integer, ByVal parlngOrderNo As Long, _
                                  ByVal parstrAuthStatus As String, ByVal parstrAuthorizedBy As String, _
                                  ByVal parstrAuthRemarks As String)
        objDataAccess.ExecuteNonQuery("usp_UpdateOrderAuthStatusLog", CommandType.StoredProcedure, _
                                       New String() {"@AssetClass", "@OrderNo", "@AuthTypeID", _
                                       "@AuthStatus", "@AuthorizedBy", "@AuthRemarks"}, _
                                       New Object() {parstrAssetClass, parlngOrderNo, parintAuthTypeID, _
                                       parstrAuthStatus, parstrAuthorizedBy, parstrAuthRemarks})
    End Sub

    ''' <summary>
    ''' Writes the order status and the OMT remark in one statement. Any database error is rethrown
    ''' to the caller's own Catch.
    ''' </summary>
    Private Sub UpdateOrderStatus(ByVal parlngOrderNo As Long, ByVal parstrOrderStatus As String, ByVal parstrAuthRemarks As String)
        Try
            objDataAccess.ExecuteNonQuery("Update HDR_MfOrder Set Status = @OrderStatus, OMTRemarks = @AuthRemark Where OrderNo = @OrderNo", CommandType.Text, New String() {"@OrderStatus", "@AuthRemark", "@OrderNo"}, New Object() {parstrOrderStatus, parstrAuthRemarks, parlngOrderNo})
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reads the latest MF OMT setup row effective on or before today and returns one stage code,
    ''' with priority U (order authorisation), then L, then W (OMT threshold), then N. It also
    ''' reports the three flags through ByRef so callers can combine them in other ways.
    ''' </summary>
    Private Function GetAuthorizationStageReqForOrder(ByVal pardecOrderAmount As Decimal, ByRef parblIsOMTAuthReq As Boolean, ByRef parblIsLeverageAuthReq As Boolean, ByRef parblIsOrderAuthReq As Boolean, ByVal parChAccountType As Char) As String
        Dim _returnValue As String = String.Empty
        Dim DrOMTSetUp As DataRow
        Dim DtTblOMTSetUp As DataTable = Nothing
        Dim dteToday As Date = Today.Date
        strSql = "SELECT TOP 1 ISNULL(OrderValueOf, 0) as OrderValueOf, OMTAuthorization, OMTRequiredForLeverage, " & _
                 "LeverageAuthorization, OrderAuthorization  FROM dtl_omtsetup " & _
                 " WHERE source='M' AND wef <= @WEF order by wef desc "
        ' wef is compared with today's date sent as a yyyy-MM-dd string. Sorting by wef descending
        ' makes TOP 1 the most recent setup in force.
        DtTblOMTSetUp = objDataAccess.GetTableBySQLQuery(strSql, CommandType.Text, New String() {"@WEF"}, New Object() {dteToday.ToString("yyyy-MM-dd")})
        If DtTblOMTSetUp.Rows.Count > 0 Then
            DrOMTSetUp = DtTblOMTSetUp.Rows(0)
            ' The OMT flag is set only when a positive threshold is configured and the amount
            ' reaches it. Example: with a threshold of 100000, an amount of 150000 gives True,
            ' 50000 gives False, and a threshold of 0 gives False for any amount.
            If Val(DrOMTSetUp.Item("ordervalueof")) > 0 And pardecOrderAmount >= Val(DrOMTSetUp.Item("ordervalueof")) Then
                'OMT Exists and order amount is higher than OMT Order Value of 
                parblIsOMTAuthReq = True
            Else
                parblIsOMTAuthReq = False
            End If
            'Bug Id 18391: Process should generate order even if leverage authorization exists  
            If Convert.ToBoolean(DrOMTSetUp.Item("LeverageAuthorization")) = True Then
                parblIsLeverageAuthReq = False
            Else
                parblIsLeverageAuthReq = False
            End If
            ' Convert.ToBoolean throws if OrderAuthorization is null, and the caller's Catch then
            ' marks the run as Failed.
            If Convert.ToBoolean(DrOMTSetUp.Item("OrderAuthorization")) = True Then
                parblIsOrderAuthReq = True
            Else
                parblIsOrderAuthReq = False
            End If
            DrOMTSetUp = Nothing
            'Order Authorization Is Having Highest Priority
            If parblIsOrderAuthReq Then
                ' Order authorisation takes precedence. Example: with order authorisation on and
                ' an amount above the OMT threshold, the result is "U", not "W".
                _returnValue = "U"
            Else
                If parblIsLeverageAuthReq = True Then
                    _returnValue = "L"
                Else
                    If parblIsOMTAuthReq = True Then
                        _returnValue = "W"
                    Else
                        _returnValue = "N"
                    End If
                End If
            End If
        Else
            ' When no setup row is in force, all three flags are cleared and "N" is returned,
            ' which callers with integration on reject as having no authorisation stage.
            parblIsOMTAuthReq = False
            parblIsLeverageAuthReq = False
            parblIsOrderAuthReq = False
            _returnValue = "N"
        End If
        Return _returnValue
    End Function

    ''' <summary>
    ''' Returns True without any checks when hard warnings are off. When they are on, the head
    ''' client and each non-zero joint holder must have a risk-profile row with an expiry date not
    ''' before today. The first failure sets Failed and a message and returns False. On success the
    ''' ByRef status and message are left as they were.
    ''' </summary>
    Private Function ValidateRiskRating(ByVal parlngAcountCode As Long, ByVal parlngSchemeCode As Long, ByRef parintIntegrationStatus As clsCoreBankingIntegration.enuIntegrationStatus, ByRef parstrErrorMessage As String) As Boolean
        Dim llngHeadCode As Long = 0, llngJoint1ClientCode As Long = 0, llngJoint2ClientCode As Long = 0, llngJoint3ClientCode As Long = 0
        Dim ldecProfile, ldecJ1Profile, ldecJ2Profile, ldecJ3Profile As Decimal
        Dim ldtCRRDetails As DataTable
        Dim ldteCRRExpDate, ldteCRRJ1ExpDate, ldteCRRJ2ExpDate, ldteCRRJ3ExpDate As Date
        Dim ldecFundRating As Decimal
        Dim dtJHandParent As DataTable

        dtJHandParent = FetchJointHolders(parlngAcountCode)
        ' If no client row is found, all four codes stay 0, so the head-client lookup below runs
        ' with code 0 and the joint-holder checks are skipped.
        If dtJHandParent.Rows.Count > 0 Then
            ' Convert.ToString turns DBNull into an empty string and Val turns that into 0, so a
            ' missing joint holder ends up as 0 and is skipped by the "> 0" tests.
            llngHeadCode = Val(Convert.ToString(dtJHandParent.Rows(0).Item("HEAD_CLIENTCODE")))
            llngJoint1ClientCode = Val(Convert.ToString(dtJHandParent.Rows(0).Item("JH1CLIENTCODE")))
            llngJoint2ClientCode = Val(Convert.ToString(dtJHandParent.Rows(0).Item("JH2CLIENTCODE")))
            llngJoint3ClientCode = Val(Convert.ToString(dtJHandParent.Rows(0).Item("JH3CLIENTCODE")))
        End If
        If ShowHardWarning() Then
            ldecProfile = 0
            ldecJ1Profile = 0
            ldecJ2Profile = 0
            ldecJ3Profile = 0

            ldecFundRating = Val(Convert.ToString(FetchSecurityRating(parlngSchemeCode, "MF")))
            ' The profile checked here belongs to the head client code from the client header, not
            ' to the account code passed in.
            ldtCRRDetails = FetchCRRDetails(llngHeadCode)
            If ldtCRRDetails.Rows.Count > 0 Then
                ldecProfile = Val(ldtCRRDetails.Rows(0).Item("Agreedprofile"))
                ldteCRRExpDate = CType(ldtCRRDetails.Rows(0).Item("CRRExpiryDate"), Date)
                ' Both sides go through ToShortDateString and back, which drops the time. An
                ' expiry earlier today still passes, and one dated yesterday fails.
                If CType(ldteCRRExpDate.ToShortDateString, Date) < CType(Date.Now.ToShortDateString, Date) Then
                    parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                    parstrErrorMessage = "Client risk rating is expired"
                    Return False
                End If
            Else
                parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                parstrErrorMessage = "Client risk profiling not done."
                Return False
            End If
            ' Joint holders are checked in the order 1, 2, 3, and the first missing or expired
            ' profile ends validation with a message naming that holder.
            If llngJoint1ClientCode > 0 Then
                ldtCRRDetails = FetchCRRDetails(llngJoint1ClientCode)
                If ldtCRRDetails.Rows.Count > 0 Then
                    ldecJ1Profile = Val(ldtCRRDetails.Rows(0).Item("Agreedprofile"))
                    ldteCRRJ1ExpDate = CType(ldtCRRDetails.Rows(0).Item("CRRExpiryDate"), Date)
                    If CType(ldteCRRJ1ExpDate.ToShortDateString, Date) < CType(Date.Now.ToShortDateString, Date) Then
                        parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                        parstrErrorMessage = "Joint Holder 1 risk rating is expired"
                        Return False
                    End If
                Else
                    parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                    parstrErrorMessage = "Joint Holder 1 risk profiling not done."
                    Return False
                End If
            End If
            If llngJoint2ClientCode > 0 Then
                ldtCRRDetails = FetchCRRDetails(llngJoint2ClientCode)
                If ldtCRRDetails.Rows.Count > 0 Then
                    ldecJ2Profile = Val(ldtCRRDetails.Rows(0).Item("Agreedprofile"))
                    ldteCRRJ2ExpDate = CType(ldtCRRDetails.Rows(0).Item("CRRExpiryDate"), Date)
                    If CType(ldteCRRJ2ExpDate.ToShortDateString, Date) < CType(Date.Now.ToShortDateString, Date) Then
                        parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                        parstrErrorMessage = "Joint Holder 2 risk rating is expired"
                        Return False
                    End If
                Else
                    parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                    parstrErrorMessage = "Joint Holder 2 risk profiling not done."
                    Return False
                End If
            End If
            If llngJoint3ClientCode > 0 Then
                ldtCRRDetails = FetchCRRDetails(llngJoint3ClientCode)
                If ldtCRRDetails.Rows.Count > 0 Then
                    ldecJ3Profile = Val(ldtCRRDetails.Rows(0).Item("Agreedprofile"))
                    ldteCRRJ3ExpDate = CType(ldtCRRDetails.Rows(0).Item("CRRExpiryDate"), Date)
                    If CType(ldteCRRJ3ExpDate.ToShortDateString, Date) < CType(Date.Now.ToShortDateString, Date) Then
                        parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                        parstrErrorMessage = "Joint Holder 3 risk rating is expired"
                        Return False
                    End If
                Else
                    parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                    parstrErrorMessage = "Joint Holder 3 risk profiling not done."
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Looks up the fund's minimum application amount and its "multiple of" step for the scheme,
    ''' then rejects the amount if it breaks either rule. If the scheme is not found, both values
    ''' stay 0 and both checks are skipped.
    ''' </summary>
    Private Function ValidateOrderAmount(ByVal parlngSchemeCode As Long, ByVal pardecOrderAmount As Decimal, ByVal parstrOmnibus As String, ByRef parintIntegrationStatus As clsCoreBankingIntegration.enuIntegrationStatus, ByRef parstrErrorMessage As String) As Boolean
        Dim dtResult As DataTable = Nothing
        Dim lintOMultipleOf As Integer = 0
        Dim lintMinAppAmt As Integer = 0
        dtResult = objDataAccess.GetTableBySQLQuery("Select ISNULL(b.MultipleOf, 0) AS MultipleOf, ISNULL(b.MinApplAmt, 0) AS MinApplAmt from schemedata a INNER JOIN HDR_MutualFund b ON a.MfFundCode = b.MfFundCode where a.mf_schcode =  @SchemeCode", CommandType.Text, New String() {"@SchemeCode"}, New Object() {parlngSchemeCode})
        If dtResult.Rows.Count > 0 Then
            lintOMultipleOf = CType(dtResult.Rows(0).Item("MultipleOf"), Integer)
            lintMinAppAmt = CType(dtResult.Rows(0).Item("MinApplAmt"), Integer)
        End If
        ' The minimum applies only to rows whose omnibus value is "N", and only when both the
        ' amount and the minimum are non-zero. Example: with a minimum of 500, an amount of 300
        ' fails with "Amount Should be Minimum 500".
        If parstrOmnibus = "N" Then
            If pardecOrderAmount <> 0 And lintMinAppAmt <> 0 Then
                If pardecOrderAmount < lintMinAppAmt Then
                    parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                    parstrErrorMessage = "Amount Should be Minimum " & lintMinAppAmt
                    Return False
                End If
            End If
        End If

        ' The step check applies to any positive amount, omnibus or not. Example: with a step of
        ' 100, an amount of 1050 leaves 1050 Mod 100 = 50 and fails, while 1100 passes.
        If lintOMultipleOf > 0 Then
            Dim decFilledAmount As Decimal = CType(Val(pardecOrderAmount), Decimal)
            If decFilledAmount > 0 Then
                ' The modulo is taken in Double after converting the Decimal amount.
                If CDbl(decFilledAmount) Mod lintOMultipleOf <> 0 Then
                    parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                    parstrErrorMessage = "Amount is not in 'multiple of' value defined in master"
                    Return False
                End If
            End If
        End If
        Return True
    End Function

#End Region

#Region "Methods...."
    ''' <summary>
    ''' Every log line in this class goes through here. A missing logger is recreated first, and
    ''' WriteToLog itself ignores Nothing.
    ''' </summary>
    Private Sub WriteLog(ByVal LogMessage As String)
        If objLogger Is Nothing Then
            objLogger = New Logger(GetLogginFolder(), "SIRequestGeneration", True)
        End If
        If objLogger IsNot Nothing Then
            WriteToLog(objLogger, LogMessage)
        End If
    End Sub

    ''' <summary>
    ''' Builds &lt;SipLogFile&gt;\MWISIPProcess.Log\&lt;yyyy-MM-dd&gt;. Without the SipLogFile
    ''' setting, Path.Combine returns a relative MWISIPProcess.Log\&lt;date&gt; path, which resolves
    ''' against the process's current directory.
    ''' </summary>
    Function GetLogginFolder() As String
        Dim logPath = String.Empty
        Dim folderName As String = "MWISIPProcess.Log"
        Dim dateName As String = DateTime.Now.ToString("yyyy-MM-dd")
        Dim folderPath As String = String.Empty

        If ConfigurationSettings.AppSettings("SipLogFile") IsNot Nothing Then
            logPath = ConfigurationSettings.AppSettings("SipLogFile")
        End If
        folderPath = System.IO.Path.Combine(System.IO.Path.Combine(logPath, folderName), dateName)
        Return folderPath
    End Function

    ''' <summary>
    ''' Works on an order that already exists. It picks the authorisation stage from the amount,
    ''' logs an auto-authorisation, and asks core banking to block funds. If core banking refuses,
    ''' it writes a "P" log entry and sets the order back to awaiting that stage. The caller must
    ''' first set objCoreBankingIntegration on the same command.
    ''' </summary>
    Private Sub ProcessCoreBankingIntegration(ByVal parlngOrderNo As Long, ByVal pardecOrderAmt As Decimal, ByVal parobjSqlCommand As SqlCommand, ByRef parintIntegrationStatus As clsCoreBankingIntegration.enuIntegrationStatus, ByRef parstrErrorMessage As String, ByVal parChAccountType As Char)
        Dim lintIntegrationStatus As Integer = CoreBankingIntegration()
        Dim lstrAuthStatus As String = String.Empty
        Dim lblnIsOMTAuthReq, lblnIsLeveragedAuthReq, lblnIsOrderAuthReq As Boolean
        Dim lintAuthTypeID As Integer = 0
        Dim lstrAuthStage As String = String.Empty
        Dim lenuOrderStage As clsCoreBankingIntegration.enuOrderStage
        ' The queries inside this method run through objDataAccess; only the core-banking object
        ' uses the passed command.
        parobjSqlCommand.CommandType = CommandType.StoredProcedure
        WriteLog("SIP Process - Core Banking Integration Start For Order No - " & parlngOrderNo.ToString())
        Try
            'Step - 2 : Get Auth Required Or Not                                 
            lstrAuthStatus = GetAuthorizationStageReqForOrder(pardecOrderAmt, lblnIsOMTAuthReq, lblnIsLeveragedAuthReq, lblnIsOrderAuthReq, parChAccountType)
            'Step - 3 : Update Auth And Order Status If Auth Is Not Required  
            If lstrAuthStatus = "N" Or lstrAuthStatus = "A" Then
                ' With no authorisation stage, the order is left unchanged and the run reports
                ' Failed with this message.
                parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                parstrErrorMessage = "To use SIP module, Order must pass through at least one Authorization stage (OMT/Leverage/Order Authorization)"
                Exit Sub
            End If
            ' Maps the stage code to the authorisation type id and to the core-banking stage: U
            ' gives 3 and Order Authorization, L gives 2 and Leverage, W gives 1 and OMT.
            If lstrAuthStatus = "U" Then
                lintAuthTypeID = 3
                lstrAuthStage = "Order Authorization"
                lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.OrderAuth
            ElseIf lstrAuthStatus = "L" Then
                lintAuthTypeID = 2
                lstrAuthStage = "Leverage Authorization"
                lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.LeverageAuth
            ElseIf lstrAuthStatus = "W" Then
                lintAuthTypeID = 1
                lstrAuthStage = "OMT Authorization"
                lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.OMTAuth
            End If
            ' The authorisation is recorded before core banking is called. On refusal, the "P"
            ' entry written below reverses it, so the status log always shows both steps.
            UpdateAuthReqForOrder("MF", lintAuthTypeID, parlngOrderNo)
            UpdateAuthStatusLog("MF", lintAuthTypeID, parlngOrderNo, "A", strAuthorizedBy, lstrAuthStage & " has been auto authorized for order generated from SIP module")
            'Step - 4 : If Integration is turned ON, Process Integration
            If lintIntegrationStatus > 0 Then
                'Fund acc from client account and credit MFOrder IT hold ac.
                objCoreBankingIntegration.ProcessOrderInCoreBanking("MF", parlngOrderNo, lenuOrderStage, 0, 0, strAuthorizedBy, parintIntegrationStatus, parstrErrorMessage)
            End If
            ' When core banking refuses, the order's status becomes the stage code (for example
            ' "W") with an "Awaiting - OMT Authorization" remark. The status is then reset to
            ' Success, so the caller logs success and moves on, and the core-banking message
            ' survives only in the log.
            If parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed Then
                ' Failed. Un-authorize the order based on authorization stage 
                UpdateAuthStatusLog("MF", lintAuthTypeID, parlngOrderNo, "P", strAuthorizedBy, "Authorization rollback as funds could not be blocked. Message from core banking: " & parstrErrorMessage)
                UpdateOrderStatus(parlngOrderNo, lstrAuthStatus, "Awaiting - " & lstrAuthStage)
                WriteLog("SIP Process - Core Banking Integration Un-Successful For Order No - " & parlngOrderNo.ToString() & " Reason: " & parstrErrorMessage)
                parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                Exit Sub
            Else
                'Success
                If parChAccountType = "E" Then
                    ' The second core-banking call (the MF order check) runs only when the
                    ' integration setting equals the numeric value of
                    ' enuIntegrationStatus.Success. For other setting values, an "E" account goes
                    ' straight to status "A".
                    If lintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success Then
                        objCoreBankingIntegration.ProcessOrderInCoreBanking("MF", parlngOrderNo, clsCoreBankingIntegration.enuOrderStage.MF_OrderCheck, 0, 0, strAuthorizedBy, parintIntegrationStatus, parstrErrorMessage)
                        If parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed Then
                            ' Failed. Un-authorize the order based on authorization stage 
                            UpdateAuthStatusLog("MF", lintAuthTypeID, parlngOrderNo, "P", strAuthorizedBy, "Authorization rollback as funds could not be transferred. Message from core banking: " & parstrErrorMessage)
                            UpdateOrderStatus(parlngOrderNo, lstrAuthStatus, "Awaiting - " & lstrAuthStage)
                            Exit Sub
                        End If
                    End If
                    ' After a successful block, "E" accounts get order status "A" and all other
                    ' account types get "N". Both carry the auto-authorisation remark.
                    UpdateOrderStatus(parlngOrderNo, "A", lstrAuthStage & " has been auto authorized for order generated from SIP module")
                Else
                    UpdateOrderStatus(parlngOrderNo, "N", lstrAuthStage & " has been auto authorized for order generated from SIP module")
                End If
                WriteLog("SIP Process - Core Banking Integration Successful For Order No - " & parlngOrderNo.ToString())
            End If
            WriteLog("SIP Process - Core Banking Integration Finished For Order No - " & parlngOrderNo.ToString())
        Catch ex As Exception
            parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
            parstrErrorMessage = "Error Generated (Procedure Name - ProcessCoreBankingIntegration): " & Err.Description
        End Try
    End Sub

    ''' <summary>
    ''' Reads the PMSClient value for the account as a single character. Convert.ToChar throws if
    ''' the stored value is null or longer than one character.
    ''' </summary>
    Private Function GetAccountType(ByVal AccountCode As Double) As Char
        Dim _AccountType As Char
        strSql = "Select PMSClient from HDR_ClientProdDef where clientcode  = @AccountCode"
        _AccountType = Convert.ToChar(objDataAccess.ExecuteScalar(strSql, CommandType.Text, New String() {"@AccountCode"}, New Object() {Convert.ToString(AccountCode)}))
        Return _AccountType
    End Function

    ''' <summary>
    ''' Creates orders for one calendar entry. Each scheme row is validated for risk and amount, the
    ''' order status is worked out from the authorisation flags, usp_process_sip_data creates the
    ''' order, and the order number is appended to the calendar's orderref. It returns the numbers
    ''' of the orders created. The first failing row stops the loop, and orders made for earlier
    ''' rows stay in place.
    ''' </summary>
    Private Function ProcessSIPCalander(ByVal parlngSIPCalenderID As Long, ByVal parobjSqlCommand As SqlCommand, ByRef parintIntegrationStatus As clsCoreBankingIntegration.enuIntegrationStatus, ByRef parstrErrorMessage As String) As DataTable
        Dim dtResult As DataTable = New DataTable
        Dim dt As DataTable
        Dim da As New SqlDataAdapter()
        Dim lblnIsOMTAuthReq, lblnIsLeveragedAuthReq, lblnIsOrderAuthReq As Boolean
        Dim lintOrderNo As Long = 0
        Dim lstrAuthStatus As String = String.Empty
        Dim lintAuthTypeID As Integer = 0
        Dim lstrAuthStage As String = String.Empty
        Dim lenuOrderStage As clsCoreBankingIntegration.enuOrderStage
        Dim lintIntegrationStatus As Integer = CoreBankingIntegration()
        Dim dtResultSIPCalanderOrderNo As DataTable = Nothing
        Dim drResultSIPCalanderOrderNo As DataRow = Nothing
        parobjSqlCommand.CommandType = CommandType.StoredProcedure

        dtResultSIPCalanderOrderNo = New DataTable
        ' The column has no type, so DataTable stores it as String. Process_SIP converts each
        ' value back to Long.
        dtResultSIPCalanderOrderNo.Columns.Add("OrderNo")

        ' This fetch is outside the Try, so a query error here goes up to Process_SIP's per-row
        ' Catch instead of becoming a Failed status.
        dtResult = objDataAccess.GetTableBySQLQuery("usp_select_sipmasterInformation", CommandType.StoredProcedure, New String() {"@SIDate", "@SICalenderID", "@Mode"}, New Object() {DBNull.Value, parlngSIPCalenderID, "D"})
        WriteLog("SIP Process - No of Scripts - " & dtResult.Rows.Count.ToString())
        Try
            For i = 0 To dtResult.Rows.Count() - 1
                WriteLog("SIP Process - Processing Script  - " & (i + 1).ToString())
                Dim dr As DataRow = dtResult.Rows(i)
                WriteLog("SIP Process - ValidateRiskRating")
                If ValidateRiskRating(CType(dr("Clientcode"), Long), CType(dr("SecurityCode"), Long), parintIntegrationStatus, parstrErrorMessage) Then
                    WriteLog("SIP Process - ValidateOrderAmount")
                    ' dr("omnibus") is converted implicitly to String. A null value throws, and
                    ' the Catch below then reports Failed.
                    If ValidateOrderAmount(CType(dr("SecurityCode"), Long), Convert.ToDecimal(dr("NetRatioAmt")), dr("omnibus"), parintIntegrationStatus, parstrErrorMessage) Then
                        dt = New DataTable
                        'Step - 2 : Get Auth Required Or Not                                 
                        lstrAuthStatus = GetAuthorizationStageReqForOrder(Convert.ToDecimal(dr("NetRatioAmt")), lblnIsOMTAuthReq, lblnIsLeveragedAuthReq, lblnIsOrderAuthReq, Convert.ToChar(dr("AccountType")))
                        'Step - 3 : Update Auth And Order Status If Auth Is Not Required  
                        If lintIntegrationStatus > 0 Then
                            ' With integration on, a row needing no authorisation stops the whole
                            ' calendar. With integration off, such a row continues and its order
                            ' is created with status "N".
                            If lstrAuthStatus = "N" Or lstrAuthStatus = "A" Then
                                parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                                parstrErrorMessage = "To use SIP module, Order must pass through at least one Authorization stage (OMT/Leverage/Order Authorization)"
                                Return dtResultSIPCalanderOrderNo
                            End If
                        End If
                        ' Only rows needing some stage get a stage mapping. Integration off uses
                        ' the single stage code; integration on recombines the three flags.
                        ' Because the leverage flag is always False, only the OMT-only, OMT+Order
                        ' and Order-only cases can match on the integration-on path.
                        If lstrAuthStatus = "W" Or lstrAuthStatus = "L" Or lstrAuthStatus = "U" Then
                            ' With integration off, the stage code picks the authorisation type,
                            ' and the status written on the order is then replaced by account
                            ' type: "E" gives "A", "P" gives "N", and any other type keeps the
                            ' stage code.
                            If lintIntegrationStatus = 0 Then
                                If lstrAuthStatus = "U" Then
                                    lintAuthTypeID = 3
                                    lstrAuthStage = "Order Authorization"
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.OrderAuth
                                ElseIf lstrAuthStatus = "L" Then
                                    lintAuthTypeID = 2
                                    lstrAuthStage = "Leverage Authorization"
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.LeverageAuth
                                ElseIf lstrAuthStatus = "W" Then
                                    lintAuthTypeID = 1
                                    lstrAuthStage = "OMT Authorization"
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.OMTAuth
                                End If
                                ' The order status is overwritten here, but lintAuthTypeID keeps
                                ' the stage chosen above, so the order is still auto-authorised at
                                ' that stage after it is created.
                                If dr("AccountType") = "E" Then
                                    lstrAuthStatus = "A"
                                ElseIf dr("AccountType") = "P" Then
                                    lstrAuthStatus = "N"
                                End If
                            Else
                                ' Example: with integration on, an amount above the OMT threshold
                                ' and order authorisation on, the flags are (True, False, True).
                                ' That matches the fourth block below, giving type 1, OMT stage
                                ' and status "W".
                                If lblnIsOMTAuthReq = True And lblnIsLeveragedAuthReq = True And lblnIsOrderAuthReq = True Then
                                    lintAuthTypeID = 2
                                    lstrAuthStage = "Leverage Authorization"
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.LeverageAuth
                                    lstrAuthStatus = "L"
                                End If
                                If lblnIsOMTAuthReq = True And lblnIsLeveragedAuthReq = True And lblnIsOrderAuthReq = False Then
                                    lintAuthTypeID = 1
                                    lstrAuthStage = "OMT Authorization"
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.OMTAuth
                                    lstrAuthStatus = "W"
                                End If
                                ' OMT required alone gives no authorisation type and status "N",
                                ' so the order is created without any auto-authorisation log
                                ' entry.
                                If lblnIsOMTAuthReq = True And lblnIsLeveragedAuthReq = False And lblnIsOrderAuthReq = False Then
                                    lintAuthTypeID = 0
                                    lstrAuthStage = ""
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.Default
                                    lstrAuthStatus = "N"
                                End If
                                If lblnIsOMTAuthReq = True And lblnIsLeveragedAuthReq = False And lblnIsOrderAuthReq = True Then
                                    lintAuthTypeID = 1
                                    lstrAuthStage = "OMT Authorization"
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.OMTAuth
                                    lstrAuthStatus = "W"
                                End If

                                If lblnIsOMTAuthReq = False And lblnIsLeveragedAuthReq = True And lblnIsOrderAuthReq = True Then
                                    lintAuthTypeID = 2
                                    lstrAuthStage = "Leverage Authorization"
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.LeverageAuth
                                    lstrAuthStatus = "L"
                                End If
                                ' Order authorisation alone gives type 0 and an empty status, so
                                ' the procedure receives an empty @status.
                                If lblnIsOMTAuthReq = False And lblnIsLeveragedAuthReq = False And lblnIsOrderAuthReq = True Then
                                    lintAuthTypeID = 0
                                    lstrAuthStage = ""
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.Default
                                    lstrAuthStatus = ""
                                End If


                                ' For the leverage-only case, "E" accounts are created as "A" and
                                ' all others as "N".
                                If lblnIsOMTAuthReq = False And lblnIsLeveragedAuthReq = True And lblnIsOrderAuthReq = False Then
                                    lintAuthTypeID = 0
                                    lstrAuthStage = ""
                                    lenuOrderStage = clsCoreBankingIntegration.enuOrderStage.Default
                                    ''Bug Id 16979
                                    If dr("AccountType") = "E" Then
                                        lstrAuthStatus = "A"
                                    Else
                                        lstrAuthStatus = "N"
                                    End If
                                End If
                            End If
                        End If

                        ' The same command is reused for every row and for the calendar update
                        ' below, so its parameters must be cleared before each new statement.
                        parobjSqlCommand.Parameters.Clear()
                        parobjSqlCommand.CommandType = CommandType.StoredProcedure
                        parobjSqlCommand.CommandText = "usp_process_sip_data"
                        parobjSqlCommand.Parameters.AddWithValue("@mclientcode", dr("Clientcode"))
                        parobjSqlCommand.Parameters.AddWithValue("@mschemecode", dr("securitycode"))
                        parobjSqlCommand.Parameters.AddWithValue("@mtrandate", Now().Date)
                        parobjSqlCommand.Parameters.AddWithValue("@mAmount", dr("NetRatioAmt"))
                        parobjSqlCommand.Parameters.AddWithValue("@mUpfrontFeesamt", dr("NetCharges"))
                        parobjSqlCommand.Parameters.AddWithValue("@mBankAccNo", dr("accountcode"))
                        ''Bug Id 16979
                        parobjSqlCommand.Parameters.AddWithValue("@status", lstrAuthStatus)

                        ' siphdrcalid links the new order to its calendar entry. The same id is
                        ' used below to update that entry.
                        parobjSqlCommand.Parameters.AddWithValue("@sipcalenderid", dr("siphdrcalid"))
                        da.SelectCommand = parobjSqlCommand
                        da.Fill(dt)
                        WriteLog("SIP Process - Created MF Order")
                        If Not dt Is Nothing Then
                            If dt.Rows.Count > 0 Then
                                ' The procedure must return the new order in an OrderNumber column
                                ' of its first row. The value is converted implicitly to Long.
                                lintOrderNo = dt.Rows(0)("OrderNumber")
                                WriteLog("SIP Process - Created MF Order" & lintOrderNo.ToString())
                                ' A type of 0 means no stage applies, so no auto-authorisation is
                                ' logged for this order.
                                If lintAuthTypeID > 0 Then
                                    UpdateAuthReqForOrder("MF", lintAuthTypeID, lintOrderNo)
                                    UpdateAuthStatusLog("MF", lintAuthTypeID, lintOrderNo, "A", strAuthorizedBy, lstrAuthStage & " has been auto authorized for order generated from SIP module")
                                End If
                                ' Sets the calendar status to 2 and adds the order to a comma
                                ' list. Example: an empty orderref becomes "123", and a second
                                ' order 456 makes it "123,456".
                                strSql = "update tblsipcalender set status = 2, orderref = case isnull(orderref,'') when '' then @OrderRef else isnull(orderref,'') + ',' + @OrderRef end, executedon = GetDate() where id = @SIPCalenderID"
                                parobjSqlCommand.Parameters.Clear()
                                parobjSqlCommand.CommandType = CommandType.Text
                                parobjSqlCommand.CommandText = strSql
                                parobjSqlCommand.Parameters.AddWithValue("@OrderRef", lintOrderNo.ToString())
                                parobjSqlCommand.Parameters.AddWithValue("@SIPCalenderID", dr("siphdrcalid"))
                                parobjSqlCommand.ExecuteNonQuery()
                                WriteLog("SIP Process - Updated Order in SIP")
                                ' The order number is collected so that Process_SIP can run
                                ' core-banking integration for each created order.
                                drResultSIPCalanderOrderNo = dtResultSIPCalanderOrderNo.NewRow()
                                drResultSIPCalanderOrderNo("OrderNo") = lintOrderNo
                                dtResultSIPCalanderOrderNo.Rows.Add(drResultSIPCalanderOrderNo)
                                'Set the flag to success
                                parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                                ' Status is set to Success after every successful row, so the
                                ' caller sees Success only if no row stopped the loop.
                                parstrErrorMessage = ""
                            Else
                                ' An empty result from the procedure counts as a failure, and the
                                ' rest of the calendar is abandoned.
                                WriteLog("SIP Process - Created MF Order - Failed, No Rows found")
                                parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                                ' Failed. Update the status and exit the loop
                                parstrErrorMessage = "SIP Process - Created MF Order - Failed, No Rows found"
                                Return dtResultSIPCalanderOrderNo
                            End If
                        Else
                            WriteLog("SIP Process - Created MF Order - Failed")
                            parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                            ' Failed. Update the status and exit the loop
                            parstrErrorMessage = "SIP Process - Created MF Order - Failed"
                            Return dtResultSIPCalanderOrderNo
                        End If
                    Else
                        WriteLog("SIP Process - ValidateOrderAmount Failed")
                        parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                        ' Failed. Update the status and exit the loop
                        parstrErrorMessage = "SIP Process - ValidateOrderAmount Failed, Reason: " & parstrErrorMessage
                        Return dtResultSIPCalanderOrderNo
                    End If
                Else
                    WriteLog("SIP Process - ValidateRiskRating Failed")
                    parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                    ' Failed. Update the status and exit the loop
                    parstrErrorMessage = "SIP Process - ValidateRiskRating Failed, Reason: " & parstrErrorMessage
                    Return dtResultSIPCalanderOrderNo
                End If
            Next
            Return dtResultSIPCalanderOrderNo
        Catch ex As Exception
            ' Any exception during validation or order creation returns the orders created so far,
            ' with Failed and the error text.
            parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
            parstrErrorMessage = "Error Generated (Procedure Name - ProcessSIPCalander): " & Err.Description
            Return dtResultSIPCalanderOrderNo
        End Try
    End Function
    ''' <summary>
    ''' Handles a calendar entry whose net investment is zero, so only charges are due. Core banking
    ''' processes the charges first. Only after it succeeds are the ledger entries posted and the
    ''' calendar set to status 2. A core-banking failure is only logged, and its status and message
    ''' are returned unchanged.
    ''' </summary>
    Private Sub ProcessSIPCharges(ByVal parlngSIPCalenderID As Long, ByVal parobjSqlCommand As SqlCommand, ByRef parintIntegrationStatus As clsCoreBankingIntegration.enuIntegrationStatus, ByRef parstrErrorMessage As String)
        Dim lintIntegrationStatus As Integer = CoreBankingIntegration()
        ''Bug Fix ID 14628
        objCoreBankingIntegration = New clsCoreBankingIntegration(lintIntegrationStatus, parobjSqlCommand)
        WriteLog("SIP Process - Processing of SIP Charges in Core Banking for SIP Calendar ID: " & parlngSIPCalenderID.ToString() & " started")
        objCoreBankingIntegration.ProcessSIPCharges(parlngSIPCalenderID, strAuthorizedBy, parintIntegrationStatus, parstrErrorMessage)
        If parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success Then
            WriteLog("SIP Process - Processing of SIP Charges in Core Banking for SIP Calendar ID: " & parlngSIPCalenderID.ToString() & " completed successfully")
            Try
                WriteLog("SIP Process - Accounting entries of SIP Charges in IXNERIA/FAW for SIP Calendar ID: " & parlngSIPCalenderID.ToString() & " started")
                ' A CommandTimeout of 0 lets the ledger posting run without a time limit.
                parobjSqlCommand.CommandTimeout = 0
                parobjSqlCommand.Parameters.Clear()
                parobjSqlCommand.CommandType = CommandType.StoredProcedure
                parobjSqlCommand.CommandText = "usp_LedgerPostingOfSIPCharges"
                parobjSqlCommand.Parameters.AddWithValue("@SIPCalendarID", parlngSIPCalenderID)
                parobjSqlCommand.Parameters.AddWithValue("@UserID", strAuthorizedBy)
                parobjSqlCommand.ExecuteNonQuery()
                WriteLog("SIP Process - Accounting entries of SIP Charges in IXNERIA/FAW for SIP Calendar ID: " & parlngSIPCalenderID.ToString() & " completed successfully")
                strSql = "update tblsipcalender set status = 2, executedon = GetDate() where id = @SIPCalenderID"
                parobjSqlCommand.Parameters.Clear()
                parobjSqlCommand.CommandType = CommandType.Text
                parobjSqlCommand.CommandText = strSql
                parobjSqlCommand.Parameters.AddWithValue("@SIPCalenderID", parlngSIPCalenderID)
                parobjSqlCommand.ExecuteNonQuery()
                WriteLog("SIP Process - Updated status in SIP Calendar for fees posting")
            Catch ex As Exception
                parintIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                parstrErrorMessage = "SIP Process - Accounting entries of SIP Charges in IXNERIA/FAW for SIP Calendar ID: " & parlngSIPCalenderID.ToString() & " failed with error: " & Err.Description
                WriteLog("SIP Process - Accounting entries of SIP Charges in IXNERIA/FAW for SIP Calendar ID: " & parlngSIPCalenderID.ToString() & " failed with error: " & Err.Description)
            End Try
        Else
            WriteLog("SIP Process - Processing of SIP Charges in Core Banking for SIP Calendar ID: " & parlngSIPCalenderID.ToString() & " completed with error: " & parstrErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Entry point for due plan instalments. Calendar rows are fetched in mode "S", and each row
    ''' gets its own connection, command and core-banking object. Funds are checked first. Then
    ''' charge-only rows go to ProcessSIPCharges, and investment rows go to ProcessSIPCalander and,
    ''' with integration on, to ProcessCoreBankingIntegration for each new order. An exception on
    ''' one row is logged and the loop continues.
    ''' </summary>
    Public Sub Process_SIP()
        WriteLog("SIP Process started")
        Dim dtResult As DataTable = New DataTable
        Dim NetInvestmentAmount As Decimal = 0
        Dim iStatus As clsCoreBankingIntegration.enuIntegrationStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
        Dim sMessage As String = String.Empty
        ' The integration setting is read once and applies to every row of this run.
        Dim lintIntegrationStatus As Integer = CoreBankingIntegration()
        Dim dtSIPCalanderOrderNo As DataTable = Nothing
        Dim IndxSIPCalanderOrderNo As Integer = 0
        dtResult = objDataAccess.GetTableBySQLQuery("usp_select_sipmasterInformation", CommandType.StoredProcedure, New String() {"@SIDate", "@SICalenderID", "@Mode"}, New Object() {DBNull.Value, 0, "S"})
        WriteLog("SIP Process - Data Fetched")
        If dtResult.Rows.Count > 0 Then
            WriteLog("SIP Process - No Of SIP Records  - " & dtResult.Rows.Count.ToString())
            For i = 0 To dtResult.Rows.Count - 1
                Try
                    ' A new connection and command for each calendar row keeps one row's disposal
                    ' or failure from affecting the next. The command is disposed in each branch
                    ' below.
                    objConnection = New Connection()
                    objSqlCommand = objConnection.GetCommandObject(False)
                    objSqlCommand.CommandTimeout = 0
                    iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                    sMessage = ""
                    objCoreBankingIntegration = New clsCoreBankingIntegration(lintIntegrationStatus, objSqlCommand)
                    WriteLog("SIP Process - Processing SIP No - " & dtResult.Rows(i)("siphdrcalid").ToString())
                    NetInvestmentAmount = 0
                    ' Only the integration settings 3 and 8 ask core banking for the live balance.
                    ' Otherwise the row's own TotalReceivableAmount is used, which makes the
                    ' comparison below equal and so always sufficient.
                    If lintIntegrationStatus = 3 Or lintIntegrationStatus = 8 Then
                        WriteLog("SIP Process - Get Account Balance for A/C No - " & dtResult.Rows(i)("SOFBankAccountNo").ToString())
                        NetInvestmentAmount = objCoreBankingIntegration.BalanceEnquiry(CType(dtResult.Rows(i)("CustomerID"), String), CType(dtResult.Rows(i)("SOFBankAccountNo"), String), strAuthorizedBy, iStatus, sMessage)
                        WriteLog("SIP Process - Get Account Balance - Balance Amt " & NetInvestmentAmount.ToString())
                    Else
                        NetInvestmentAmount = Val(dtResult.Rows(i)("TotalReceivableAmount"))
                    End If
                    ' A failed balance enquiry counts as a zero balance. The row then takes the
                    ' insufficient-funds branch unless its receivable amount is zero or less.
                    If iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed Then
                        NetInvestmentAmount = 0
                        WriteLog("SIP Process - Get Account Balance (Fail) - Balance Amt " & NetInvestmentAmount.ToString())
                    End If
                    WriteLog("SIP Process - NetInvestmentAmount - " & NetInvestmentAmount.ToString())

                    ' Example: a receivable of 5000 against a balance of 4000 goes to the
                    ' insufficient branch, and a balance of 6000 continues.
                    If NetInvestmentAmount >= Val(dtResult.Rows(i)("TotalReceivableAmount")) Then
                        ' A zero net investment amount means the instalment carries only charges,
                        ' so no order is created.
                        If Val(dtResult.Rows(i)("NetInvestmentAmount")) = 0 Then
                            iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                            sMessage = ""
                            WriteLog("SIP Process - Executing ProcessSIPCharges")
                            ProcessSIPCharges(dtResult.Rows(i)("siphdrcalid"), objSqlCommand, iStatus, sMessage)
                            WriteLog("SIP Process - Came out of ProcessSIPCharges")
                            If iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed Then
                                objConnection.DisposeCommandObject(objSqlCommand)
                                WriteLog("SIP Process - ProcessSIPCharges Failed for Calander ID " & dtResult.Rows(i)("siphdrcalid"))
                            Else
                                objConnection.DisposeCommandObject(objSqlCommand)
                                WriteLog("SIP Process - ProcessSIPCharges Success for Calander ID " & dtResult.Rows(i)("siphdrcalid"))
                            End If
                        Else
                            iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                            sMessage = ""
                            WriteLog("SIP Process - Executing ProcessSIPCalander")
                            dtSIPCalanderOrderNo = ProcessSIPCalander(dtResult.Rows(i)("siphdrcalid"), objSqlCommand, iStatus, sMessage)
                            WriteLog("SIP Process - Came out of ProcessSIPCalander")
                            If iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed Then
                                ' Marks the calendar entry with status 4 and the
                                ' ProcessSIPCalander error. Orders already created for that entry
                                ' stay in place.
                                SaveStatus(objSqlCommand, 4, dtResult.Rows(i)("siphdrcalid"), "SIP Process - SIP No - " & dtResult.Rows(i)("siphdrcalid").ToString() & " Failed Due To Error In ProcessSIPCalander, Error: " & sMessage)
                                objConnection.DisposeCommandObject(objSqlCommand)
                                WriteLog("SIP Process - ProcessSIPCalander Failed for Calander ID " & dtResult.Rows(i)("siphdrcalid"))
                                WriteLog("SIP Process - SIP No - " & dtResult.Rows(i)("siphdrcalid").ToString() & " Failed Due To Error In ProcessSIPCalander, Error: " & sMessage)
                            Else
                                objConnection.DisposeCommandObject(objSqlCommand)
                                WriteLog("SIP Process - ProcessSIPCalander Success for Calander ID " & dtResult.Rows(i)("siphdrcalid"))
                                ' Core banking runs only after orders were created without error.
                                ' Each order gets a fresh command and integration object from the
                                ' same connection. The amount passed is the calendar's
                                ' NetInvestmentAmount, so the OMT threshold is compared against
                                ' the calendar total for every order of that entry.
                                If lintIntegrationStatus > 0 Then
                                    If dtSIPCalanderOrderNo.Rows.Count > 0 Then
                                        IndxSIPCalanderOrderNo = 0
                                        For IndxSIPCalanderOrderNo = 0 To dtSIPCalanderOrderNo.Rows.Count - 1
                                            Dim drSIPCalanderOrderNo As DataRow = dtSIPCalanderOrderNo.Rows(IndxSIPCalanderOrderNo)
                                            objSqlCommand = objConnection.GetCommandObject(False)
                                            objSqlCommand.CommandTimeout = 0
                                            objCoreBankingIntegration = New clsCoreBankingIntegration(lintIntegrationStatus, objSqlCommand)
                                            WriteLog("SIP Process - Executing ProcessCoreBankingIntegration")
                                            iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                                            sMessage = ""
                                            ' AccountType is converted implicitly to Char. The
                                            ' amount is the calendar row's total, not the
                                            ' individual order's amount.
                                            ProcessCoreBankingIntegration(CType(drSIPCalanderOrderNo("OrderNo"), Long), Val(dtResult.Rows(i)("NetInvestmentAmount")), objSqlCommand, iStatus, sMessage, dtResult.Rows(i)("AccountType"))
                                            WriteLog("SIP Process - Came out of ProcessCoreBankingIntegration")
                                            If iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed Then
                                                objConnection.DisposeCommandObject(objSqlCommand)
                                                WriteLog("SIP Process - ProcessCoreBankingIntegration Failed for Calander ID " & dtResult.Rows(i)("siphdrcalid"))
                                            Else
                                                objConnection.DisposeCommandObject(objSqlCommand)
                                                WriteLog("SIP Process - ProcessCoreBankingIntegration Success for Calander ID " & dtResult.Rows(i)("siphdrcalid"))
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If

                    Else
                        ' With insufficient funds, only entries whose sidate is before today are
                        ' closed with status 4. An entry dated today or later is only logged and
                        ' left unchanged.
                        WriteLog("SIP Process  - In Sufficient Balance : SIP Balance " & dtResult.Rows(i)("sidate").ToString())
                        ' The comparison is late-bound on the row value, and the value must be a
                        ' date for it to work.
                        If dtResult.Rows(i)("sidate") < Now.Date Then
                            WriteLog("SIP Process  - Validity Expired, Reject SIP No : ")
                            SaveStatus(objSqlCommand, 4, dtResult.Rows(i)("siphdrcalid"), "")
                            iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                        Else
                            WriteLog("SIP Process  - Validity Expired, Rejected SIP No : " & dtResult.Rows(i)("siphdrcalid"))
                        End If
                        objConnection.DisposeCommandObject(objSqlCommand)
                    End If
                Catch ex As Exception
                    ' Disposes the command for this row, so the next iteration starts on a new
                    ' connection.
                    objConnection.DisposeCommandObject(objSqlCommand)
                    iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed
                    sMessage = "Error Generated: " & ex.Message
                    WriteLog("SIP Process - Exception Message " & sMessage)
                    WriteLog("SIP Process - Stack Trace " & ex.StackTrace)
                End Try
            Next
            iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
            sMessage = "Process completed sucessfully"
        Else
            iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
            sMessage = "No record to process"
            WriteLog("Process_SIP - Success : " & sMessage)
        End If
    End Sub

    ''' <summary>
    ''' Cancels expired good-till-date debt orders one at a time, each on a new connection. The
    ''' update procedure runs first. Then, with integration on and a hold reference present, core
    ''' banking is asked to delete the hold. Errors and core-banking refusals are logged, and the
    ''' loop continues with the next order.
    ''' </summary>
    Public Sub Process_GTD()
        Dim k As Integer
        Dim sProcedureName, sMessage As String
        sProcedureName = String.Empty
        sMessage = String.Empty
        Dim lintIntegrationStatus As Integer = CoreBankingIntegration()
        Dim iStatus As clsCoreBankingIntegration.enuIntegrationStatus
        Dim dtResult As DataTable = New DataTable
        WriteLog("GDT Process Started")
        dtResult = FetchDebtGTDOrders()
        WriteLog("GDT Process - GDT Fetch Order Details Complete")
        If dtResult.Rows.Count > 0 Then
            WriteLog("GDT Process - No of Order - " & dtResult.Rows.Count.ToString())
            For k = 0 To dtResult.Rows.Count - 1
                Try
                    iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Success
                    sProcedureName = ""
                    objConnection = New Connection()
                    objSqlCommand = objConnection.GetCommandObject(False)
                    objSqlCommand.CommandTimeout = 0
                    sProcedureName = "usp_update_Debt_GTD_Transactions " & CType(dtResult.Rows(k)("OrderNo"), String)
                    objSqlCommand.CommandText = "exec usp_update_Debt_GTD_Transactions @OrderNo"
                    ' The order number is sent as a string parameter to the update procedure.
                    objSqlCommand.Parameters.AddWithValue("@OrderNo", CType(dtResult.Rows(k)("OrderNo"), String))
                    objSqlCommand.ExecuteNonQuery()
                    WriteLog("GDT Process - Order no  - " & dtResult.Rows(k)("OrderNo").ToString() & " processed in IXNERIA")
                    ''Bug ID 18080,18081 Core banking Incorrect hold amount 
                    If lintIntegrationStatus > 0 Then
                        WriteLog("GDT - Order no  : Core Banking Hold Ref NO - " & dtResult.Rows(k)("HoldRefNo").ToString())
                        ' DBNull.ToString() returns an empty string, so an order with a null hold
                        ' reference skips the core-banking call.
                        If dtResult.Rows(k)("HoldRefNo").ToString() <> "" Then
                            objCoreBankingIntegration = New clsCoreBankingIntegration(lintIntegrationStatus, objSqlCommand)
                            objCoreBankingIntegration.ProcessOrderInCoreBanking("DB", CType(dtResult.Rows(k)("OrderNo"), Long), clsCoreBankingIntegration.enuOrderStage.DeleteGTD, 0, 0, "GTD Cancel", iStatus, sMessage)
                        End If
                    End If
                    ' The only difference between the two branches is the log text: the command is
                    ' disposed either way, and the update above has already run.
                    If iStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failed Then
                        objConnection.DisposeCommandObject(objSqlCommand)
                        WriteLog("GDT Process Rollback : Core Banking Error Message - " & sMessage)
                    Else
                        objConnection.DisposeCommandObject(objSqlCommand)
                        WriteLog("GDT Process Comitted : Core Banking Error Message - " & sMessage)
                    End If

                Catch ex As Exception
                    objConnection.DisposeCommandObject(objSqlCommand)

                    WriteLog("GDT Process Exception message " & ex.Message.ToString())
                    WriteLog("GDT Process Error Stack " & ex.StackTrace.ToString())
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces objConnection with one built from the given key or connection string, and
    ''' overwrites strSql with that connection string. It then stores the SQL Server HOST_NAME()
    ''' value for this connection in strMachineName.
    ''' </summary>
    Private Sub GetHostName(ByVal connectionString_AppConfigKey As String, ByVal IsConnectionString As Boolean)
        'Get the host name            
        objConnection = New Connection(connectionString_AppConfigKey, IsConnectionString)
        'Get the connection string
        If IsConnectionString Then
            strSql = connectionString_AppConfigKey
        Else
            strSql = objConnection.GetConnectionString(connectionString_AppConfigKey)
        End If
        Dim objDa As IXNERIA.Data.Access.DataAccess
        objDa = New DataAccess(objConnection.GetCommandObject(False))
        strMachineName = Convert.ToString(objDa.ExecuteScalar("Select Host_Name()", CommandType.Text, New String() {}, New Object() {}))
    End Sub

    ''' <summary>
    ''' Runs the calendar status procedure on the caller's command. The parameters are cleared first
    ''' because the command has already been used for other statements. It always returns Nothing.
    ''' </summary>
    Private Function SaveStatus(ByVal objSqlCommand As SqlCommand, ByVal status As Integer, ByVal sipHdrCalId As Integer, ByVal description As String)
        objSqlCommand.CommandText = "usp_update_sipcalender_status"
        objSqlCommand.CommandType = CommandType.StoredProcedure
        objSqlCommand.Parameters.Clear()
        objSqlCommand.Parameters.AddWithValue("@statusid", status)
        objSqlCommand.Parameters.AddWithValue("@sipcalenderid", sipHdrCalId)
        objSqlCommand.Parameters.AddWithValue("@ErrorDescription", description)

        objSqlCommand.ExecuteNonQuery()
        Return Nothing
    End Function
#Region "Logger Methods"

    ''' <summary>
    ''' This function writes logs
    ''' </summary>
    Public Sub WriteToLog(ByVal parobjLogger As Logger, ByVal parstrMsg As String)
        If parobjLogger IsNot Nothing Then
            parobjLogger.WriteLog(parstrMsg)
        End If
    End Sub

    ''' <summary>
    ''' Same null guard as the other overloads. The level is passed on unchanged to the logger.
    ''' </summary>
    Public Sub WriteToLog(ByVal parobjLogger As Logger, ByVal parstrMsg As String, ByVal parenuLoggingLevel As Logger.enuLoggingLevel)
        If parobjLogger IsNot Nothing Then
            parobjLogger.WriteLog(parstrMsg, parenuLoggingLevel)
        End If
    End Sub

    ''' <summary>
    ''' This function writes logs for an exception
    ''' </summary>
    Public Sub WriteToLog(ByVal parobjLogger As Logger, ByVal parobjException As Exception)
        If parobjLogger IsNot Nothing Then
            parobjLogger.WriteLog(parobjException)
        End If
    End Sub

    ''' <summary>
    ''' This function writes logs for an exception
    ''' </summary>
    Public Sub WriteToLog(ByVal parobjLogger As Logger, ByVal parobjException As Exception, ByVal parstrMessagePrefix As String)
        If parobjLogger IsNot Nothing Then
            parobjLogger.WriteLog(parobjException, parstrMessagePrefix)
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Fetches pending standing-instruction order requests and claims them by setting their upload
    ''' status to 3. It then splits them into chunks and starts one thread per chunk. The method
    ''' does not wait for the threads, so the "Completed" log line can appear before any order is
    ''' made. The threads are foreground threads, so the process stays alive until they finish.
    ''' </summary>
    Public Sub Process_StandingInstructionRequests()
        Dim dtSIOrderRequestsTable As DataTable = Nothing
        Dim iThrcnt As Integer = 1

        Dim strReferences As String() = New String() {}

        WriteLog("Processing of Standing Instruction Requests Initiated")
        dtSIOrderRequestsTable = objDataAccess.GetTableBySQLQuery("usp_GenerateSIOrderRequests", CommandType.StoredProcedure, New String() {}, New Object() {})
        If dtSIOrderRequestsTable.Rows.Count > 0 Then
            WriteLog("Processing of Standing Instruction Requests -  for Total Records  - " & dtSIOrderRequestsTable.Rows.Count.ToString)
            Try
                Dim intNoOfThreads As Integer

                Dim IEsip As IEnumerable(Of DataTable)

                ' A non-numeric NoOfThreads value throws here, before strReferences is filled. The
                ' Catch's status reset then has no references and changes nothing.
                If ConfigurationSettings.AppSettings("NoOfThreads") IsNot Nothing Then
                    intNoOfThreads = CType(ConfigurationSettings.AppSettings("NoOfThreads"), Integer)
                End If

                If Not IsNumeric(intNoOfThreads) Then
                    intNoOfThreads = 1
                End If

                ' A missing or zero setting means a single thread.
                If intNoOfThreads = 0 Then
                    intNoOfThreads = 1
                End If

                WriteLog("SaveSIPOrder_BulkProcess : Read Thread Count Value " & Convert.ToString(intNoOfThreads))

                ' Chunk size is rows divided by threads, rounded to even by the Integer
                ' conversion. Example: 10 rows and 4 threads gives 2.5, rounded to 2, so 5 chunks
                ' and 5 threads. 11 rows gives 2.75, rounded to 3, so chunks of 3, 3, 3 and 2.
                Dim intRowsPerThread As Integer = CType(dtSIOrderRequestsTable.Rows.Count / intNoOfThreads, Integer)
                ' If there are fewer rows than threads, the size rounds to 0 and is raised to 1,
                ' giving one row per thread.
                If IsNothing(intRowsPerThread) OrElse intRowsPerThread = 0 Then
                    intRowsPerThread = 1
                End If

                ' Rows with index 0 to intRowsPerThread-1 form the first chunk, and so on. The query is
                ' lazy, so each Count() and the For Each below run it again and build new DataTables.
                IEsip = dtSIOrderRequestsTable.AsEnumerable() _
                       .Select(Function(r, i) New With {.Row = r, .Index = i}) _
                       .GroupBy(Function(x) Math.Floor(x.Index / intRowsPerThread)) _
                       .Select(Function(g) g.Select(Function(x) x.Row).CopyToDataTable())

                WriteLog("SaveSIPOrder_BulkProcess : ThreadCount " & Convert.ToString(IEsip.Count()) & " SIP allocated per thread " & Convert.ToString(intRowsPerThread))

                ' Field(Of String) requires Reference_No to be a string column, and it throws an
                ' InvalidCastException otherwise.
                strReferences = dtSIOrderRequestsTable.AsEnumerable().Select(Function(r) r.Field(Of String)("Reference_No")).ToArray()

                ' Setting status 3 before any thread starts claims the rows. The Catch below
                ' returns only rows still at 3 back to 0.
                ExecuteForReferences("UPDATE tblOrderUpload SET [Status] = 3 where Reference_No in ({0}) AND OrderChannel in ('CHANNEL_002','CHANNEL_003','CHANNEL_004')", strReferences)

                For Each objTable As DataTable In IEsip
                    WriteLog("SaveSIPOrder_BulkProcess : Start Create Thread Counter " & Convert.ToString(iThrcnt) & ". No of Records " & Convert.ToString(objTable.Rows.Count))
                    ' The Sub takes a DataTable and is used as a parameterised thread start. Each
                    ' thread receives its own chunk copy through Start.
                    Dim objThread As New Thread(AddressOf ProcessRequestForOrderGeneration)
                    objThread.Priority = ThreadPriority.Highest
                    objThread.Name = "SIPDebitThread" & iThrcnt
                    objThread.Start(objTable)
                    iThrcnt = iThrcnt + 1
                Next
                WriteLog("SaveSIPOrder_BulkProcess :  Total theads " & Convert.ToString(IEsip.Count()) & " initiated for SIP's " & Convert.ToString(dtSIOrderRequestsTable.Rows.Count))
            Catch ex As Exception
                ExecuteForReferences("UPDATE tblOrderUpload SET [Status] = 0 where Reference_No in ({0}) AND OrderChannel in ('CHANNEL_002','CHANNEL_003','CHANNEL_004') AND [Status] = 3", strReferences)
                WriteLog("Process Standing Instruction Requests caught exception - Exception Message " & ex.Message)
            End Try
        Else
            WriteLog("No Record Found for Processing Standing Instruction Requests")
        End If
        ' Disposes the command made in the constructor if it is open. The worker threads open
        ' their own connections, so this does not affect them.
        If objSqlCommand.Connection.State = ConnectionState.Open Then
            objConnection.DisposeCommandObject(objSqlCommand)
        End If
        WriteLog("Processing of Standing Instruction Requests Completed")
    End Sub

    ''' <summary>
    ''' Expands the {0} placeholder into an IN list of numbered parameters, in batches of 2000 so
    ''' that each statement stays under SQL Server's limit of about 2100 parameters. Example: 4500
    ''' references run as three statements of 2000, 2000 and 500. An empty array runs nothing.
    ''' </summary>
    Private Sub ExecuteForReferences(ByVal parstrSqlFormat As String, ByVal parstrReferences As String())
        Const intBatchSize As Integer = 2000
        For intStart As Integer = 0 To parstrReferences.Length - 1 Step intBatchSize
            Dim intCount As Integer = Math.Min(intBatchSize, parstrReferences.Length - intStart)
            ' Arrays in Visual Basic are declared by upper bound, so intCount - 1 gives exactly
            ' intCount slots.
            Dim strNames(intCount - 1) As String
            Dim objValues(intCount - 1) As Object
            For j As Integer = 0 To intCount - 1
                strNames(j) = "@Reference_No" & j.ToString()
                objValues(j) = parstrReferences(intStart + j)
            Next
            objDataAccess.ExecuteNonQuery(String.Format(parstrSqlFormat, String.Join(",", strNames)), CommandType.Text, strNames, objValues)
        Next
    End Sub
    ''' <summary>
    ''' Runs on a worker thread with local connection, command and data-access variables that hide
    ''' the fields of the same names, so threads never share a command. For each request whose
    ''' systematic status is "A", it marks the request "W", builds the order XML and creates the
    ''' order. The outcome is then written to the systematic row, the upload row and, on success,
    ''' the order header. Requests with any other status are skipped, and their upload row stays at
    ''' 3.
    ''' </summary>
    Public Sub ProcessRequestForOrderGeneration(ByVal SIOrderRequests As DataTable)
        WriteLog("Process Standing Instruction Request for Order Generation Initiated")
        Dim drOrderRequest As DataRow = Nothing
        Dim xmlDoc, xmlreturnDoc As XmlDocument
        Dim blnStatus As Boolean = False
        Dim strExceptionMsg As String = ""
        Dim strOrderNo As String = ""
        Dim iRetryCnt As Integer = 0
        Dim strCancelReason As String = ""
        WriteLog("Process Standing Instruction Request for Order upload variable")
        Dim strSIPOrderStatus As String
        Dim objDataAccess As IXNERIA.Data.Access.DataAccess
        Dim objConnection As IXNERIA.Data.Access.Connection
        Dim objSqlCommand As SqlClient.SqlCommand
        ' One input object and one return object are reused for every request in this chunk. Each
        ' request's values are assigned into them again.
        Dim objSIPOrderUpload As New OrderUpload.Input()
        Dim objSIPOrderUploadReturn As New OrderUpload.OrderProcessReturnValue()
        WriteLog("Process Standing Instruction Request for Order upload variable declared")
        If SIOrderRequests.Rows.Count > 0 Then
            objConnection = New Connection()
            objSqlCommand = objConnection.GetCommandObject(False)
            objDataAccess = New DataAccess(objSqlCommand)
            WriteLog("Process Standing Instruction Request for Order Generation - for Total Records  - " & SIOrderRequests.Rows.Count.ToString)
            For iCounter As Integer = 0 To SIOrderRequests.Rows.Count - 1
                Try
                    WriteLog("Process Standing Instruction Request for Order Generation for Request - " & SIOrderRequests.Rows(iCounter).ToString())
                    drOrderRequest = SIOrderRequests.Rows(iCounter)
                    ' If no systematic row exists, the scalar converts to Nothing, which does not
                    ' equal "A", so the request is skipped.
                    strSIPOrderStatus = CType(objDataAccess.ExecuteScalar("SELECT ISNULL(Status,'') FROM DTL_MFORDERSYSTEMATIC with(nolock) WHERE SystematicCode = @Request_ID", CommandType.Text, New String() {"@Request_ID"}, New Object() {drOrderRequest("Reference_No")}), String)

                    If strSIPOrderStatus = "A" Then
                        Dim objOrderProcessing As New OrderProcessing(objSqlCommand, objLogger)
                        Dim objOrderUpload As New OrderUpload()
                        WriteLog("Updated status as WIP for SIP  - " & drOrderRequest("Reference_No").ToString())
                        ' Setting status "W" before the order is created marks the request as in
                        ' progress.
                        objDataAccess.ExecuteNonQuery("UPDATE DTL_MFORDERSYSTEMATIC SET [Status] = 'W'  where SystematicCode = @Request_ID", CommandType.Text, New String() {"@Request_ID"}, New Object() {drOrderRequest("Reference_No")})
                        WriteLog("Assign values to Process Standing Instruction for Order Generation Request - " & SIOrderRequests.Rows(iCounter).ToString())
                        objSIPOrderUpload.AssignValuesToInput(drOrderRequest)
                        WriteLog("Create XML for Processing Standing Instruction for Order Generation Request - " & SIOrderRequests.Rows(iCounter).ToString())
                        xmlDoc = objOrderUpload.CreateUserXmlDocument(objSIPOrderUpload)
                        WriteLog("Updated status as Processing of Standing Instruction Request for Order Generation  - " & drOrderRequest("Reference_No").ToString())
                        WriteLog("Creating Order for Standing Instruction Request Initiated for Request - " & drOrderRequest("Reference_No").ToString())
                        WriteLog("Creating Order for Standing Instruction Request XML" & xmlDoc.OuterXml)
                        xmlreturnDoc = objOrderProcessing.CreateOrder(IXNERIA.WealthOrder.Processing.Input.Common.Enumerations.AssetClass.MutualFunds, IXNERIA.WealthOrder.Processing.Input.Common.Enumerations.RequestSource.SystematicInvestment, IXNERIA.WealthOrder.Processing.Input.Common.Enumerations.OrderStage.Default, xmlDoc)
                        objSIPOrderUploadReturn = New OrderUpload.OrderProcessReturnValue(xmlreturnDoc)

                        ' The status comparison ignores case. Any result other than SUCCESS takes
                        ' the failure path below.
                        If objSIPOrderUploadReturn.Status.ToUpper = "SUCCESS" Then
                            WriteLog("Order Created Successfully for Standing Instruction Request - " & drOrderRequest("Reference_No").ToString())
                            blnStatus = True
                            strExceptionMsg = "SUCCESS"
                            strOrderNo = objSIPOrderUploadReturn.OrderNo
                        Else
                            WriteLog("Exception occurs while creation of Standing Instruction Order Generation for Request - " & drOrderRequest("Reference_No").ToString())
                            blnStatus = False
                            strExceptionMsg = objSIPOrderUploadReturn.ExceptionMsg
                        End If

                        If blnStatus Then
                            strExceptionMsg = "SUCCESS"
                            WriteLog("Updated status as Success of Standing Instruction Request for Order Generation  - " & drOrderRequest("Reference_No").ToString())
                            ' On success, the systematic row gets status "E", the order number,
                            ' ordergenerated = 1 and the description "SUCCESS". The upload row
                            ' then moves from 3 to 1.
                            objDataAccess.ExecuteNonQuery("UPDATE DTL_MFORDERSYSTEMATIC SET [Status] = 'E' , [ErrorDescription] = @strExceptionMsg, [OrderNo] = @OrderNo, ordergenerated=1 where SystematicCode = @Request_ID", CommandType.Text, New String() {"@strExceptionMsg", "@Request_ID", "@OrderNo"}, New Object() {strExceptionMsg, drOrderRequest("Reference_No"), strOrderNo})
                            objDataAccess.ExecuteNonQuery("UPDATE tblOrderUpload SET [Status] = 1, [OrderNo] = @OrderNo  where Reference_No = @Reference_No AND OrderChannel = @OrderChannel", CommandType.Text, New String() {"@Reference_No", "@OrderNo", "@OrderChannel"}, New Object() {drOrderRequest("Reference_No"), strOrderNo, drOrderRequest("OrderChannel")})

                            WriteLog("Updated autogenorder column of hdr_mforder  for Order Generation  - " & drOrderRequest("Reference_No").ToString())
                            ' Flags the created order as generated by the system and links it to
                            ' the systematic code, the platform and the registration reference.
                            objDataAccess.ExecuteNonQuery("UPDATE hdr_mforder SET autogenorder=1,fk_systematiccode= @Request_ID,GeneratedOn=GETDATE(),GeneratedBy='SYSTEM', Platformid = @platform_id, RegRefId = @RegRefId WHERE OrderNo=@OrderNo", CommandType.Text, New String() {"@Request_ID", "@OrderNo", "@platform_id", "@RegRefId"}, New Object() {drOrderRequest("Reference_No"), strOrderNo, drOrderRequest("Platform_id"), drOrderRequest("RegRefId")})

                        Else
                            'IXNERIA-1481-Sending Email alert when SIP is failed due to Insufficent balance
                            If strExceptionMsg.Contains("Insufficient Avail Bal") Then
                                ' The insufficient-balance alert depends only on that substring
                                ' appearing in the returned exception message.
                                WriteLog("insufficient bank balance alert  for Order Generation  - " & drOrderRequest("Reference_No").ToString())
                                objDataAccess.ExecuteNonQuery("dbo.Proc_SIP_InsufficientBankBalance_Alert", CommandType.StoredProcedure, New String() {"@SystematicCode"}, New Object() {drOrderRequest("Reference_No").ToString()})
                            End If

                            iRetryCnt = CType(objDataAccess.ExecuteScalar("SELECT ISNULL(RetryAttempts,0) FROM DTL_MFORDERSYSTEMATIC WHERE SystematicCode = @Request_ID", CommandType.Text, New String() {"@Request_ID"}, New Object() {drOrderRequest("Reference_No")}), Integer)

                            WriteLog("Before Cancel Standing Instruction Request for Order Generation  - " & drOrderRequest("Reference_No").ToString())

                            ' An order number other than "0" means the order was partly created,
                            ' so it is cancelled with the failure message as the reason.
                            If objSIPOrderUploadReturn.OrderNo <> "0" Then

                                WriteLog("Cancel Standing Instruction Request for Order Generation  - " & drOrderRequest("Reference_No").ToString())
                                WriteLog("Cancel Standing Instruction Request for Order Generation OrderNo  - " & objSIPOrderUploadReturn.OrderNo)


                                Dim OrderTranType As String = CType(objDataAccess.ExecuteScalar("SELECT ISNULL(TranType,'') FROM hdr_mforder WHERE orderno = @orderno", CommandType.Text, New String() {"@orderno"}, New Object() {objSIPOrderUploadReturn.OrderNo}), String)
                                WriteLog("OrderTranType  - " & OrderTranType)
                                ' Translates the order's transaction type for the cancel
                                ' procedure: B becomes P and S becomes R, and any other value is
                                ' passed unchanged.
                                If OrderTranType = "B" Then
                                    OrderTranType = "P"
                                End If
                                If OrderTranType = "S" Then
                                    OrderTranType = "R"
                                End If
                                WriteLog("OrderTranType  - " & OrderTranType)
                                WriteLog("before calling dbo.sp_Cancel_Order  - " & OrderTranType & "," & objSIPOrderUploadReturn.OrderNo & "," & strExceptionMsg)
                                objDataAccess.ExecuteNonQuery("dbo.sp_Cancel_Order", CommandType.StoredProcedure, New String() {"@Type", "@OrderNo", "@CancelReason", "@User_Name"}, New Object() {OrderTranType, objSIPOrderUploadReturn.OrderNo, strExceptionMsg, "System"})
                                WriteLog("dbo.sp_Cancel_Order  - " & OrderTranType & "," & objSIPOrderUploadReturn.OrderNo & "," & strExceptionMsg)
                            End If

                            WriteLog("Updated status as Failed of Standing Instruction Request for Order Generation  - " & drOrderRequest("Reference_No").ToString())
                            ' Failure sets status "F", adds one to RetryAttempts (starting from 0
                            ' when null) and replaces single quotes in the message with spaces.
                            ' The reference is converted to Decimal for this update.
                            objDataAccess.ExecuteNonQuery("UPDATE DTL_MFORDERSYSTEMATIC SET [Status] = 'F' , RetryAttempts = COALESCE(RetryAttempts, 0) + 1 ,[ErrorDescription] = @ErrorDescription where SystematicCode = @Request_ID", CommandType.Text, New String() {"@ErrorDescription", "@Request_ID"}, New Object() {strExceptionMsg.Replace("'", " "), Convert.ToDecimal(drOrderRequest("Reference_No"))})
                            objDataAccess.ExecuteNonQuery("UPDATE tblOrderUpload SET [Status] = 2  where Reference_No = @Reference_No AND OrderChannel = @OrderChannel", CommandType.Text, New String() {"@Reference_No", "@OrderChannel"}, New Object() {drOrderRequest("Reference_No"), drOrderRequest("OrderChannel")})
                        End If
                    End If
                Catch ex As Exception
                    ' Only an upload row still at status 3 is moved to 2. A row already set to 1
                    ' before the exception keeps that status.
                    objDataAccess.ExecuteNonQuery("UPDATE tblOrderUpload SET [Status] = 2  where Reference_No = @Reference_No AND OrderChannel = @OrderChannel AND [Status] = 3", CommandType.Text, New String() {"@Reference_No", "@OrderChannel"}, New Object() {drOrderRequest("Reference_No"), drOrderRequest("OrderChannel")})
                    WriteLog("Standing Instruction Request for Order Generation has Exception - Exception Message " & ex.Message)
                    If ex.InnerException IsNot Nothing Then
                        WriteLog("Standing Instruction Request for Order Generation has Exception - Inner Exception Message " & ex.InnerException.ToString)
                    End If
                    WriteLog("Standing Instruction Request for Order Generation has Exception - Order No " & objSIPOrderUploadReturn.OrderNo)
                    ' The systematic row is marked "F" with the exception text, and its retry
                    ' count grows just as on the normal failure path.
                    objDataAccess.ExecuteNonQuery("UPDATE DTL_MFORDERSYSTEMATIC SET [Status] = 'F' , RetryAttempts = COALESCE(RetryAttempts, 0) + 1 ,[ErrorDescription] = @ErrorDescription where SystematicCode = @Request_ID", CommandType.Text, New String() {"@ErrorDescription", "@Request_ID"}, New Object() {ex.Message, Convert.ToDecimal(drOrderRequest("Reference_No"))})
                    WriteLog("Standing Instruction Request for Order Generation has Exception - Exception Message " & ex.Message)

                End Try
            Next
            ' The chunk's own connection is disposed once every request in it has been handled.
            If objSqlCommand.Connection.State = ConnectionState.Open Then
                objConnection.DisposeCommandObject(objSqlCommand)
            End If
        Else
            WriteLog("No Record Found for Standing Instruction Request for Order Generation")
        End If

    End Sub
#End Region
End Class
