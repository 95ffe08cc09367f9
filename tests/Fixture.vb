''' <summary>
''' What the tests share: rows in the main database (through the SQL Server stand-in), settings
''' changed in memory, ProcessRun called as the timer calls it, and the console output that the
''' log and the connectors write.
''' </summary>
Module Fixture
    Private swOutput As StringWriter
    Private twOutput As TextWriter

    Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("DbConnectionStringMain").ConnectionString)
            Dim cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Empties the request table and stores the T24, FW and CVL credentials.</summary>
    Sub Reset()
        Exec("DELETE FROM tblRequest")
        Exec("DELETE FROM tblSecureKeyData")
        Exec("INSERT INTO tblSecureKeyData (SecureKey, UserName, Password) VALUES ('T24', 't24user', 't24pw'), ('FW', 'fwuser', 'fwpw'), ('CVL', 'cvluser', 'cvlpw')")
    End Sub

    ''' <summary>A pending request in interface mode 2; returns its ID.</summary>
    Function AddRequest(ByVal intType As Integer, ByVal strCreatedFrom As String, Optional ByVal strInterface As String = "", Optional ByVal strSubtype As String = "") As Integer
        Return CInt(Exec("INSERT INTO tblRequest (Request_XML, Interface_Mode, Integration_Type, Request_CreatedFrom, CoreBankingSecureParam, PrimaryIdentifierParam, Interface_Name, SubtypeID) VALUES ('<r/>', 2, @p0, @p1, 'sec', 'prim', @p2, @p3); SELECT LAST_INSERT_ID()", intType, strCreatedFrom, strInterface, strSubtype))
    End Function

    ''' <summary>
    ''' A domain of its own for the program's code, configured as the tests are plus the given
    ''' settings (key, value, ...), with its console sent to the captured output.
    ''' </summary>
    Function NewDomain(ByVal ParamArray strSettings() As String) As AppDomain
        Dim setup As AppDomainSetup = AppDomain.CurrentDomain.SetupInformation
        Dim xmlConfig As XDocument = XDocument.Load(setup.ConfigurationFile)
        For i As Integer = 0 To strSettings.Length - 1 Step 2
            xmlConfig.Root.Element("appSettings").Add(<add key=<%= strSettings(i) %> value=<%= strSettings(i + 1) %>/>)
        Next
        setup.ConfigurationFile = Path.Combine(setup.ApplicationBase, "domain.config")
        xmlConfig.Save(setup.ConfigurationFile)
        Dim domain As AppDomain = AppDomain.CreateDomain("program", Nothing, setup)
        domain.SetData("out", Console.Out)
        domain.DoCallBack(AddressOf SetOutput)
        Return domain
    End Function

    Private Sub SetOutput()
        Console.SetOut(CType(AppDomain.CurrentDomain.GetData("out"), TextWriter))
    End Sub

    ''' <summary>One pass of the polling job, as the timer makes it, with the given settings.</summary>
    Sub RunOnce(ByVal ParamArray strSettings() As String)
        NewDomain(strSettings).DoCallBack(AddressOf RunProcessRun)
    End Sub

    Private Sub RunProcessRun()
        GetType(clsRequestProcess).GetMethod("ProcessRun", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New clsRequestProcess(), Nothing)
    End Sub

    ''' <summary>Sends the console to a fresh buffer, which Output reads.</summary>
    Sub CaptureOutput()
        swOutput = New StringWriter()
        twOutput = TextWriter.Synchronized(swOutput)
        Console.SetOut(twOutput)
    End Sub

    Function Output() As String
        SyncLock twOutput
            Return swOutput.ToString()
        End SyncLock
    End Function

    ''' <summary>Waits up to 20 seconds for the output to hold each text; returns the output.</summary>
    Function WaitFor(ByVal ParamArray strTexts() As String) As String
        Dim dtEnd As DateTime = DateTime.Now.AddSeconds(20)
        While Not strTexts.All(Function(t) Output().Contains(t)) AndAlso DateTime.Now < dtEnd
            Thread.Sleep(50)
        End While
        Return Output()
    End Function
End Module
