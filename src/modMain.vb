''' <summary>
''' CAcmd's start. "CAcmd command [arguments]" runs one call of clsProductActivation and prints one
''' line in its FormatCLResult layout, or in its FormatError layout when the call fails. The exit
''' code is 0 on success and 1 otherwise.
''' </summary>
Public Module modMain

    Function Main(ByVal args() As String) As Integer
        Dim oActivation As New clsProductActivation
        Dim Command As String = ""
        Dim ReturnCode As Integer = 0
        Dim ReturnParameter As String = ""
        Dim ReturnMessage As String = ""
        'Set only by the commands whose result is a Boolean.
        Dim Success As Boolean? = Nothing
        Dim Number As Integer = 0
        Dim ProxyPort As String = ""
        Dim ProxyUsername As String = ""
        Dim ProxyPassword As String = ""

        Try
            'A missing command or argument raises an IndexOutOfRangeException.
            Command = args(0)
            Select Case Command
                Case "AuditLicense"
                    ReturnCode = oActivation.nAuditLicense(Number)
                    ReturnParameter = oActivation.LicenseStatus
                    ReturnMessage = oActivation.LicenseSummary
                    If oActivation.PeriodType <> "" Then
                        ReturnMessage = ReturnMessage & " " & oActivation.PeriodType & " " & oActivation.LicensePeriod
                        'The uses-limited states, and a period without an end date, leave the expiry date unset.
                        If oActivation.ExpiryDate <> Nothing Then
                            ReturnMessage = ReturnMessage & " " & oActivation.ExpiryDate.ToShortDateString
                        End If
                    End If
                Case "ReturnVersion"
                    ReturnCode = oActivation.nReturnVersion()
                    ReturnParameter = oActivation.Version
                Case "GetComputerID"
                    ReturnCode = oActivation.nGetComputerID(ReturnParameter)
                Case "DisplayInstallationID"
                    ReturnCode = oActivation.nDisplayInstallationID(ReturnParameter)
                Case "GetHostName"
                    ReturnCode = oActivation.nGetHostName()
                    ReturnParameter = oActivation.HostName
                    ReturnMessage = oActivation.ActivateURL
                Case "GetActivationMethod"
                    ReturnCode = oActivation.nGetActivationMethod()
                    ReturnParameter = ReturnCode.ToString
                Case "UsesLicenseCertificate"
                    ReturnCode = oActivation.nUsesLicenseCertificate()
                    ReturnParameter = ReturnCode.ToString
                Case "ViewExpirationDate"
                    Dim Month, Day, Year As Integer
                    ReturnCode = oActivation.nViewExpirationDate(Month, Day, Year)
                    ReturnParameter = Month & "/" & Day & "/" & Year
                Case "ViewUses"
                    If args.Length > 1 Then
                        ReturnCode = oActivation.nViewUses(CInt(args(1)))
                    Else
                        ReturnCode = oActivation.nViewUses()
                    End If
                    ReturnParameter = ReturnCode.ToString
                Case "InstallLicense"
                    ReturnCode = oActivation.nInstallLicense(args(1))
                Case "InternetActivate", "ReturnLicense"
                    'Each run is a new process, so the proxy settings come from the proxy file.
                    oActivation.ReadProxyFile(oActivation.ProxyPort, oActivation.PortNumber _
                                              , oActivation.ProxyUsername, oActivation.ProxyPassword)
                    If Command = "InternetActivate" Then
                        ReturnCode = oActivation.nInternetActivate(args(1))
                    Else
                        ReturnCode = oActivation.nReturnLicense(args(1))
                    End If
                Case "RemoveLicense"
                    ReturnCode = oActivation.nRemoveLicense(ReturnParameter)
                Case "ExportLicense"
                    ReturnCode = oActivation.nExportLicense(args(1), ReturnParameter)
                Case "EnterAuthenticationInformation"
                    ReturnCode = oActivation.nEnterAuthenticationInformation(args(1), args(2))
                Case "SaveProxyFile"
                    'The user and the password may be left out.
                    Success = oActivation.SaveProxyFile(args(1), CInt(args(2)) _
                                                        , If(args.Length > 3, args(3), ""), If(args.Length > 4, args(4), ""))
                Case "ReadProxyFile"
                    'The password read is never shown.
                    Success = oActivation.ReadProxyFile(ProxyPort, Number, ProxyUsername, ProxyPassword)
                    ReturnMessage = Number & " " & ProxyPort & " " & ProxyUsername
                Case "DeleteProxyFile"
                    Success = oActivation.DeleteProxyFile()
                Case "DeleteLicenseFile"
                    Success = oActivation.DeleteLicenseFile()
                Case "WriteLicenseFile"
                    Success = oActivation.WriteLicenseFile(args(1))
                Case "ReadLicenseFile"
                    Success = oActivation.ReadLicenseFile(ReturnMessage)
                    'An empty license file reads back as Nothing.
                    ReturnMessage = If(ReturnMessage, "")
                Case Else
                    'An unknown command is reported as a missing one.
                    Throw New IndexOutOfRangeException
            End Select

            If Success.HasValue Then
                ReturnParameter = If(Success.Value, clsProductActivation.CPROT_RETURN_TRUE, clsProductActivation.CPROT_RETURN_FALSE)
            End If
            Console.WriteLine(oActivation.FormatCLResult(Command, ReturnCode, ReturnParameter, ReturnMessage))
            Return If(Success.GetValueOrDefault(True), 0, 1)

        Catch pError As ApplicationException
            'The wrappers have laid the message out with FormatError already.
            Console.WriteLine(pError.Message)
        Catch pError As IndexOutOfRangeException
            Console.WriteLine(oActivation.FormatError(Command, clsProductActivation.CPROT_MISSING_PARM _
                        , oActivation.nErrorMessage(clsProductActivation.CPROT_MISSING_PARM)))
        Catch pError As Exception
            Console.WriteLine(oActivation.FormatError(Command, 0, "Execution Error - " & pError.Message))
        End Try
        Return 1

    End Function

End Module
