''' <summary>
''' CAcmd's commands run through Main against the stand-in library: the line printed, with its padding
''' folded away, and the exit code.
''' </summary>
Public Class MainTests

    ''' <summary>
    ''' Swaps Console.Out for a StringWriter so that Main's single printed line can be captured, and
    ''' restores the saved writer in Finally so that a throwing Main cannot leave later tests
    ''' writing into this buffer. The text is then trimmed and every run of spaces before a colon is
    ''' removed, which folds the padded layout away: "GetComputerID" followed by 37 spaces and ":-10
    ''' :Error:x" becomes "GetComputerID:-10:Error:x".
    ''' </summary>
    Private Function Run(ByRef pOutput As String, ByVal ParamArray args() As String) As Integer
        Dim Output As New StringWriter
        Dim SavedOutput As TextWriter = Console.Out

        Console.SetOut(Output)
        Try
            Run = modMain.Main(args)
        Finally
            Console.SetOut(SavedOutput)
        End Try
        pOutput = Regex.Replace(Output.ToString.Trim, " +:", ":")
    End Function

    ''' <summary>
    ''' Each command line is split on single spaces into Main's arguments. "InstallLicense" with no
    ''' unlock code makes args(1) fail, so it prints the bare missing-parameter text with code -1
    ''' and no "Execution Error" prefix. "ViewUses" with no argument is refused at the current
    ''' library version, while "ViewUses 1" succeeds.
    ''' </summary>
    <Theory>
    <InlineData("AuditLicense", 0, "AuditLicense:-4:None:No license.")>
    <InlineData("ReturnVersion", 0, "ReturnVersion:593:5.9.3:")>
    <InlineData("DisplayInstallationID", 1, "DisplayInstallationID:-4:Error:Execution Error - Product not authorized.")>
    <InlineData("GetHostName", 0, "GetHostName:0:localhost:http://localhost")>
    <InlineData("GetActivationMethod", 0, "GetActivationMethod:0:0:")>
    <InlineData("UsesLicenseCertificate", 0, "UsesLicenseCertificate:0:0:")>
    <InlineData("ViewExpirationDate", 0, "ViewExpirationDate:0:0/0/0:")>
    <InlineData("ViewUses", 1, "ViewUses:0:Error:Execution Error - Function not allowed.")>
    <InlineData("ViewUses 1", 0, "ViewUses:0:0:")>
    <InlineData("InstallLicense ABCD-EFGH", 1, "InstallLicense:-3:Error:Execution Error - Bad unlock code.")>
    <InlineData("ReturnLicense LN-1", 1, "ReturnLicense:-4:Error:Execution Error - Product not authorized.")>
    <InlineData("RemoveLicense", 1, "RemoveLicense:-4:Error:Execution Error - Product not authorized.")>
    <InlineData("ExportLicense LN-1", 1, "ExportLicense:-4:Error:Execution Error - Product not authorized.")>
    <InlineData("EnterAuthenticationInformation user secret", 0, "EnterAuthenticationInformation:0::")>
    <InlineData("DeleteLicenseFile", 0, "DeleteLicenseFile:0:SUCCESS:")>
    <InlineData("WriteLicenseFile LN-1", 0, "WriteLicenseFile:0:SUCCESS:")>
    <InlineData("InstallLicense", 1, "InstallLicense:-1:Error:Missing parameter.")>
    Public Sub CommandPrintsOneLine(ByVal pCommandLine As String, ByVal pExitCode As Integer, ByVal pLine As String)
        Dim Output As String = ""

        Assert.Equal(pExitCode, Run(Output, pCommandLine.Split(" "c)))
        Assert.Equal(pLine, Output)
    End Sub

    <Fact>
    Public Sub GetComputerIDPrintsTheID()
        Dim Output As String = "", ComputerID As String = ""
        ' Reads the ID through a separate instance so that the expected line is not hard-coded.
        ' The NotEqual check keeps an empty ID from passing unnoticed.
        Call New clsProductActivation().nGetComputerID(ComputerID)

        Assert.Equal(0, Run(Output, "GetComputerID"))
        Assert.Equal("GetComputerID:0:" & ComputerID & ":", Output)
        Assert.NotEqual("", ComputerID)
    End Sub

    <Fact>
    Public Sub ProxyFileIsSavedReadAndDeletedWithoutShowingThePassword()
        Dim Output As String = ""

        Assert.Equal(0, Run(Output, "SaveProxyFile", "proxyhost", "8080", "user", "secret"))
        Assert.Equal("SaveProxyFile:0:SUCCESS:", Output)
        Assert.Equal(0, Run(Output, "ReadProxyFile"))
        Assert.Equal("ReadProxyFile:0:SUCCESS:8080 proxyhost user", Output)
        Assert.Equal(0, Run(Output, "DeleteProxyFile"))
        Assert.Equal("DeleteProxyFile:0:SUCCESS:", Output)
        ' With no file, the read fails and the exit code is 1, while ReturnCode stays 0. The
        ' message "0" & " " & "" & " " & "" becomes "0  ", and trimming cuts it to "0".
        Assert.Equal(1, Run(Output, "ReadProxyFile"))
        Assert.Equal("ReadProxyFile:0:FAIL:0", Output)
    End Sub

    <Fact>
    Public Sub InternetActivateTakesTheProxyFromTheProxyFile()
        Dim Output As String = ""

        ' Starts from no proxy file, so activation runs without a proxy and the library's own
        ' refusal (-69) is what gets printed.
        Run(Output, "DeleteProxyFile")
        Assert.Equal(1, Run(Output, "InternetActivate", "LN-1"))
        Assert.Equal("InternetActivate:-69:Error:Execution Error - License number not authorized.", Output)

        'A port with no proxy host: the stand-in refuses it as a bad parameter.
        Run(Output, "SaveProxyFile", "", "8080")
        ' A file holding only a port still reads back successfully. It is InternetActivate that
        ' rejects the empty host.
        Assert.Equal(0, Run(Output, "ReadProxyFile"))
        Assert.Equal(1, Run(Output, "InternetActivate", "LN-1"))
        Assert.Equal("InternetActivate:-2:Error:Execution Error - Bad parameter.", Output)

        'Credentials need library version 593, and the refusal is what is reported.
        Run(Output, "SaveProxyFile", "proxyhost", "8080", "user", "secret")
        ' Under version 592 the credentials step is refused. The line names
        ' EnterAuthenticationInformation rather than InternetActivate, so only its ending is
        ' compared.
        ProductActivationTests.WithLibraryVersion("592", Sub() Assert.Equal(1, Run(Output, "InternetActivate", "LN-1")))
        Assert.EndsWith("EnterAuthenticationInformation:0:Error:Execution Error - Function not allowed.", Output)
        ' Removes the proxy file again so that later tests start without one.
        Run(Output, "DeleteProxyFile")
    End Sub

    <Fact>
    Public Sub ReadLicenseFileFindsTheFolderThatTheInstallerRegistered()
        Dim Output As String = ""
        ' Registers the test output folder as the install path under the HKLM key that
        ' ReadLicenseFile looks up. The trailing separator is trimmed off, and this needs write
        ' access to HKLM.
        Dim Settings As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\LanviTia\CAcmd\1\Settings")
        Settings.SetValue("installpath", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c))

        Try
            Run(Output, "WriteLicenseFile", "LN-1234")
            Assert.Equal(0, Run(Output, "ReadLicenseFile"))
            Assert.Equal("ReadLicenseFile:0:SUCCESS:LN-1234", Output)
        Finally
            ' The value is removed even on failure, so that other tests do not find a registered
            ' install path.
            Settings.DeleteValue("installpath")
            Settings.Close()
        End Try
    End Sub

End Class
