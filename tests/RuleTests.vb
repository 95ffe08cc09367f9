''' <summary>The rules and error paths that the jobs rest on.</summary>
Public Class RuleTests
    <Fact>
    Public Sub BatchSizeLimitsEachPass()
        Reset()
        Dim intFirst As Integer = AddRequest(1, "Web")
        Dim intSecond As Integer = AddRequest(1, "Web")
        Dim intThird As Integer = AddRequest(1, "Web")
        CaptureOutput()
        ' With three pending requests and a batch size of 2, one pass should take only the first
        ' two.
        RunOnce("CoreBankCompatibilityMode", "0", "RequestBatchSize", "2")
        Assert.Contains("request " & intSecond & " ", WaitFor("request " & intFirst & " ", "request " & intSecond & " "))
        ' Exec returns a single value here, so exactly one row may still be pending, and it must
        ' be the third request.
        Assert.Equal(intThird, CInt(Exec("SELECT ID FROM tblRequest WHERE Is_Pending = 1")))
    End Sub

    <Fact>
    Public Sub ModeOneFetchesEachInterfaceAndSubtypeApart()
        Reset()
        Dim intLoans As Integer = AddRequest(1, "Web", "Loans", "A")
        Dim intCards As Integer = AddRequest(9, "Web", "Cards", "B")
        CaptureOutput()
        ' Mode 1 with a batch large enough for both requests, so any split must come from
        ' interface and subtype grouping rather than the batch limit.
        RunOnce("CoreBankCompatibilityMode", "1", "RequestBatchSize", "50")
        Dim strOutput As String = WaitFor("NBOIntegrationLib: request " & intLoans & " ", "NBOAMCIntegration: request " & intCards & " ")
        ' One pass per interface and subtype: each group thread gets one request.
        Assert.Equal(2, Regex.Matches(strOutput, "Rows.Count : 1").Count)
        Assert.DoesNotContain("Rows.Count : 2", strOutput)
    End Sub

    <Fact>
    Public Sub UnhandledIntegrationTypeIsLoggedInvalidAndTheGroupGoesOn()
        Reset()
        Dim intUnhandled As Integer = AddRequest(2, "Web")
        Dim intNext As Integer = AddRequest(7, "Web")
        CaptureOutput()
        ' Default settings suffice; only the unhandled interface type matters.
        RunOnce()
        ' Both the invalid-interface line for type 2 and the later type-7 request must appear,
        ' showing one bad row does not stop its group.
        Assert.Contains("Invalid Interface :2, RequestId :" & intUnhandled, WaitFor("FinnacleWSIntegration: request " & intNext & " "))
    End Sub

    <Fact>
    Public Sub ProcedureFailureIsLoggedFromTheErrorRow()
        Reset()
        CaptureOutput()
        ' Renaming the table makes the procedure fail with error 1146; Finally restores it so
        ' later tests find tblRequest.
        Exec("RENAME TABLE tblRequest TO tblRequestAway")
        Try
            RunOnce()
        Finally
            Exec("RENAME TABLE tblRequestAway TO tblRequest")
        End Try
        ' The logged line reads method, message and error number, separated by pipes.
        Assert.Matches("ProcessstStart\(\) \| Table '\w+\.tblRequest' doesn't exist \| 1146", Output())
    End Sub

    <Fact>
    Public Sub MissingSecureKeyRowClearsTheCredentials()
        Reset()
        Exec("DELETE FROM tblSecureKeyData WHERE SecureKey = @p0", "T24")
        ' Stale values prove the loader clears the fields, not merely leaves them untouched.
        T24Integration.clsStaticParameterT24.userNameT24 = "stale"
        FGBSNGT24Integration.clsStaticParameterT24FGBSNG.userNameT24 = "stale"
        Call New clsRequestProcess().ProcessStartWeb(0)
        Assert.Equal("", T24Integration.clsStaticParameterT24.userNameT24)
        Assert.Equal("", FGBSNGT24Integration.clsStaticParameterT24FGBSNG.userNameT24)
        ' Fundware credentials still load, so only the deleted key's fields are blanked.
        Assert.Equal("fwuser", FundwareIntegration.clsStaticParameterFW.userNameFW)
    End Sub
End Class
