' Drives the program's three entry paths against the SQL Server stub and the connector stubs, and
' judges each run only by the console lines that those stubs and the log print. Parallel runs are
' turned off because every test shares the database tables, the captured console and static fields
' such as the connection string and the connector credentials, and one test would change these
' under another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One test a job: polling, on-demand request and DB wait.</summary>
Public Class JobTests
    <Fact>
    Public Sub PollingJobCallsEachGroupsConnectorsInIdOrder()
        Reset()
        Dim intWeb1 As Integer = AddRequest(1, "Web")
        Dim intBranch As Integer = AddRequest(4, "Branch")
        Dim intWeb2 As Integer = AddRequest(13, "Web")
        CaptureOutput()
        ' ProcessStart's timer lives in a domain of its own, so that unloading it stops the timer.
        Dim domain As AppDomain = NewDomain()
        Try
            domain.DoCallBack(AddressOf StartPolling)
            ' All three texts are awaited together, so the order of the groups is not assumed. The
            ' trailing space keeps an id such as 1 from also matching 10 or 12.
            Dim strOutput As String = WaitFor("NBOIntegrationLib: request " & intWeb1 & " ", "SBIIntegration: request " & intWeb2 & " ", "FundwareIntegration: request " & intBranch & " ")
            Assert.Contains("DB Connection Succeeded", strOutput)
            ' The Branch request's line shows that the FW user name stored by Reset reached the
            ' Fundware connector.
            Assert.Contains("RequestId=""" & intBranch & """ InterfaceMode=""2"" UserName=""fwuser""><r /></Response>", strOutput)
            Assert.True(strOutput.IndexOf("request " & intWeb1 & " ") < strOutput.IndexOf("request " & intWeb2 & " "))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub StartPolling()
        Call New clsRequestProcess().ProcessStart()
    End Sub

    <Fact>
    Public Sub OnDemandJobProcessesThatRequestAloneWithCvlAndFgbsngCredentials()
        Reset()
        Dim intOther As Integer = AddRequest(1, "Web")
        Dim intAsked As Integer = AddRequest(3, "Web")
        ' These are blanked so that the asserts below pass only if the run reloads them from
        ' tblSecureKeyData.
        CVLIntegration.clsCVLStaticParameters.userName = ""
        FGBSNGT24Integration.clsStaticParameterT24FGBSNG.passwordT24 = ""
        CaptureOutput()
        ProcessRequest.Program.Main({intAsked.ToString()})
        ' The request runs on a thread of its own: the caller's thread is not aborted.
        Assert.DoesNotContain("Thread was being aborted", Output())
        Assert.Contains("T24Integration: request " & intAsked & " answered <Response Connector=""T24Integration"" RequestId=""" & intAsked & """ InterfaceMode=""2"" UserName=""t24user""><Param>sec</Param><Param>prim</Param><r />", Output())
        Assert.DoesNotContain("request " & intOther & " ", Output())
        Assert.Equal("cvluser", CVLIntegration.clsCVLStaticParameters.userName)
        Assert.Equal("t24pw", FGBSNGT24Integration.clsStaticParameterT24FGBSNG.passwordT24)
    End Sub

    <Fact>
    Public Sub DbWaitRetriesUntilTheDatabaseAnswers()
        Dim strMain As String = CommonLib.clsStaticParameter.DbConnectionStringMain
        CaptureOutput()
        ' Points the main connection string at port 1 of the loopback, so that opening fails while
        ' the thread waits.
        CommonLib.clsStaticParameter.DbConnectionStringMain = New SqlConnectionStringBuilder(strMain) With {.DataSource = "127.0.0.1,1"}.ConnectionString
        Dim thrdWait As New Thread(AddressOf New clsRequestProcess().CheckDBConnectionExist)
        thrdWait.Start()
        Try
            WaitFor("DB Connection Failed")
            Thread.Sleep(1000)
            Assert.True(Regex.Matches(Output(), "DB Connection Failed : Retrying").Count >= 2)
            Assert.DoesNotContain("DB Connection Succeeded", Output())
        Finally
            ' Restoring the string in Finally lets the waiting thread connect and end, and Join
            ' then allows it 20 seconds to do so.
            CommonLib.clsStaticParameter.DbConnectionStringMain = strMain
        End Try
        Assert.True(thrdWait.Join(20000))
        Assert.Contains("DB Connection Succeeded", Output())
    End Sub
End Class
