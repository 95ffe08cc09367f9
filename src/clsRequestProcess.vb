' Reads pending integration requests through the UspGetPendingRequest procedure, splits them into
' groups by their Request_CreatedFrom value and hands each group to ProcessRequest, which picks a
' connector's transformation call from each row's Integration_Type. ProcessStart waits until the
' main database answers, copies connector user names and passwords from secured settings into
' shared static fields, then starts a timer that calls ProcessRun on every tick. ProcessStartWeb
' loads the same credentials plus the FGBSNG and CVL sets, then runs ProcessRunWeb once for a
' single request id. ProcessRun starts one thread per group, while ProcessRunWeb handles the
' groups one after another, each on a thread it waits for. Each run builds its procedure call in
' a local sql; the objDal field is shared by both run methods and is rewritten at the start of
' each run.
Imports FundwareIntegration
Imports FGBSNGT24Integration
Imports T24Integration
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Threading
Imports System.Data
Imports System.Data.SqlClient
Imports CommonLib
Imports CommonLib.NewDal
Imports CommonLib.clsCommon
Imports CommonLib.clsStaticParameter
Imports CommonLib.clsWriteErrorLog
Imports System.Linq
Imports System.Configuration
Imports CommonLib.clsShared
Imports NBOIntegrationLib
Imports FinacleIntegration
Imports FinnacleWSIntegration
Imports NBOAMCIntegration
Imports MilesPOCIntegration
Imports CVLIntegration
Imports SBIIntegration


Public Class clsRequestProcess
    ''' <summary>
    ''' Three named modes; no member of this class reads them.
    ''' </summary>
    Public Enum DeploymentMode
        Stub
        Testing
        Production
    End Enum

    ''' <summary>
    ''' Data-access helper. Each run method assigns a fresh instance before its first query.
    ''' </summary>
    Dim objDal As CommonLib.NewDal
    ''' <summary>
    ''' Polling entry point. It blocks in CheckDBConnectionExist until the main database accepts a
    ''' connection, so the credential lookups below only start once the database answers.
    ''' </summary>
    Public Sub ProcessStart()
        CheckDBConnectionExist()
        'Modified for secure Key
        'Start
        Dim objShared As New clsShared
        Dim strSecureKey As String
        Dim dtSecureKeyData As DataTable
        Dim dtSecureKeyDataFW As DataTable
        ' A missing SecureKey setting makes AppSettings return Nothing, so ToString throws and the
        ' key falls back to an empty string. GetSecureKeyData is then still called with that key.
        Try
            strSecureKey = ConfigurationManager.AppSettings("SecureKey").ToString
        Catch ex As Exception
            strSecureKey = ""
        End Try
        dtSecureKeyData = objShared.GetSecureKeyData(strSecureKey)
        ' Only the first row's UserName and Password are used. A Nothing table or zero rows clears
        ' the static credentials, so a value written by an earlier call does not survive.
        If dtSecureKeyData IsNot Nothing AndAlso dtSecureKeyData.Rows.Count > 0 Then
            ' These are static fields, so every instance and every worker thread in the process
            ' sees the last values written here.
            T24Integration.clsStaticParameterT24.userNameT24 = Convert.ToString(dtSecureKeyData.Rows(0)("UserName"))
            T24Integration.clsStaticParameterT24.passwordT24 = Convert.ToString(dtSecureKeyData.Rows(0)("Password"))
        Else
            T24Integration.clsStaticParameterT24.userNameT24 = ""
            T24Integration.clsStaticParameterT24.passwordT24 = ""
        End If
        'End
        'Fundware Integration
        Dim strSecureKeyFW As String
        Try
            ' Same pattern as SecureKey, applied to the FWSecureKey setting and the
            ' clsStaticParameterFW fields.
            strSecureKeyFW = ConfigurationManager.AppSettings("FWSecureKey").ToString
        Catch ex As Exception
            strSecureKeyFW = ""
        End Try
       
        dtSecureKeyDataFW = objShared.GetSecureKeyData(strSecureKeyFW)
        If dtSecureKeyDataFW IsNot Nothing AndAlso dtSecureKeyDataFW.Rows.Count > 0 Then
            clsStaticParameterFW.userNameFW = Convert.ToString(dtSecureKeyDataFW.Rows(0)("UserName"))
            clsStaticParameterFW.passwordFW = Convert.ToString(dtSecureKeyDataFW.Rows(0)("Password"))
        Else
            clsStaticParameterFW.userNameFW = ""
            clsStaticParameterFW.passwordFW = ""
        End If
        'End Fundware Integration
        Dim myTimer As System.Timers.Timer = New System.Timers.Timer()
        ' ServiceIntervalSec is given in seconds, and Timer.Interval takes milliseconds. For
        ' example, a setting of 30 gives 30000.
        myTimer.Interval = Convert.ToInt32(ConfigurationManager.AppSettings("ServiceIntervalSec") * 1000)
        myTimer.Enabled = True
        ' With AutoReset True the timer keeps firing every interval. Each tick runs on a
        ' thread-pool thread, so a slow ProcessRun can overlap the next tick.
        myTimer.AutoReset = True
        ' The lambda ignores the Elapsed arguments and discards ProcessRun's True/False result.
        AddHandler myTimer.Elapsed, Function() ProcessRun()
        myTimer.Start()
    End Sub
    ''' <summary>
    ''' On-demand entry point. It loads credentials like ProcessStart but skips the database wait
    ''' and the timer. It then processes the single request iRequestId synchronously.
    ''' </summary>
    Public Sub ProcessStartWeb(ByVal iRequestId As Integer)
        'Modified for secure Key
        'Start
        Dim objShared As New clsShared
        Dim strSecureKey As String
        Dim dtSecureKeyData As DataTable
        Dim dtSecureKeyDataFW As DataTable
        Dim dtSecureKeyDataCVL As DataTable
        Try
            strSecureKey = ConfigurationManager.AppSettings("SecureKey").ToString
        Catch ex As Exception
            strSecureKey = ""
        End Try
        dtSecureKeyData = objShared.GetSecureKeyData(strSecureKey)
        ' One secured-settings row fills both the T24Integration and the FGBSNGT24Integration
        ' static credentials, so the two connectors share one user name and password.
        If dtSecureKeyData IsNot Nothing AndAlso dtSecureKeyData.Rows.Count > 0 Then
            T24Integration.clsStaticParameterT24.userNameT24 = Convert.ToString(dtSecureKeyData.Rows(0)("UserName"))
            T24Integration.clsStaticParameterT24.passwordT24 = Convert.ToString(dtSecureKeyData.Rows(0)("Password"))

            FGBSNGT24Integration.clsStaticParameterT24FGBSNG.userNameT24 = Convert.ToString(dtSecureKeyData.Rows(0)("UserName"))
            FGBSNGT24Integration.clsStaticParameterT24FGBSNG.passwordT24 = Convert.ToString(dtSecureKeyData.Rows(0)("Password"))
        Else
            T24Integration.clsStaticParameterT24.userNameT24 = ""
            T24Integration.clsStaticParameterT24.passwordT24 = ""

            FGBSNGT24Integration.clsStaticParameterT24FGBSNG.userNameT24 = ""
            FGBSNGT24Integration.clsStaticParameterT24FGBSNG.passwordT24 = ""
        End If
        'End
        'Fundware Integration
        Dim strSecureKeyFW As String
        Try
            strSecureKeyFW = ConfigurationManager.AppSettings("FWSecureKey").ToString
        Catch ex As Exception
            strSecureKeyFW = ""
        End Try

        dtSecureKeyDataFW = objShared.GetSecureKeyData(strSecureKeyFW)
        If dtSecureKeyDataFW IsNot Nothing AndAlso dtSecureKeyDataFW.Rows.Count > 0 Then
            clsStaticParameterFW.userNameFW = Convert.ToString(dtSecureKeyDataFW.Rows(0)("UserName"))
            clsStaticParameterFW.passwordFW = Convert.ToString(dtSecureKeyDataFW.Rows(0)("Password"))
        Else
            clsStaticParameterFW.userNameFW = ""
            clsStaticParameterFW.passwordFW = ""
        End If
        'End Fundware Integration
        'Added CVL
        Dim strSecureKeyCVL As String = String.Empty
        Try
            ' Unlike the other keys, a failure here is logged. strSecureKeyCVL then stays
            ' String.Empty, which skips the lookup below and clears the CVL credentials.
            strSecureKeyCVL = ConfigurationManager.AppSettings("FWSecureKeyCVL").ToString
        Catch ex As Exception
            WriteLogFilethrd("ProcessStartWeb - IBANK CVL Init", ex.StackTrace, Err.Number, ex.Message + " Source : " + ex.Source, "", "", "")
        End Try
        If strSecureKeyCVL = String.Empty Then
            clsCVLStaticParameters.userName = ""
            clsCVLStaticParameters.password = ""
        Else
            dtSecureKeyDataCVL = objShared.GetSecureKeyData(strSecureKeyCVL)
            ' The column checks keep Rows(0)("UserName") and Rows(0)("Password") from throwing
            ' when the result table lacks those columns. Such a table clears the credentials
            ' instead.
            If dtSecureKeyDataCVL IsNot Nothing AndAlso dtSecureKeyDataCVL.Rows.Count > 0 AndAlso dtSecureKeyDataCVL.Columns.Contains("UserName") AndAlso dtSecureKeyDataCVL.Columns.Contains("Password") Then
                clsCVLStaticParameters.userName = Convert.ToString(dtSecureKeyDataCVL.Rows(0)("UserName"))
                clsCVLStaticParameters.password = Convert.ToString(dtSecureKeyDataCVL.Rows(0)("Password"))
            Else
                clsCVLStaticParameters.userName = ""
                clsCVLStaticParameters.password = ""
            End If
        End If
        'End CVL
        ProcessRunWeb(iRequestId)
    End Sub
    ''' <summary>
    ''' Timer callback. It builds the pending-request call from configuration, fetches the requests
    ''' and starts one thread per Request_CreatedFrom group. It returns True when the pass completes
    ''' and False after logging any exception.
    ''' </summary>
    Private Function ProcessRun()
        Dim sql As String
        Dim rsds As New DataSet()
        Dim rsdsSub As New DataSet()
        Dim tblget As DataTable
        Dim dvGet As DataView
        objDal = New CommonLib.NewDal()
        Try
            ' Both values stay 0 when a setting is missing, and TryParse also writes 0 when the
            ' text is not a number.
            Dim iCoreBankCompatibilityMode As Integer
            Dim iRequestBatchSize As Integer
            iCoreBankCompatibilityMode = 0
            iRequestBatchSize = 0
            ' And, not AndAlso, so both tests run. The batched form is used only when both
            ' settings exist. For example, mode 1 with batch size 50 gives "UspGetPendingRequest
            ' 1,50".
            If ConfigurationManager.AppSettings("CoreBankCompatibilityMode") IsNot Nothing And ConfigurationManager.AppSettings("RequestBatchSize") IsNot Nothing Then
                Integer.TryParse(ConfigurationManager.AppSettings("CoreBankCompatibilityMode"), iCoreBankCompatibilityMode)
                Integer.TryParse(ConfigurationManager.AppSettings("RequestBatchSize"), iRequestBatchSize)
                sql = "UspGetPendingRequest " & iCoreBankCompatibilityMode & "," & iRequestBatchSize
                ' In mode 1 the interface/subtype list is fetched into rsdsSub. If it comes back
                ' with no tables, or as Nothing, sql keeps the plain batched call.
                If iCoreBankCompatibilityMode = 1 Then
                    Dim consqlstrSubInt = New SqlConnection(CommonLib.clsStaticParameter.DbConnectionStringMain)
                    rsdsSub = objDal.GetDataSetBySqlQueryTimer("Usp_GetInterfaceNameWithSubType ", "tblRequestInterface", consqlstrSubInt)
                    If rsdsSub IsNot Nothing Then
                        If rsdsSub.Tables.Count > 0 Then
                        Else
                            sql = "UspGetPendingRequest " & iCoreBankCompatibilityMode & "," & iRequestBatchSize
                        End If
                    Else
                        sql = "UspGetPendingRequest " & iCoreBankCompatibilityMode & "," & iRequestBatchSize
                    End If
                Else
                    sql = "UspGetPendingRequest " & iCoreBankCompatibilityMode & "," & iRequestBatchSize
                End If
            Else
                ' Without RequestBatchSize only the mode is passed, for example
                ' "UspGetPendingRequest 1". With neither setting, the procedure is called with no
                ' arguments.
                If ConfigurationManager.AppSettings("CoreBankCompatibilityMode") IsNot Nothing Then
                    Integer.TryParse(ConfigurationManager.AppSettings("CoreBankCompatibilityMode"), iCoreBankCompatibilityMode)
                    sql = "UspGetPendingRequest " & iCoreBankCompatibilityMode
                    If iCoreBankCompatibilityMode = 1 Then
                        Dim consqlSubIntwithoutbatch = New SqlConnection(CommonLib.clsStaticParameter.DbConnectionStringMain)
                        rsdsSub = objDal.GetDataSetBySqlQueryTimer("Usp_GetInterfaceNameWithSubType ", "tblRequestInterface", consqlSubIntwithoutbatch)
                        If rsdsSub IsNot Nothing Then
                            If rsdsSub.Tables.Count > 0 Then
                            Else
                                sql = "UspGetPendingRequest " & iCoreBankCompatibilityMode
                            End If
                        Else
                            sql = "UspGetPendingRequest " & iCoreBankCompatibilityMode
                        End If
                    Else
                        sql = "UspGetPendingRequest " & iCoreBankCompatibilityMode
                    End If
                Else
                    sql = "UspGetPendingRequest "
                End If
            End If
            WriteLogFilethrd("ProcessRun", "after UspGetPendingRequest ", "", " after UspGetPendingRequest Source : ", "", "", "")
            ' rsdsSub starts as an empty DataSet. Outside mode 1 it therefore has no tables, and
            ' the middle branch runs the call held in sql. The last branch runs only when the
            ' data-access call returned Nothing.
            If rsdsSub IsNot Nothing Then
                If rsdsSub.Tables.Count > 0 Then
                    ' Runs one query per interface/subtype row and overwrites sql on each pass.
                    ' Interface_Name and SubtypeID go in as quoted literals with single quotes
                    ' doubled, so A'B is sent as 'A''B'.
                    For rowIntCount As Integer = 0 To rsdsSub.Tables(0).Rows.Count - 1 Step +1
                        Dim custSubIntConSql = New SqlConnection(CommonLib.clsStaticParameter.DbConnectionStringMain)
                        ' RequestBatchSize is passed even when it defaulted to 0 because the
                        ' setting was missing.
                        sql = "UspGetPendingRequest_SubInterface @CoreBankCompatibilityMode=" + iCoreBankCompatibilityMode.ToString() + " ,@recordcount=" + iRequestBatchSize.ToString() + ",@Interface='" + rsdsSub.Tables(0).Rows(rowIntCount)("Interface_Name").ToString.Replace("'", "''") + "',@SubInterface='" + rsdsSub.Tables(0).Rows(rowIntCount)("SubtypeID").ToString.Replace("'", "''") + "'"
                        rsds = objDal.GetDataSetBySqlQueryTimer(sql, "tblRequest", custSubIntConSql)
                        ' Table 0 holds the request rows, and table 1 holds the
                        ' Request_CreatedFrom values to group by. A result with a single table is
                        ' read as an error row carrying ErrorNumber and ErrorMessage.
                        If rsds.Tables.Count > 1 Then
                            For index As Integer = 0 To rsds.Tables(1).Rows.Count - 1 Step +1
                                Dim dv1 As New DataView()
                                Dim tblget1 As New DataTable()
                                ' The filter keeps the table 0 rows whose Request_CreatedFrom
                                ' equals this group's value, sorted by ID. ToTable copies them
                                ' into a new DataTable, so each thread gets its own table rather
                                ' than a view on the shared one.
                                dv1 = New DataView(rsds.Tables(0), "Request_CreatedFrom = '" & rsds.Tables(1).Rows(index)("Request_CreatedFrom").ToString.Replace("'", "''") & "'", "ID", DataViewRowState.CurrentRows)
                                tblget1 = dv1.ToTable()
                                WriteLogFilethrd("ProcessRun", "b4 ProcessRequest thread ", "", " b4 ProcessRequest thread Source : ", "", "", "")
                                ' Thread(AddressOf ProcessRequest) binds to the parameterized
                                ' thread-start form. Start hands the group table to ProcessRequest
                                ' as its argument.
                                Dim thrdGroup1 As System.Threading.Thread = New System.Threading.Thread(AddressOf ProcessRequest)
                                thrdGroup1.Priority = ThreadPriority.Highest
                                ' The name uses the group's first row, which has the lowest ID
                                ' because of the ID sort. This needs at least one row in the
                                ' group.
                                thrdGroup1.Name = "SheduleReportThread" & tblget1.Rows(0)("ID")
                                thrdGroup1.Start(tblget1)
                            Next
                        Else
                            ' Logs the error row returned by the procedure; no thread is started
                            ' on this pass for that interface/subtype.
                            WriteLogFilethrd("Middleware Service : ProcessstStart()", rsds.Tables(0).Rows(0)("ErrorNumber"), "", rsds.Tables(0).Rows(0)("ErrorMessage"), "", "", "")
                        End If
                    Next
                Else
                    Dim custSubIntConSqlW = New SqlConnection(CommonLib.clsStaticParameter.DbConnectionStringMain)
                    ' Same grouping and one-thread-per-group dispatch as above, run once with the
                    ' call held in sql.
                    rsds = objDal.GetDataSetBySqlQueryTimer(sql, "tblRequest", custSubIntConSqlW)
                    If rsds.Tables.Count > 1 Then
                        For index As Integer = 0 To rsds.Tables(1).Rows.Count - 1 Step +1
                            dvGet = New DataView(rsds.Tables(0), "Request_CreatedFrom = '" & rsds.Tables(1).Rows(index)("Request_CreatedFrom").ToString.Replace("'", "''") & "'", "ID", DataViewRowState.CurrentRows)
                            tblget = dvGet.ToTable()
                            WriteLogFilethrd("ProcessRun", "b4 ProcessRequest thread ", "", " b4 ProcessRequest thread Source : ", "", "", "")
                            Dim thrdGroup As System.Threading.Thread = New System.Threading.Thread(AddressOf ProcessRequest)
                            thrdGroup.Priority = ThreadPriority.Highest
                            thrdGroup.Name = "SheduleReportThread" & tblget.Rows(0)("ID")
                            thrdGroup.Start(tblget)
                        Next
                    Else
                        WriteLogFilethrd("Middleware Service : ProcessstStart()", rsds.Tables(0).Rows(0)("ErrorNumber"), "", rsds.Tables(0).Rows(0)("ErrorMessage"), "", "", "")
                    End If
                End If
            Else
                Dim consqlstr = New SqlConnection(CommonLib.clsStaticParameter.DbConnectionStringMain)
                ' Reached only when rsdsSub is Nothing; it runs the same single query and dispatch
                ' as the branch above.
                rsds = objDal.GetDataSetBySqlQueryTimer(sql, "tblRequest", consqlstr)
                If rsds.Tables.Count > 1 Then
                    For index As Integer = 0 To rsds.Tables(1).Rows.Count - 1 Step +1
                        dvGet = New DataView(rsds.Tables(0), "Request_CreatedFrom = '" & rsds.Tables(1).Rows(index)("Request_CreatedFrom").ToString.Replace("'", "''") & "'", "ID", DataViewRowState.CurrentRows)
                        tblget = dvGet.ToTable()
                        WriteLogFilethrd("ProcessRun", "b4 ProcessRequest thread ", "", " b4 ProcessRequest thread Source : ", "", "", "")
                        Dim thrdGroup As System.Threading.Thread = New System.Threading.Thread(AddressOf ProcessRequest)
                        thrdGroup.Priority = ThreadPriority.Highest
                        thrdGroup.Name = "SheduleReportThread" & tblget.Rows(0)("ID")
                        thrdGroup.Start(tblget)
                    Next
                Else
                    WriteLogFilethrd("Middleware Service : ProcessstStart()", rsds.Tables(0).Rows(0)("ErrorNumber"), "", rsds.Tables(0).Rows(0)("ErrorMessage"), "", "", "")
                End If
            End If
            ' True means the pass finished dispatching. The threads it started may still be
            ' running.
            Return True
        Catch exp As Exception
            WriteLogFilethrd("Middleware Service : ReportGroup()- ProcessstStart", exp.StackTrace, Err.Number, exp.Message + " Source : " + exp.Source, "", "", "")
            Return False
        End Try
    End Function
    Private Function ProcessRunWeb(ByVal iRequestId As Integer)

        Dim sql As String
        Dim rsds As New DataSet()
        Dim tblget As DataTable
        Dim dvGet As DataView
        objDal = New CommonLib.NewDal()
        Try
            If ConfigurationManager.AppSettings("CoreBankCompatibilityMode") IsNot Nothing Then
                Try
                    sql = "UspGetPendingRequest  @CoreBankCompatibilityMode=" & Convert.ToInt16(ConfigurationManager.AppSettings("CoreBankCompatibilityMode")) & ",@RequestId =" & iRequestId
                Catch ex As Exception
                    sql = "UspGetPendingRequest @RequestId =" & iRequestId
                End Try
            Else
                sql = "UspGetPendingRequest @RequestId =" & iRequestId
            End If
            Dim consqlstr = New SqlConnection(CommonLib.clsStaticParameter.DbConnectionStringMain)
            rsds = objDal.GetDataSetBySqlQueryTimer(sql, "tblRequest", consqlstr)
            ' Same result shape as in ProcessRun: request rows in table 0, group keys in table 1,
            ' and a single table means an error row.
            If rsds.Tables.Count > 1 Then
                For index As Integer = 0 To rsds.Tables(1).Rows.Count - 1 Step +1
                    dvGet = New DataView(rsds.Tables(0), "Request_CreatedFrom = '" & rsds.Tables(1).Rows(index)("Request_CreatedFrom").ToString.Replace("'", "''") & "'", "ID", DataViewRowState.CurrentRows)
                    tblget = dvGet.ToTable()
                    ' ProcessRequest aborts the thread it runs on, so each group gets a thread of
                    ' its own, and Join lets it finish before the next one starts.
                    Dim thrdGroup As New Thread(AddressOf ProcessRequest)
                    thrdGroup.Start(tblget)
                    thrdGroup.Join()
                Next
            Else
                WriteLogFilethrd("Middleware Service : ProcessstStart()", rsds.Tables(0).Rows(0)("ErrorNumber"), "", rsds.Tables(0).Rows(0)("ErrorMessage"), "", "", "")
            End If
            Return True
        Catch exp As Exception
            WriteLogFilethrd("Middleware Service : ReportGroup()- ProcessstStart", exp.StackTrace, Err.Number, exp.Message + " Source : " + exp.Source, "", "", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Walks one group's rows in ID order. Each row's Request_XML is parsed, and the connector's
    ''' transformation is chosen by Integration_Type and given Interface_Mode and ID. Types 3 and 10
    ''' also receive CoreBankingSecureParam and PrimaryIdentifierParam, and type 6 receives
    ''' PrimaryIdentifierParam only. Because the Try wraps the whole loop, an exception on one row
    ''' is logged and the group's remaining rows are not processed.
    ''' </summary>
    Private Sub ProcessRequest(ByVal tblRequestList As DataTable)
        Dim iInterfaceMode As Integer
        Dim intRequestId As Integer
        Dim iIntegrationType As Integer
        Dim strPrimaryIdentifierParam As String
        Dim strCoreBankingSecureParam As String
        '*********************************
        Dim xmlRequest As New XmlDocument
        Dim xmlTransformed As New XmlDocument
        Try
            WriteLogFilethrd("ProcessRequest", "b4 tblRequestList.Rows.Count", "", " b4 tblRequestList.Rows.Count : " + tblRequestList.Rows.Count.ToString(), "", "", "")
            For rwCounter As Integer = 0 To tblRequestList.Rows.Count - 1 Step +1
                ' A row whose Request_XML is not well-formed XML throws here and ends the loop for
                ' this group.
                xmlRequest.LoadXml(Convert.ToString(tblRequestList.Rows(rwCounter)("Request_XML")))
                intRequestId = Convert.ToInt32(tblRequestList.Rows(rwCounter)("ID"))
                iInterfaceMode = Convert.ToInt32(tblRequestList.Rows(rwCounter)("Interface_Mode"))
                iIntegrationType = Convert.ToInt32(tblRequestList.Rows(rwCounter)("Integration_Type"))
                ' Handled Integration_Type values are 1, 3, 4, 6, 7, 9, 10 and 13. Each creates a
                ' new connector object per row.
                If iIntegrationType = 1 Then
                    Dim objclsXMLtransformation As New NBOIntegrationLib.clsXMLtransformation
                    xmlTransformed = objclsXMLtransformation.RequesXmlTransformation(xmlRequest, iInterfaceMode, intRequestId)
                ElseIf iIntegrationType = 3 Then
                    strCoreBankingSecureParam = Convert.ToString(tblRequestList.Rows(rwCounter)("CoreBankingSecureParam"))
                    strPrimaryIdentifierParam = Convert.ToString(tblRequestList.Rows(rwCounter)("PrimaryIdentifierParam"))
                    Dim objclsT24XMLtransformation As New T24Integration.clsT24XMLtransformation
                    xmlTransformed = objclsT24XMLtransformation.RequesXmlTransformation(xmlRequest, iInterfaceMode, intRequestId, strCoreBankingSecureParam, strPrimaryIdentifierParam)
                ElseIf iIntegrationType = 4 Then
                    Dim objclsFundwareIntegration As New clsFundwareIntegration
                    xmlTransformed = objclsFundwareIntegration.RequesXmlTransformation(xmlRequest, iInterfaceMode, intRequestId)
                ElseIf iIntegrationType = 6 Then
                    WriteLogFilethrd("ProcessRequest", "b4 clsFinacleXMLtransformation", iInterfaceMode.ToString, " b4 clsFinacleXMLtransformation : " + iInterfaceMode.ToString(), "", "", "")
                    strPrimaryIdentifierParam = Convert.ToString(tblRequestList.Rows(rwCounter)("PrimaryIdentifierParam"))
                    Dim objclsFinacleXMLtransformation As New clsFinacleXMLtransformation
                    xmlTransformed = objclsFinacleXMLtransformation.RequesXmlTransformation(xmlRequest, iInterfaceMode, intRequestId, strPrimaryIdentifierParam)
                ElseIf iIntegrationType = 7 Then
                    Dim objclsFinnacleWSXMLtransformation As New clsFinnacleWSXMLtransformation
                    xmlTransformed = objclsFinnacleWSXMLtransformation.RequesXmlTransformation(xmlRequest, iInterfaceMode, intRequestId)
                ElseIf iIntegrationType = 9 Then
                    Dim objclsXMLtransformation As New NBOAMCIntegration.clsXMLtransformation
                    xmlTransformed = objclsXMLtransformation.RequesXmlTransformation(xmlRequest, iInterfaceMode, intRequestId)
                ElseIf iIntegrationType = 10 Then
                    strCoreBankingSecureParam = Convert.ToString(tblRequestList.Rows(rwCounter)("CoreBankingSecureParam"))
                    strPrimaryIdentifierParam = Convert.ToString(tblRequestList.Rows(rwCounter)("PrimaryIdentifierParam"))
                    Dim objclsXMLtransformationMilesPOC As New clsXMLtransformationMilesPOC
                    xmlTransformed = objclsXMLtransformationMilesPOC.RequesXmlTransformation(xmlRequest, iInterfaceMode, intRequestId, strCoreBankingSecureParam, strPrimaryIdentifierParam)
                ElseIf iIntegrationType = 13 Then
                    Dim objclsSBIXMLtransformation As New SBIIntegration.clsXMLtransformation
                    xmlTransformed = objclsSBIXMLtransformation.RequestXmlTransformation(xmlRequest, iInterfaceMode, intRequestId)
                Else
                    ' Any other type, for example 2, 5 or 8, is logged with the row's
                    ' Interface_Mode and ID and skipped, and the loop moves on to the next row.
                    WriteLogFilethrd("Service : ProcessRequest ", "", "", "Source : clsRequestProcess", "Invalid Interface :" + Convert.ToString(iInterfaceMode) + ", RequestId :" + Convert.ToString(intRequestId), "", "")
                End If
            Next

        Catch exp As Exception
            WriteLogFilethrd("Service : ProcessRequest ", exp.StackTrace, Err.Number, exp.Message + " Source : " + exp.Source, "", "", "")
        Finally
            'Kill itself
            If Thread.CurrentThread.IsAlive Then
                Thread.CurrentThread.Abort()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Blocks the caller until the main connection string opens, retrying with no limit.
    ''' RetryDBConnectionInterval is read in milliseconds and defaults to 60000, which is also used
    ''' when the value cannot be converted by CInt. For example, 5000 waits five seconds between
    ''' tries.
    ''' </summary>
    Public Sub CheckDBConnectionExist()
        Dim DBConnectionInterval As Integer = 60000 '1Min
        If ConfigurationManager.AppSettings("RetryDBConnectionInterval") IsNot Nothing Then
            Try
                DBConnectionInterval = CInt(ConfigurationManager.AppSettings("RetryDBConnectionInterval"))
            Catch ex As Exception
                DBConnectionInterval = 60000
            End Try
        End If
        While True
            Try
                Dim consqlstr = New SqlConnection(CommonLib.clsStaticParameter.DbConnectionStringMain)

                ' Opening and then closing only proves the server can be reached; no connection is
                ' kept.
                consqlstr.Open()
                consqlstr.Close()

                CommonLib.clsWriteErrorLog.WriteToLog("DB Connection Succeeded")
                Exit While
            Catch ex As Exception
                ' Each failed attempt is logged. The thread then sleeps for the interval before
                ' trying again.
                CommonLib.clsWriteErrorLog.WriteToLog("DB Connection Failed : Retrying..")
                Threading.Thread.Sleep(DBConnectionInterval)
            End Try
        End While
    End Sub
End Class
