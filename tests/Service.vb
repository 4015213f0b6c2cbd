' What the tests share: posting to the service that test.sh started, signing as the network does,
' and reading what the service stored (the SQL Server stand-in's tables), logged and saved.
Module Service
    Public ReadOnly Root As String = Environment.GetEnvironmentVariable("DALSANIX_ROOT")
    Public ReadOnly Today As String = Date.Now.ToString("yyyyMMdd")
    Private ReadOnly Client As New HttpClient With {
        .BaseAddress = New Uri("http://127.0.0.1:" & Environment.GetEnvironmentVariable("PORT") & "/etc/")}

    Public Function NewMsgId() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ' A message's Head, dated 2026-12-16, so that VerifyXmlData saves it under XmlFiles/20261216/.
    Public Function Head(msgId As String) As XElement
        Return <Head ver="1.0" ts="2026-12-16T10:00:00" orgId="NPCI" msgId=<%= msgId %>/>
    End Function

    Public Function Post(endpoint As String, body As String) As HttpResponseMessage
        Return Client.PostAsync(endpoint & "/10", New StringContent(body, Text.Encoding.UTF8, "application/xml")).Result
    End Function

    Public Function [Get](endpoint As String) As HttpResponseMessage
        Return Client.GetAsync(endpoint & "/10").Result
    End Function

    ' An enveloped rsa-sha256 signature made by sign.sh with the bank key that start.sh made.
    Public Function Sign(message As XElement) As String
        Dim start As New ProcessStartInfo("bash", Path.Combine(Root, "sign.sh")) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using signer As Process = Process.Start(start)
            signer.StandardInput.Write(message.ToString(SaveOptions.DisableFormatting))
            signer.StandardInput.Close()
            Dim signed As String = signer.StandardOutput.ReadToEnd()
            signer.WaitForExit()
            Assert.Equal(0, signer.ExitCode)
            Return signed
        End Using
    End Function

    ' The rows of a stand-in table whose first column is key.
    Public Function Rows(table As String, key As String) As String()()
        Dim file As String = Path.Combine(Root, "run", "data", table & ".tsv")
        If Not IO.File.Exists(file) Then Return {}
        Return IO.File.ReadAllLines(file).Select(Function(line) line.Split(ControlChars.Tab)).Where(Function(row) row(0) = key).ToArray()
    End Function

    Public Function LogFile() As String
        Return File.ReadAllText(Path.Combine(Root, "src", "Logs", "veldeRenETC_API_" & Today & ".txt"))
    End Function

    Public Function LogTable() As String
        Return File.ReadAllText(Path.Combine(Root, "run", "data", "AppLogs.tsv"))
    End Function
End Module
