'The proxy file, the license file and FILECHCK_VERSION are shared by every test.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProductActivationTests

    Private oActivation As New clsProductActivation
    ''' <summary>
    ''' The file that SaveProxyFile writes and ReadProxyFile reads, kept in the test output folder.
    ''' </summary>
    Private ProxyFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProxySettings.txt")

    ''' <summary>
    ''' Runs pAction with the stand-in library reporting pVersion as its version.
    ''' </summary>
    Friend Shared Sub WithLibraryVersion(ByVal pVersion As String, ByVal pAction As Action)
        ' The library reads this variable as its version. Setting it to Nothing in Finally removes
        ' the variable again for the tests that follow.
        Environment.SetEnvironmentVariable("FILECHCK_VERSION", pVersion)
        Try
            pAction()
        Finally
            Environment.SetEnvironmentVariable("FILECHCK_VERSION", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ProxySettingsComeBackFromTheProxyFileEncrypted()
        Dim ProxyPort As String = "", PortNumber As Integer, User As String = "", Password As String = ""

        ' The colon in the password checks that the credentials survive the round trip. The two
        ' DoesNotContain checks show that neither the user nor the password is stored as plain
        ' text.
        Assert.True(oActivation.SaveProxyFile("proxyhost", 8080, "user", "pa:ss"))
        Assert.True(oActivation.ReadProxyFile(ProxyPort, PortNumber, User, Password))

        Assert.Equal({"proxyhost", "8080", "user", "pa:ss"}, {ProxyPort, PortNumber.ToString, User, Password})
        Assert.DoesNotContain("user", File.ReadAllText(ProxyFile))
        Assert.DoesNotContain("pa:ss", File.ReadAllText(ProxyFile))
    End Sub

    <Fact>
    Public Sub ProxyFileWithAnInvalidCredentialsLineReadsBackFalseWithThePortFilled()
        Dim ProxyPort As String = "", PortNumber As Integer, User As String = "", Password As String = ""
        ' The first line gives the port and the host in "port-host" form. The second line is not
        ' valid Base64, so decoding fails after the port and host have already been filled in.
        File.WriteAllLines(ProxyFile, {"3128-proxyhost", "not base64!"})

        Assert.False(oActivation.ReadProxyFile(ProxyPort, PortNumber, User, Password))

        Assert.Equal({"proxyhost", "3128", "", ""}, {ProxyPort, PortNumber.ToString, User, Password})
    End Sub

    <Fact>
    Public Sub FormatErrorPadsTheSectionTo50AndTheCodeTo5()
        ' The section and the message are trimmed. The 13 characters of "GetComputerID" plus 37
        ' spaces make 50, and "-10" is padded to 5 characters.
        Assert.Equal("GetComputerID" & Space(37) & ":-10  :Error:x", oActivation.FormatError(" GetComputerID ", -10, "x "))
    End Sub

    <Fact>
    Public Sub RemoveDelimitersUndoesReformatString()
        ' Inserts the delimiter after every 4 characters. A short last group is kept as it is, so
        ' 10 characters give 4-4-2.
        Dim Formatted As String = oActivation.ReformatString("ABCDEFGHIJKL", 4, "-"c)

        Assert.Equal("ABCD-EFGH-IJKL", Formatted)
        Assert.Equal("ABCDEFGHIJKL", oActivation.RemoveDelimiters(Formatted))
        Assert.Equal("ABCD-EFGH-IJ", oActivation.ReformatString("ABCDEFGHIJ", 4, "-"c))
        Assert.Equal("ABCD-EFGH-IJKL-MN", oActivation.ReformatString("ABCDEFGHIJKLMN", 4, "-"c))
    End Sub

    <Fact>
    Public Sub ReturnVersionGivesTheIntegerAndTheDottedVersion()
        Assert.Equal(593, oActivation.nReturnVersion())
        Assert.Equal("5.9.3", oActivation.Version)
    End Sub

    <Fact>
    Public Sub AuditWithoutALicenseLeavesStatusNone()
        Assert.Equal(clsProductActivation.CPROT_PRODUCT_NOT_AUTHORIZED, oActivation.nAuditLicense(0))

        Assert.Equal("None", oActivation.LicenseStatus)
        Assert.Equal("No license.", oActivation.LicenseSummary)
    End Sub

    <Fact>
    Public Sub LibraryErrorCodesBecomeFormattedApplicationExceptions()
        ' A non-zero library code comes back as an ApplicationException whose message is already
        ' laid out by FormatError, with "Execution Error - " and the code's text.
        Dim Refused = Assert.Throws(Of ApplicationException)(Function() oActivation.nInstallLicense("ABCD-EFGH"))

        Assert.Equal(oActivation.FormatError("InstallLicense", -3, "Execution Error - " & oActivation.nErrorMessage(-3)), Refused.Message)
        Assert.Equal("Bad unlock code.", oActivation.nErrorMessage(clsProductActivation.CPROT_BAD_UNLOCK_CODE))
        'An unlisted code has no text, so the wrappers report the bare "Execution Error".
        Assert.Equal("", oActivation.nErrorMessage(-42))
    End Sub

    <Fact>
    Public Sub LibraryBelow593RefusesGetHostNameAndClearsTheHost()
        WithLibraryVersion("592", Sub()
                                      Dim Refused = Assert.Throws(Of ApplicationException)(Function() oActivation.nGetHostName())
                                      Assert.EndsWith(":Error:Execution Error - Function not allowed.", Refused.Message)
                                  End Sub)
        ' Checked outside the version block: the refusal left HostName empty.
        Assert.Equal("", oActivation.HostName)
    End Sub

    <Fact>
    Public Sub ViewUsesOverloadFollowsTheLibraryVersion()
        ' At the default version only the overload that takes an argument is allowed. At version
        ' 493 the allowed overload is the reverse.
        Assert.Throws(Of ApplicationException)(Function() oActivation.nViewUses())
        Assert.Equal(0, oActivation.nViewUses(1))

        WithLibraryVersion("493", Sub()
                                      Assert.Equal(0, oActivation.nViewUses())
                                      Assert.Throws(Of ApplicationException)(Function() oActivation.nViewUses(1))
                                  End Sub)
    End Sub

End Class
