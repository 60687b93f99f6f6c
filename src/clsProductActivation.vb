' Wraps the native activation library filechck.dll: it declares the library's entry points, calls
' them through n-prefixed wrapper methods, and keeps the latest results in private fields that
' read-only properties expose. Most wrappers take the same path: call the library, turn a missing
' DLL or a call failure into an ApplicationException, then turn a failing return code into an
' ApplicationException whose text FormatError builds from a nErrorMessage lookup. Several wrappers
' call nReturnVersion first and refuse to run when the library reports a version below 593, so the
' library version decides which calls are allowed. nAuditLicense fills the status, summary, period
' type, period and expiry fields from the library's license state. The remaining helpers format
' output lines, regroup or strip codes, and save and load a proxy settings file with encrypted
' credentials and a one-line license file.
Option Explicit On 
Imports System.IO
Imports System.Text
Imports Microsoft.Win32


Imports CAcmd.Encryption

Public Class clsProductActivation

#Region "Public Constants"
    'Public constants
    Public Const CPROT_OK As Short = 0
    ''' <summary>
    ''' Library return codes: 0 is success and the negative values are errors that nErrorMessage
    ''' maps one by one to settings text. The numbering has gaps, for example from -42 to -52 and
    ''' from -90 to -97; a code that falls in a gap has no constant, so nErrorMessage returns an
    ''' empty string for it and callers fall back to a plain "Execution Error" message.
    ''' </summary>
    Public Const CPROT_PRODUCT_AUTHORIZED As Short = 10000
    Public Const CPROT_MISSING_PARM As Short = -1
    Public Const CPROT_BAD_PARM As Short = -2
    Public Const CPROT_BAD_UNLOCK_CODE As Short = -3
    Public Const CPROT_PRODUCT_NOT_AUTHORIZED As Short = -4
    Public Const CPROT_DEMO_EXPIRED As Short = -5
    Public Const CPROT_EVAL_USES_EXPIRED As Short = -6
    Public Const CPROT_LEASE_EXPIRED As Short = -7
    Public Const CPROT_USES_EXHAUSED As Short = -8
    Public Const CPROT_OPEN_DRIVE_FAILURE As Short = -9
    Public Const CPROT_CANNOT_FIND_HARD_DRIVE As Short = -10
    Public Const CPROT_SERVICE_INSTALL_FAILED As Short = -11
    Public Const CPROT_SERVICE_FAILURE As Short = -12
    Public Const CPROT_HARDDRIVE_READ_FAILURE As Short = -13
    Public Const CPROT_HARDDRIVE_WRITE_FAILURE As Short = -14
    Public Const CPROT_NO_ROOM_FOR_ENTRY As Short = -15
    Public Const CPROT_FIND_ENTRY_FAILURE As Short = -16
    Public Const CPROT_INTERNET_DLL_NOT_PRESENT As Short = -17
    Public Const CPROT_CANNOT_LOAD_INTERNET_DLL As Short = -18
    Public Const CPROT_ERROR_GETTING_UNLOCKING_CODE As Short = -19
    Public Const CPROT_INVALID_LICENSE_NUMBER As Short = -20
    Public Const CPROT_INVALID_INSTALLATION_ID As Short = -21
    Public Const CPROT_WRONG_LICENSE_NUMBER As Short = -22
    Public Const CPROT_LICENSE_NUMBER_ALREADY_USED As Short = -23
    Public Const CPROT_CANNOT_ACCESS_WEB_SITE As Short = -24
    Public Const CPROT_CONCURRENT_USERS_EXCEEDED As Short = -25
    Public Const CPROT_UNABLE_TO_READ_FROM_MEDIA As Short = -26
    Public Const CPROT_UNABLE_TO_WRITE_TO_MEDIA As Short = -27
    Public Const CPROT_INVALID_MEDIA_DATA As Short = -28
    Public Const CPROT_LICENSE_ALREADY_INSTALLED As Short = -29
    Public Const CPROT_UNKNOWN_ERROR As Short = -30
    Public Const CPROT_INAPPROPRIATE_FUNCTION_CALL As Short = -31
    Public Const CPROT_LICENSE_ALREADY_RETURNED As Short = -32
    Public Const CPROT_DLL_NOT_CUSTOMIZED As Short = -33
    Public Const CPROT_UNDEFINED_LICENSE_CONDITION As Short = -34
    Public Const CPROT_SUBTRACTION_AMOUNT_GREATER_THAN_USES As Short = -35
    Public Const CPROT_USER_IS_CHANGING_DATE As Short = -36
    Public Const CPROT_NO_DRIVE_PRESENT As Short = -37
    Public Const CPROT_NOT_INITIALIZED As Short = -38
    Public Const CPROT_DLLNT_MISSING As Short = -39
    Public Const CPROT_DLL9X_MISSING As Short = -40
    Public Const CPROT_USBDLL9X_MISSING As Short = -41
    Public Const CPROT_ASTDLL_MISSING As Short = -53
    Public Const CPROT_ASTDLL_VERSION_NOT_CURRENT As Short = -54
    Public Const CPROT_WRITE_DOES_NOT_VERIFY As Short = -55
    Public Const CPROT_UNABLE_VERIFY_WRITE As Short = -56
    Public Const CPROT_FUNCTION_NOT_ALLOWED As Short = -59
    Public Const CPROT_SERVICE_MISSING As Short = -63
    Public Const CPROT_ERROR_GETTING_DISK_SPECIFICATIONS As Short = -64
    Public Const CPROT_SERVICE_VERSION_NOT_CURRENT As Short = -65
    Public Const CPROT_CANNOT_CONNECT_TO_INTERNET As Short = -68
    Public Const CPROT_LICENSE_NUMBER_NOT_AUTHORIZED As Short = -69
    Public Const CPROT_ERROR_GETTING_REMOVAL_CODE As Short = -70
    Public Const CPROT_VMWARE_ENVIRONMENT As Short = -71
    Public Const CPROT_VPC_ENVIRONMENT As Short = -72
    Public Const CPROT_CUSTOMER_REGISTRATION_REQUIRED As Short = -73
    Public Const CPROT_PROBLEM_WITH_INTERNET_CONNECTION As Short = -74
    Public Const CPROT_CANNOT_CONNECT_TO_WEB_SITE As Short = -75
    Public Const CPROT_SOCKET_ERROR_1 As Short = -76
    Public Const CPROT_SOCKET_ERROR_2 As Short = -77
    Public Const CPROT_CANNOT_SEND_DATA As Short = -78
    Public Const CPROT_CANNOT_RECEIVE_DATA As Short = -79
    Public Const CPROT_LICENSE_READ_FAILURE As Short = -80
    Public Const CPROT_LICENSE_WRITE_FAILURE As Short = -81
    Public Const CPROT_MEDIA_INITIALIZED_ON_DRIVE_A As Short = -82
    Public Const CPROT_NO_INTERNAL_HARD_DRIVES_FOUND As Short = -83
    Public Const CPROT_WRONG_COMPUTER As Short = -84
    Public Const CPROT_DLLNT_VERSION_NOT_CURRENT As Short = -85
    Public Const CPROT_TABLE_ERROR As Short = -86
    Public Const CPROT_WIN98_OR_ME As Short = -87
    Public Const CPROT_DEMO_TIME_EXPIRED As Short = -88
    Public Const CPROT_USER_CHANGING_TIME As Short = -89
    Public Const CPROT_RETURNED_DATA_ERROR As Short = -98
    Public Const CPROT_COMPUTER_IS_BACKDATED As Short = -99
    Public Const CPROT_INTERNET_CONNECTION_REQUIRED As Short = -100
    Public Const CPROT_LICENSE_ACTIVATED_ON_DIFFERENT_COMPUTER As Short = -101
    Public Const CPROT_UNLOCK_KEY_NOT_ALLOWED As Short = -102
    Public Const CPROT_MOVE_LICENSE_NOT_ALLOWED As Short = -103
    Public Const CPROT_DRIVE_DOES_NOT_READ_RELIABLY As Short = -107
    Public Const CPROT_INSUFFICIENT_PERMISSIONS As Short = -108
    Public Const CPROT_RAM_FAILURE As Short = -109
    Public Const CPROT_REGISTER_TRIAL_ERROR As Short = -110
    Public Const CPROT_TM_ERROR As Short = -111
    Public Const CPROT_CHECK_REGISTRATION_ERROR As Short = -112
    Public Const CPROT_TRANSMISSION_ERROR As Short = -113
    Public Const CPROT_LICENSE_TABLE_ALTERED1 As Short = -114
    Public Const CPROT_LICENSE_TABLE_ALTERED2 As Short = -115
    Public Const CPROT_LICENSE_TABLE_ALTERED3 As Short = -116
    Public Const CPROT_LICENSE_MUST_BE_REACTIVATED As Short = -117

    ''' <summary>
    ''' License-state values that AuditLicense writes into its ByRef argument, a separate domain
    ''' from the return codes above. 0 here means never authorized, while 0 as a return code means
    ''' OK, so the two sets must not be compared with each other.
    ''' </summary>
    Public Const CPROT_NEVER_AUTHORIZED As Short = 0
    Public Const CPROT_NOT_AUTHORIZED As Short = 1
    Public Const CPROT_UNLIMITED_USAGE As Short = 2
    Public Const CPROT_LEASE_PERIOD_LIMITED As Short = 3
    Public Const CPROT_AUTHORIZED_USES_LIMITED As Short = 4
    Public Const CPROT_DEMO_DAYS_LIMITED As Short = 5
    Public Const CPROT_DEMO_USES_LIMITED As Short = 6
    Public Const CPROT_DEMO_USES_DAYS_LIMITED As Short = 7
    Public Const CPROT_LIMITED_NETWORK_LICENSES As Short = 8
    Public Const CPROT_DEMO_DAYS_EXPIRED As Short = 9
    Public Const CPROT_DEMO_USES_EXPIRED As Short = 10
    Public Const CPROT_LEASE_PERIOD_EXPIRED As Short = 11
    Public Const CPROT_AUTHORIZED_USES_EXPIRED As Short = 12
    Public Const CPROT_LEASE_USES_LIMITED As Short = 13
    Public Const CPROT_LEASE_OR_USES_RETURNED_TO_SERVER As Short = 14
    Public Const CPROT_DEMO_MINUTES_LIMITED As Short = 15
    Public Const CPROT_DEMO_MINUTES_IN_USE As Short = 16
    Public Const CPROT_DEMO_MINUTES_EXPIRED As Short = 17
    Public Const CPROT_LICENSE_REMOVED As Short = 20

    Public Const CPROT_RETURN_TRUE As String = "SUCCESS"
    Public Const CPROT_RETURN_FALSE As String = "FAIL"

#End Region

#Region "Public Functions"
    'Public functions
    'VB.Net doesn't allow parameters to be passed by a pointer within a structure,
    '  so the parameters are passed separately.
    Declare Function DisplayInstallationID Lib "filechck.dll" Alias "DisplayInstallationID" (ByVal parmInstallationID As StringBuilder) As Integer

    ''' <summary>
    ''' Each Declare binds to an export of filechck.dll, which is located when one of its functions
    ''' is first called; a missing file surfaces as DllNotFoundException at that call, and every
    ''' wrapper catches it. A StringBuilder parameter is passed as a writable character buffer, so
    ''' the wrappers size it before the call; a plain String parameter is input only. With no
    ''' charset modifier, Declare marshals strings as ANSI.
    ''' </summary>
    Declare Function EnterAuthenticationInformation Lib "filechck.dll" Alias "EnterAuthenticationInformation" (ByVal parmProxyUsername As StringBuilder, ByVal parmProxyPassword As StringBuilder) As Integer

    ''' <summary>
    ''' parmLicenseNumber is sent in and parmReturnCode is a buffer the library fills;
    ''' nExportLicense gives it a capacity of 250 characters and hands the text back to its caller.
    ''' </summary>
    Declare Function ExportLicense Lib "filechck.dll" Alias "ExportLicense" (ByVal parmLicenseNumber As String, ByVal parmReturnCode As StringBuilder) As Integer

    ''' <summary>
    ''' The result comes back as the return value itself; nGetActivationMethod treats only negative
    ''' values as errors and passes zero or positive values through.
    ''' </summary>
    Declare Function GetActivationMethod Lib "filechck.dll" Alias "GetActivationMethod" () As Integer

    Declare Function GetComputerID Lib "filechck.dll" Alias "GetComputerID" (ByVal parmComputerID As StringBuilder) As Integer

    Declare Function GetHostName Lib "filechck.dll" Alias "GetHostName" (ByVal parmHostName As StringBuilder) As Integer

    ''' <summary>
    ''' The unlock code is input only; success is signalled by a return of 0.
    ''' </summary>
    Declare Function InstallLicense Lib "filechck.dll" Alias "InstallLicense" (ByVal parmUnlockCode As String) As Integer

    'VB.Net doesn't allow parameters to be passed by a pointer within a structure,
    '  so the parameters are passed separately.
    Declare Function InternetActivate Lib "filechck.dll" Alias "InternetActivate" (ByVal parmLicenseCode As String, ByVal parmProxyPort As StringBuilder, ByVal parmPortNumber As Integer) As Integer

    ''' <summary>
    ''' The removal code comes back in the buffer; nRemoveLicense sizes it at 20 characters.
    ''' </summary>
    Declare Function RemoveLicense Lib "filechck.dll" Alias "RemoveLicense" (ByVal parmRemovalCode As StringBuilder) As Integer

    'VB.Net doesn't allow parameters to be passed by a pointer within a structure,
    '  so the parameters are passed separately.
    Declare Function ReturnLicense Lib "filechck.dll" Alias "ReturnLicense" (ByVal parmLicenseCode As String, ByVal parmProxyPort As StringBuilder, ByVal parmPortNumber As Integer) As Integer

    ''' <summary>
    ''' The version comes back as an integer whose decimal digits nReturnVersion reads one by one,
    ''' for example 593.
    ''' </summary>
    Declare Function ReturnVersion Lib "filechck.dll" Alias "ReturnVersion" () As Integer

    Declare Function UsesLicenseCertificate Lib "filechck.dll" Alias "UsesLicenseCertificate" () As Integer

    ''' <summary>
    ''' The three ByRef integers are passed as pointers that the library writes the expiry month,
    ''' day and year into; zeros mean no date was set.
    ''' </summary>
    Declare Function ViewExpirationDate Lib "filechck.dll" Alias "ViewExpirationDate" (ByRef parmMonth As Integer, ByRef parmDay As Integer, ByRef parmYear As Integer) As Integer

    ''' <summary>
    ''' The same export is declared twice; VB picks the overload by argument count. nViewUses() uses
    ''' the form without arguments and nViewUses(Integer) the ByRef form, each only for the matching
    ''' major library version.
    ''' </summary>
    Declare Function ViewUses Lib "filechck.dll" Alias "ViewUses" () As Integer
    Declare Function ViewUses Lib "filechck.dll" Alias "ViewUses" (ByRef parmUsesNum As Integer) As Integer

    ''' <summary>
    ''' parmValue receives one of the license-state constants, CPROT_NEVER_AUTHORIZED through
    ''' CPROT_LICENSE_REMOVED, while the return value is a library return code.
    ''' </summary>
    Declare Function AuditLicense Lib "filechck.dll" Alias "AuditLicense" (ByRef parmValue As Integer) As Integer

#End Region

#Region "Public Constants and Variables"

    'Private variables
    Private mConstantX As Integer = 0
    ''' <summary>
    ''' mConstantX, mConstantY and mConstantZ are stored and returned only through the Constant_X,
    ''' Constant_Y and Constant_Z properties; no method in this class reads them.
    ''' </summary>
    Private mConstantY As Integer = 0
    Private mConstantZ As Integer = 0

    Private mCustomerID As Integer = 0
    Private mProductID As Integer = 0

    ''' <summary>
    ''' One of "None", "Activated", "Evaluation-Ok", "Evaluation-Expired", "Deactivated" or
    ''' "Indeterminate". Only nAuditLicense changes it, so it reads "None" until the first audit.
    ''' </summary>
    Private mLicenseStatus As String = "None"
    ''' <summary>
    ''' Human-readable summary taken from the CA_Status_ settings; nAuditLicense clears it at the
    ''' start of every audit before choosing a new one.
    ''' </summary>
    Private mLicenseSummary As String = ""
    ''' <summary>
    ''' Holds days remaining when mPeriodType is "Lease", "Trial" or "Demo", and the uses count when
    ''' it is "Uses". nAuditLicense sets it only for states that have a period or a use count and
    ''' never resets it otherwise.
    ''' </summary>
    Private mLicensePeriod As Integer = 0
    ''' <summary>
    ''' "Lease", "Trial", "Demo" or "Uses", chosen by nAuditLicense from the license state;
    ''' nAuditLicense does not clear it, so a state without a period keeps the type from an earlier
    ''' audit.
    ''' </summary>
    Private mPeriodType As String = ""

    ''' <summary>
    ''' Set through the LicenseNumber property and again by nReturnLicense after the library accepts
    ''' the returned license.
    ''' </summary>
    Private mLicenseNumber As String
    ''' <summary>
    ''' Filled by nInternetActivate from nGetComputerID before it contacts the activation service.
    ''' </summary>
    Private mComputerID As String
    ''' <summary>
    ''' Exposed by InstallationID; nDisplayInstallationID hands its result back through its ByRef
    ''' argument and does not store it here.
    ''' </summary>
    Private mInstallationID As String
    ''' <summary>
    ''' Set by nReturnVersion to a dotted form such as "5.9.3".
    ''' </summary>
    Private mVersion As String
    ''' <summary>
    ''' Greater than zero means the proxy path is taken in nInternetActivate and nReturnLicense; 0
    ''' means a direct connection with a null proxy buffer.
    ''' </summary>
    Private mPortNumber As Integer = 0
    ''' <summary>
    ''' Copied into a 100-character buffer for InternetActivate and ReturnLicense; ReadProxyFile
    ''' fills the matching value from the text after the first hyphen of the proxy file's first
    ''' line.
    ''' </summary>
    Private mProxyPort As String = ""
    Private mProxyUsername As String = ""
    Private mProxyPassword As String = ""

    ''' <summary>
    ''' Written by nViewExpirationDate and nAuditLicense only when year, month and day are all
    ''' positive; otherwise it keeps its previous value, which starts as the default Date.
    ''' </summary>
    Private mExpiryDate As Date
    ''' <summary>
    ''' Exposed through the Uses property.
    ''' </summary>
    Private mUses As Integer

    Private mHostName As String = "www.internetactivation.com"

    'File names
    Private Const PROXYFILE As String = "ProxySettings.txt"
    ''' <summary>
    ''' Both file names are joined to mApplicationPath for writing and deleting; ReadLicenseFile
    ''' instead looks up its folder in the registry.
    ''' </summary>
    Private Const LICENSEFILE As String = "License.txt"
    'The folder that CAcmd.exe runs from, where both files live.
    Private mApplicationPath As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)

#End Region

#Region "Exposed Properties"

    ''' <summary>
    ''' Built on every read, so it follows any change nGetHostName makes to mHostName.
    ''' </summary>
    Public ReadOnly Property ActivateURL() As String
        Get
            ActivateURL = "http://" & mHostName
        End Get
    End Property

    Public ReadOnly Property ComputerID() As String
        Get
            ComputerID = mComputerID
        End Get
    End Property

    Public Property Constant_X() As Integer
        Get
            Constant_X = mConstantX
        End Get
        Set(ByVal Value As Integer)
            mConstantX = Value
        End Set
    End Property

    Public Property Constant_Y() As Integer
        Get
            Constant_Y = mConstantY
        End Get
        Set(ByVal Value As Integer)
            mConstantY = Value
        End Set
    End Property

    Public Property Constant_Z() As Integer
        Get
            Constant_Z = mConstantZ
        End Get
        Set(ByVal Value As Integer)
            mConstantZ = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned only; no wrapper passes it to the library.
    ''' </summary>
    Public Property CustomerID() As Integer
        Get
            CustomerID = mCustomerID
        End Get
        Set(ByVal Value As Integer)
            mCustomerID = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed server path appended to the current host; it follows mHostName like the other URL
    ''' properties.
    ''' </summary>
    Public ReadOnly Property DeactivateURL() As String
        Get
            DeactivateURL = "http://" & mHostName & "/ECOSYSTEM/ActivationServer/tiactivate/deactivate.aspx"
        End Get
    End Property

    Public ReadOnly Property ExpiryDate() As Date
        Get
            ExpiryDate = mExpiryDate
        End Get
    End Property

    Public ReadOnly Property HostName() As String
        Get
            HostName = mHostName
        End Get
    End Property

    Public ReadOnly Property InstallationID() As String
        Get
            InstallationID = mInstallationID
        End Get
    End Property

    Public ReadOnly Property LicensePeriod() As Integer
        Get
            LicensePeriod = mLicensePeriod
        End Get
    End Property

    ''' <summary>
    ''' Read and write; nReturnLicense also overwrites it with the key it returned successfully.
    ''' </summary>
    Public Property LicenseNumber() As String
        Get
            LicenseNumber = mLicenseNumber
        End Get
        Set(ByVal Value As String)
            mLicenseNumber = Value
        End Set
    End Property

    Public ReadOnly Property LicenseStatus() As String
        Get
            LicenseStatus = mLicenseStatus
        End Get
    End Property

    Public ReadOnly Property LicenseSummary() As String
        Get
            LicenseSummary = mLicenseSummary
        End Get
    End Property

    Public ReadOnly Property PeriodType() As String
        Get
            PeriodType = mPeriodType
        End Get
    End Property

    ''' <summary>
    ''' Zero selects a direct connection and any positive value selects the proxy path with that
    ''' port, as the SaveProxyFile parameter notes describe.
    ''' </summary>
    Public Property PortNumber() As Integer
        Get
            PortNumber = mPortNumber
        End Get
        Set(ByVal Value As Integer)
            mPortNumber = Value
        End Set
    End Property

    Public Property ProductID() As Integer
        Get
            ProductID = mProductID
        End Get
        Set(ByVal Value As Integer)
            mProductID = Value
        End Set
    End Property

    Public Property ProxyPort() As String
        Get
            ProxyPort = mProxyPort
        End Get
        Set(ByVal Value As String)
            mProxyPort = Value
        End Set
    End Property

    Public Property ProxyUsername() As String
        Get
            ProxyUsername = mProxyUsername
        End Get
        Set(ByVal Value As String)
            mProxyUsername = Value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            ProxyPassword = mProxyPassword
        End Get
        Set(ByVal Value As String)
            mProxyPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Same host rule as the other URLs, with the registration-check page path appended.
    ''' </summary>
    Public ReadOnly Property RegisterURL() As String
        Get
            RegisterURL = "http://" & mHostName & "/ECOSYSTEM/activationserver/tiactivate/checkreg.aspx"
        End Get
    End Property

    Public ReadOnly Property Uses() As Integer
        Get
            Uses = mUses
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Version = mVersion
        End Get
    End Property

    ''' <summary>
    ''' Same host rule, pointing at the web-service endpoint under the fixed ECOSYSTEM path.
    ''' </summary>
    Public ReadOnly Property WebServiceURL() As String
        Get
            WebServiceURL = "http://" & mHostName & "/ECOSYSTEM/ControlActivation.asmx"
        End Get
    End Property

#End Region

#Region "Public Events"
    'Declare public events:
    Public Event FlagError(ByVal ErrMessage As String)
#End Region

#Region "Function nAuditLicense"

    ''' <summary>
    ''' Asks the library for the license state, maps that state to mLicenseStatus and
    ''' mLicenseSummary, then, for period or use-limited states, fills mPeriodType, mLicensePeriod
    ''' and mExpiryDate. It throws ApplicationException when the DLL cannot be called or when the
    ''' return code is negative, except for CPROT_PRODUCT_NOT_AUTHORIZED and CPROT_WRONG_COMPUTER.
    ''' It returns the library code, with CPROT_WRONG_COMPUTER reported as
    ''' CPROT_PRODUCT_NOT_AUTHORIZED.
    ''' </summary>
    Public Function nAuditLicense(ByRef parmValue As Integer) As Integer
        'parmValue is set to the license state; it is tested against the
        '  CPROT_NEVER_AUTHORIZED ... CPROT_LICENSE_REMOVED constants.
        'The function returns the code returned by the library.

        Dim DayOfIssue As Integer
        Dim MonthOfIssue As Integer
        Dim YearOfExpiration As Integer
        Dim IssueDate As Date
        Dim NumberOfDays As Long
        Dim ReturnCode As Integer
        Dim ErrorMessage As String = ""

        ' Preset so the checks below start from success if the call does not assign a value.
        ReturnCode = 0
        ' If the call raises, the Catch builds a message and the Finally throws a new
        ' ApplicationException in its place; when no exception occurs, ErrorMessage is still empty
        ' and the Finally does nothing.
        Try
            ReturnCode = AuditLicense(parmValue)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("AuditLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("AuditLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        ' A license tied to another computer is reported as not authorized, so it goes through the
        ' state mapping below instead of throwing.
        If ReturnCode = CPROT_WRONG_COMPUTER Then
            ReturnCode = CPROT_PRODUCT_NOT_AUTHORIZED
        End If

        ' Cleared first so that no summary from an earlier audit survives into this one.
        mLicenseSummary = ""

        'Derive the LicenseStatus string.
        If ReturnCode >= CPROT_OK Or ReturnCode = CPROT_PRODUCT_NOT_AUTHORIZED Then
            Select Case parmValue
                Case CPROT_NEVER_AUTHORIZED, CPROT_NOT_AUTHORIZED
                    mLicenseSummary = My.Settings.CA_Status_No_License
                    mLicenseStatus = "None"

                Case CPROT_UNLIMITED_USAGE
                    mLicenseSummary = My.Settings.CA_Status_Unlimited_License
                    mLicenseStatus = "Activated"

                Case CPROT_LEASE_PERIOD_LIMITED
                    mLicenseSummary = My.Settings.CA_Status_Product_Leased
                    mLicenseStatus = "Activated"

                Case CPROT_AUTHORIZED_USES_LIMITED
                    mLicenseSummary = My.Settings.CA_Status_Product_Limited_Uses
                    mLicenseStatus = "Activated"

                Case CPROT_DEMO_DAYS_LIMITED, CPROT_DEMO_USES_LIMITED, _
                         CPROT_DEMO_USES_DAYS_LIMITED
                    mLicenseSummary = My.Settings.CA_Status_Evaluation_Mode
                    mLicenseStatus = "Evaluation-Ok"

                Case CPROT_LIMITED_NETWORK_LICENSES
                    mLicenseSummary = My.Settings.CA_Status_Server_License
                    mLicenseStatus = "Activated"

                Case CPROT_DEMO_DAYS_EXPIRED, CPROT_DEMO_USES_EXPIRED
                    mLicenseSummary = My.Settings.CA_Status_Evaluation_Expired
                    mLicenseStatus = "Evaluation-Expired"

                Case CPROT_LEASE_PERIOD_EXPIRED
                    mLicenseSummary = My.Settings.CA_Status_Lease_Expired
                    mLicenseStatus = "Evaluation-Expired"

                Case CPROT_AUTHORIZED_USES_EXPIRED
                    mLicenseSummary = My.Settings.CA_Status_Licensed_No_Uses_Left
                    mLicenseStatus = "Evaluation-Expired"

                Case CPROT_LEASE_USES_LIMITED
                    mLicenseSummary = My.Settings.CA_Status_Leased_Limited_Uses
                    mLicenseStatus = "Activated"

                Case CPROT_LEASE_OR_USES_RETURNED_TO_SERVER
                    mLicenseSummary = My.Settings.CA_Status_License_Returned
                    mLicenseStatus = "Deactivated"

                Case CPROT_DEMO_MINUTES_LIMITED, CPROT_DEMO_MINUTES_IN_USE
                    mLicenseSummary = My.Settings.CA_Status_Evaluation_Mode
                    mLicenseStatus = "Evaluation-Ok"

                Case CPROT_DEMO_MINUTES_EXPIRED
                    mLicenseSummary = My.Settings.CA_Status_Evaluation_Minutes
                    mLicenseStatus = "Evaluation-Expired"

                Case CPROT_LICENSE_REMOVED
                    mLicenseSummary = My.Settings.CA_Status_License_Removed
                    mLicenseStatus = "Deactivated"

                ' Any state value with no case of its own, such as 18 or 19 or a value outside 0
                ' to 20, is reported as indeterminate rather than rejected.
                Case Else
                    mLicenseSummary = My.Settings.CA_Status_Indeterminate
                    mLicenseStatus = "Indeterminate"
            End Select
        Else
            'Set the error condition equal to the more generic error.
            If ReturnCode = CPROT_WRONG_COMPUTER Then
                ReturnCode = CPROT_MISSING_PARM
            End If
            ' In this branch the code is negative and not -4, so an ApplicationException is always
            ' thrown; its text carries the lookup message when nErrorMessage knows the code, and
            ' plain "Execution Error" when it does not.
            If ReturnCode <> CPROT_OK Then
                Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
                ErrorMessage = nErrorMessage(ReturnCode)
                If ErrorLookupMessage = "" Then
                    ErrorMessage = FormatError("AuditLicense" _
                                , ReturnCode, "Execution Error")
                Else
                    ErrorMessage = FormatError("AuditLicense" _
                                , ReturnCode, "Execution Error - " & ErrorLookupMessage)
                End If
            End If
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End If

        'Derive the LicensePeriod number, if relevant.
        If parmValue = CPROT_LEASE_PERIOD_LIMITED Or parmValue = CPROT_DEMO_DAYS_LIMITED _
            Or parmValue = CPROT_DEMO_USES_DAYS_LIMITED _
                Or parmValue = CPROT_LEASE_USES_LIMITED Then
            Select Case parmValue
                Case CPROT_LEASE_PERIOD_LIMITED
                    mPeriodType = "Lease"
                Case CPROT_DEMO_DAYS_LIMITED
                    mPeriodType = "Trial"
                Case CPROT_DEMO_USES_DAYS_LIMITED
                    mPeriodType = "Demo"
                Case CPROT_LEASE_USES_LIMITED
                    mPeriodType = "Lease"
            End Select
            'In the case of 'NumberOfDays' get the expiration date and then calculate
            '  the days.
            Dim ExpirationReturnCode As Integer = nViewExpirationDate(MonthOfIssue, DayOfIssue, YearOfExpiration)
            ' A zero in any component means no expiry date was set, so the period and expiry
            ' fields keep their earlier values.
            If YearOfExpiration > 0 AndAlso MonthOfIssue > 0 AndAlso DayOfIssue > 0 Then
                IssueDate = New Date(YearOfExpiration, MonthOfIssue, DayOfIssue)
                ' Days are counted from tomorrow, so the current day is not counted. Example: an
                ' expiry ten days after today gives DateDiff from tomorrow, one day after today,
                ' to the expiry, which is 9. An expiry of today gives -1.
                Dim TomorrowDate As Date = DateAdd(DateInterval.Day, 1, Today)
                NumberOfDays = DateDiff(DateInterval.Day, TomorrowDate, IssueDate)
                ' This overrides the status chosen above, so a lease state with a valid date also
                ' ends as "Evaluation-Ok" rather than "Activated".
                mLicenseStatus = "Evaluation-Ok"
                mLicensePeriod = CInt(NumberOfDays)
                mExpiryDate = IssueDate
            End If
        End If

        'Derive the number of uses, if relevant.
        If parmValue = CPROT_DEMO_USES_LIMITED _
            Or parmValue = CPROT_AUTHORIZED_USES_LIMITED Then

            ' Sets the period type to "Uses" and, like the day block, overrides the status, so
            ' CPROT_AUTHORIZED_USES_LIMITED also ends as "Evaluation-Ok".
            mPeriodType = "Uses"
            mLicenseStatus = "Evaluation-Ok"
            Dim myVersion As Integer = 0
            ' If nReturnVersion throws, myVersion stays 0, its first character is "0", neither
            ' case below matches, and mLicensePeriod keeps its previous value.
            Try
                myVersion = nReturnVersion()
            Catch pError As Exception
                ErrorMessage = FormatError("AuditLicense" _
                            , 0, "Execution Error - " & (pError.Message))
            End Try
            ' Only the major digit chooses the overload. Example: version 593 gives "5" and calls
            ' nViewUses(1); a 4xx version gives "4" and calls nViewUses(), each of which checks
            ' the same digit again.
            Dim verificationCharacter As String = myVersion.ToString.Substring(0, 1)
            Select Case verificationCharacter
                'Get the numbers of uses.
                Case "4"
                    mLicensePeriod = nViewUses()
                Case "5"
                    mLicensePeriod = nViewUses(1)
            End Select
        End If

        ' Returns the possibly remapped library code, so callers see -4 in place of -84.
        nAuditLicense = ReturnCode

    End Function

#End Region

#Region "Function nEnterAuthenticationInformation"

    ''' <summary>
    ''' Passes proxy login credentials to the library. It throws when the library version is below
    ''' 593 (592 fails, 593 passes) and on any nonzero return code, and otherwise returns 0.
    ''' nInternetActivate calls it before a proxied activation when a proxy username is set.
    ''' </summary>
    Public Function nEnterAuthenticationInformation(ByVal pProxyUsername As String _
                                                    , ByVal pProxyPassword As String) As Integer
        '*****
        'pProxyUsername is the proxy Username designated by the server administrator.
        'pProxyPassword is the proxy Password designated by the server administrator.
        '*****

        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer
        Dim myProxyUsername As StringBuilder
        Dim myProxyPassword As StringBuilder
        Dim myVersion As Integer = 0

        ' Any failure inside nReturnVersion throws its own ApplicationException, which leaves this
        ' method unchanged.
        myVersion = nReturnVersion()
        If myVersion < 593 Then
            ErrorMessage = FormatError("EnterAuthenticationInformation" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Throw New ApplicationException(ErrorMessage)
        End If

        ' Each credential is copied into a buffer with a requested capacity of 100 characters,
        ' because the library parameter is a StringBuilder.
        myProxyUsername = New StringBuilder(pProxyUsername, 100)
        myProxyPassword = New StringBuilder(pProxyPassword, 100)

        Try
            ReturnCode = EnterAuthenticationInformation(myProxyUsername, myProxyPassword)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("EnterAuthenticationInformation" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("EnterAuthenticationInformation" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try
        'Function returns errors.
        If ReturnCode <> 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("EnterAuthenticationInformation" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("EnterAuthenticationInformation" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If
        nEnterAuthenticationInformation = ReturnCode

    End Function

#End Region

#Region "Function nExportLicense"

    ''' <summary>
    ''' Asks the library to export the given license and returns its reply text through pReturnCode.
    ''' It needs library version 593 or later, and it leaves pReturnCode untouched whenever it
    ''' throws, because the assignment comes after every check.
    ''' </summary>
    Public Function nExportLicense(ByVal pLicenseNumber As String _
                                        , ByRef pReturnCode As String) As Integer
        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer
        Dim myReturnCode As StringBuilder
        Dim myVersion As Integer = 0

        myVersion = nReturnVersion()
        If myVersion < 593 Then
            ErrorMessage = FormatError("ExportLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Throw New ApplicationException(ErrorMessage)
        End If

        ' Reply buffer with a capacity of 250 characters; the library writes the text into it.
        myReturnCode = New StringBuilder(250)
        Try
            ReturnCode = ExportLicense(pLicenseNumber, myReturnCode)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("ExportLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("ExportLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try
        'Function returns errors.
        If ReturnCode <> 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("ExportLicense" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("ExportLicense" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If
        'Extract the returned parameter and send it back to the calling procedure.
        pReturnCode = myReturnCode.ToString

        ' On success the library code is 0, so this returns 0.
        nExportLicense = ReturnCode

    End Function

#End Region

#Region "Function nGetActivationMethod"

    ''' <summary>
    ''' Returns the library's activation-method value. Unlike most wrappers, only a negative result
    ''' is an error; 0 and positive values are handed to the caller unchanged. It needs library
    ''' version 593 or later.
    ''' </summary>
    Public Function nGetActivationMethod() As Integer
        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer
        Dim myVersion As Integer = 0

        myVersion = nReturnVersion()
        If myVersion < 593 Then
            ErrorMessage = FormatError("GetActivationMethod" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Throw New ApplicationException(ErrorMessage)
        End If

        Try
            ReturnCode = GetActivationMethod()
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("GetActivationMethod" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("GetActivationMethod" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try
        'Function returns errors.
        If ReturnCode < 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("GetActivationMethod" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("GetActivationMethod" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If
        nGetActivationMethod = ReturnCode

    End Function

#End Region

#Region "Function nDisplayInstallationID"

    '*************************  Public Function DisplayInstallationID *****************************

    Public Function nDisplayInstallationID(ByRef parmInstallationID As String) As Integer
        '*****
        'Parameter  Format          Description
        ' parmInstallationID     String widened to 100
        '*****
        'parmInstallationID is a string which may be displayed on the user's screen.
        '  It indicates that a license number has been assigned and installed in the
        '  machine.
        '*****
        Dim ErrorMessage As String = ""

        ' The installation ID buffer below holds up to 100 characters as the library writes it.
        Dim ReturnCode As Integer
        Dim myInstallationID As StringBuilder

        myInstallationID = New StringBuilder(100)

        'Call procedure to get InstallationID.
        Try
            ReturnCode = DisplayInstallationID(myInstallationID)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("DisplayInstallationID" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("DisplayInstallationID" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        'Function returns errors in form of negative numbers.
        parmInstallationID = ""

        ' parmInstallationID has just been cleared, so a nonzero code empties the caller's
        ' variable before throwing. A DLL failure throws earlier and leaves it untouched.
        If ReturnCode <> 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("DisplayInstallationID" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("DisplayInstallationID" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If

        'Extract the returned parameters & send them back to the calling procedure.
        parmInstallationID = myInstallationID.ToString

        ' On success this is 0; the ID itself travels through the ByRef parameter.
        nDisplayInstallationID = ReturnCode

    End Function
#End Region

#Region "Function nGetComputerID"

    '*************************  Public Function GetComputerID *************************************

    Public Function nGetComputerID(ByRef parmComputerID As String) As Integer
        '*****
        'Parameter  Format          Description
        'parmComputerID  String widened to 100
        '*****
        'parmComputerID is a string containing the computer ID.
        '*****

        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer
        Dim myComputerID As StringBuilder

        ' 100-character buffer the library writes the computer ID into.
        myComputerID = New StringBuilder(100)

        'Call procedure to get ComputerID.
        Try
            ReturnCode = GetComputerID(myComputerID)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("GetComputerID" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("GetComputerID" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        'Function returns errors in form of negative numbers.
        parmComputerID = ""
        ' The caller's variable is emptied just before this check, so it holds "" if the code is
        ' nonzero; a DLL failure throws earlier and leaves it as it was.
        If ReturnCode <> 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("GetComputerID" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("GetComputerID" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If

        'Extract the returned parameters & send them back to the calling procedure.
        parmComputerID = myComputerID.ToString

        ' Returns 0 on success; the ID goes back through parmComputerID. nInternetActivate relies
        ' on this and stores the value in mComputerID.
        nGetComputerID = ReturnCode
    End Function
#End Region

#Region "Function nGetHostName"

    '****************************  GetHostName ****************************************
    Public Function nGetHostName() As Integer
        Dim ReturnCode As Integer
        Dim ErrorMessage As String = ""
        Dim myVersion As Integer = 0

        ' Cleared before anything else, so any throw below, including the version check, leaves
        ' the host empty and the URL properties without a host.
        mHostName = ""
        myVersion = nReturnVersion()
        ' GetHostName is allowed only from library version 593 upward.
        If myVersion < 593 Then
            ErrorMessage = FormatError("GetHostName" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Throw New ApplicationException(ErrorMessage)
        End If

        'Set the length of the return string to 100 chars.
        Dim myHostName As StringBuilder
        myHostName = New StringBuilder(100)

        'Call procedure to get the host name.
        Try
            ReturnCode = GetHostName(myHostName)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("GetHostName" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("GetHostName" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        'Function returns errors in form of negative numbers.
        If ReturnCode <> 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("GetHostName" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("GetHostName" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If

        ' The host is stored only after the library returned 0.
        mHostName = myHostName.ToString

        nGetHostName = ReturnCode

    End Function

#End Region

#Region "Function nInstallLicense"

    ''' <summary>
    ''' Installs a license from an unlock code. Any nonzero library code throws an
    ''' ApplicationException with the matching message, so a normal return is always 0.
    ''' </summary>
    Public Function nInstallLicense(ByVal pUnlockCode As String) As Integer
        '*****
        'pUnlockCode is a string supplied by the authorizing organization which enables
        '  full use of the product.
        '*****

        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer

        'Call procedure.
        Try
            ReturnCode = InstallLicense(pUnlockCode)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("InstallLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("InstallLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try
        'Function returns errors.
        If ReturnCode <> 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("InstallLicense" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("InstallLicense" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If
        nInstallLicense = ReturnCode
    End Function

#End Region

#Region "Function nInternetActivate"

    ''' <summary>
    ''' Activates a license key over the internet in three steps: read the computer ID into
    ''' mComputerID, send proxy credentials when a proxy with a username is set, then call
    ''' InternetActivate. CPROT_CUSTOMER_REGISTRATION_REQUIRED gets its own message, and every other
    ''' nonzero code throws with the looked-up text, so a normal return is 0.
    ''' </summary>
    Public Function nInternetActivate(ByVal pKey As String) As Integer
        Dim ErrorMessage As String = ""

        Dim ReturnCode As Integer
        Dim myProxyPort As StringBuilder
        Dim myComputerID As String = ""

        ' Any failure reading the computer ID stops activation before the service is contacted,
        ' and its message is kept inside the new one.
        Try
            nGetComputerID(myComputerID)
        Catch pError As Exception
            ErrorMessage = FormatError("InternetActivate" _
                            , 0, "Execution Error - " & (pError.Message))
            Throw New ApplicationException(ErrorMessage)
        End Try
        mComputerID = myComputerID
        ' The proxy buffer is built from mProxyPort before the branch, even though only the proxy
        ' path passes it.
        myProxyPort = New StringBuilder(mProxyPort, 100)

        ReturnCode = 0
        Try
            ' A positive port selects the proxy path. Otherwise Nothing is passed as the proxy
            ' buffer, which reaches the library as a null pointer.
            If mPortNumber > 0 Then
                If mProxyUsername <> "" Then
                    'Login to proxy that requires authentication.
                    Try
                        ' The credentials come from mProxyUsername and mProxyPassword, which
                        ' callers set through the properties or take from ReadProxyFile.
                        nEnterAuthenticationInformation(mProxyUsername, mProxyPassword)
                    Catch pError As Exception
                        ErrorMessage = FormatError("InternetActivate" _
                                    , 0, "Execution Error - " & (pError.Message))
                        Throw New ApplicationException(ErrorMessage)
                    End Try
                End If
                ReturnCode = InternetActivate(pKey, myProxyPort, mPortNumber)
            Else
                'No proxy server.
                ReturnCode = InternetActivate(pKey, Nothing, mPortNumber)
            End If
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("InternetActivate" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
            ' A refusal of the credentials has set ErrorMessage already, and the Finally block throws it.
        Catch pError As Exception When ErrorMessage = ""
            ErrorMessage = FormatError("InternetActivate" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        'Function returns errors.
        If ReturnCode = CPROT_CUSTOMER_REGISTRATION_REQUIRED Then
            ' This code is reported with 0 in the code column and a fixed "Registration Required"
            ' text, so the nErrorMessage text for -73 is not used on this path.
            ErrorMessage = FormatError("InternetActivate" _
                        , 0, "Execution Error - " & "Registration Required")
            Throw New ApplicationException(ErrorMessage)
        End If

        ' Any other nonzero code is an error; the message uses the lookup text when nErrorMessage
        ' knows the code.
        If ReturnCode <> 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("InternetActivate" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("InternetActivate" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If

        nInternetActivate = ReturnCode

    End Function

#End Region

#Region "Function nRemoveLicense"

    '****************************  RemoveLicense **********************************************
    Public Function nRemoveLicense(ByRef pRemovalCode As String) As Integer
        '*****
        'pRemovalCode receives the removal code returned by the library.
        '*****
        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer

        'Set the length of the return string to 20 chars.
        Dim myRemovalCode As StringBuilder
        ' Buffer with a capacity of 20 characters for the removal code the library writes.
        myRemovalCode = New StringBuilder(20)

        'Call procedure to Remove License.
        Try
            ReturnCode = RemoveLicense(myRemovalCode)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("RemoveLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("RemoveLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        'Function returns errors in form of negative numbers.
        If ReturnCode <> 0 Then
            ' Any nonzero code throws before pRemovalCode is assigned, so the caller's variable
            ' keeps its earlier value on failure.
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("RemoveLicense" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("RemoveLicense" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If

        'Extract the returned parameter and send it back to the calling procedure.
        pRemovalCode = myRemovalCode.ToString

        ' Returns 0 on success; the removal code goes back through pRemovalCode.
        nRemoveLicense = ReturnCode
    End Function

#End Region

#Region "Function nReturnLicense"

    '*************************  Public Function ReturnLicense *********************************

    Public Function nReturnLicense(ByVal pKey As String) As Integer
        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer
        ' Built from mProxyPort with a capacity of 100 characters, used only when a proxy port is
        ' set.
        Dim myProxyPort As StringBuilder = New StringBuilder(mProxyPort, 100)

        'Call procedure.
        Try
            ' Same proxy rule as nInternetActivate, but no proxy credentials are sent before this
            ' call.
            If mPortNumber > 0 Then
                'Return license via proxy server.
                ReturnCode = ReturnLicense(pKey, myProxyPort, mPortNumber)
            Else
                ' No proxy: Nothing reaches the library as a null buffer.
                ReturnCode = ReturnLicense(pKey, Nothing, mPortNumber)
            End If
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("ReturnLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("ReturnLicense" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try
        'Function returns errors in form of negative numbers.

        If ReturnCode <> 0 Then
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("ReturnLicense" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("ReturnLicense" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If

        ' Any nonzero code has thrown above, so this is 0.
        nReturnLicense = ReturnCode
        ' The key is remembered only after the library accepted the return.
        mLicenseNumber = pKey

    End Function
#End Region

#Region "Function nReturnVersion"

    '********************************  Function ReturnVersion ************************************
    '*
    Public Function nReturnVersion() As Integer
        Dim ReturnCode As Integer
        Dim ErrorMessage As String = ""
        Dim NVersion As String

        'Call procedure to get the library version.
        Try
            ' The library returns the version number itself, not a status code, so no error lookup
            ' follows.
            ReturnCode = ReturnVersion()
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("ReturnVersion" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("ReturnVersion" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        ' The first three decimal digits become the dotted version. Example: 593 gives "5" & "." &
        ' "9" & "." & "3". The text needs at least three characters, otherwise Substring throws
        ' ArgumentOutOfRangeException.
        NVersion = ReturnCode.ToString

        mVersion = NVersion.Substring(0, 1) & "." _
            & NVersion.Substring(1, 1) & "." _
            & NVersion.Substring(2, 1)

        ' Returns the raw integer so callers can compare it numerically, as in "< 593", or by its
        ' first digit, as nViewUses does.
        nReturnVersion = ReturnCode

    End Function
#End Region

#Region "Function nUsesLicenseCertificate"

    '****************************  UsesLicenseCertificate *************************************
    Public Function nUsesLicenseCertificate() As Integer
        ' Asks the library whether a license certificate is used; needs library version 593 or
        ' later.
        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer
        Dim myVersion As Integer = 0

        ' A version below 593 throws with the function-not-allowed text before the library entry
        ' is called.
        myVersion = nReturnVersion()
        If myVersion < 593 Then
            ErrorMessage = FormatError("UsesLicenseCertificate" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Throw New ApplicationException(ErrorMessage)
        End If


        'Call procedure.
        Try
            ReturnCode = UsesLicenseCertificate()
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("UsesLicenseCertificate" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("UsesLicenseCertificate" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        'Function returns errors.
        If ReturnCode < 0 Then
            ' Only negative results are errors; 0 and positive values are the answer and are
            ' returned unchanged.
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("UsesLicenseCertificate" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("UsesLicenseCertificate" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If

        ' A non-negative library result that callers read as the answer.
        nUsesLicenseCertificate = ReturnCode
    End Function

#End Region

#Region "Function nViewExpirationDate"

    '****************************  ViewExpirationDate *****************************************
    Public Function nViewExpirationDate(ByRef parmMonth As Integer, _
                                        ByRef parmDay As Integer, _
                                        ByRef parmYear As Integer) As Integer
        '*****
        'parmMonth, parmDay and parmYear receive the end of the license period.
        '    If the values are returned as zero, they should be interpreted as
        '    "no number of days specified".
        '*****
        Dim ErrorMessage As String = ""
        ' Reads the expiry date from the library into locals first, so the caller's variables
        ' change only after the call succeeds.
        Dim ReturnCode As Integer
        Dim myMonth As Integer
        Dim myDay As Integer
        Dim myYear As Integer

        'Call procedure to get License expiration date.
        Try
            ' The library writes month, day and year into the three locals through the ByRef
            ' pointers.
            ReturnCode = ViewExpirationDate(myMonth, myDay, myYear)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("ViewExpirationDate" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("ViewExpirationDate" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try
        'Function returns errors.
        If ReturnCode <> 0 Then
            ' Any nonzero code throws, and the ByRef outputs are then left as the caller passed
            ' them.
            Dim ErrorLookupMessage As String = nErrorMessage(ReturnCode)
            If ErrorLookupMessage = "" Then
                ErrorMessage = FormatError("ViewExpirationDate" _
                            , ReturnCode, "Execution Error")
            Else
                ErrorMessage = FormatError("ViewExpirationDate" _
                            , ReturnCode, "Execution Error - " & ErrorLookupMessage)
            End If
            Throw New ApplicationException(ErrorMessage)
        End If

        ' mExpiryDate is replaced only when all three parts are positive; zeros leave it
        ' unchanged. A component out of range, such as month 13, makes the Date constructor throw
        ' ArgumentOutOfRangeException.
        If myYear > 0 AndAlso myMonth > 0 AndAlso myDay > 0 Then
            Dim ValidDate As Date = New Date(myYear, myMonth, myDay)
            mExpiryDate = ValidDate
        End If

        ' The parts are copied out even when zero, which callers such as nAuditLicense read as "no
        ' date".
        parmMonth = myMonth
        parmDay = myDay
        parmYear = myYear

        nViewExpirationDate = ReturnCode

    End Function

#End Region

#Region "Function nViewUses"

    '****************************  ViewUses ***************************************************

    Public Function nViewUses() As Integer
        ' Returns the use count from the no-argument ViewUses export; only a library whose major
        ' version digit is 4 is allowed.
        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer
        Dim myVersion As Integer = 0

        'Check for the DLL version.
        Try
            ' If the version lookup fails, myVersion stays 0, so the check below sees "0" and
            ' throws the function-not-allowed message.
            myVersion = nReturnVersion()
        Catch pError As Exception
            ErrorMessage = FormatError("ViewUses" _
                        , 0, "Execution Error - " & (pError.Message))
        End Try

        ' Only the first digit is compared: 4xx passes, 593 fails.
        If myVersion.ToString.Substring(0, 1) <> "4" Then
            ErrorMessage = FormatError("ViewUses" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Throw New ApplicationException(ErrorMessage)
        End If

        'Call procedure to get the number of uses.
        Try
            ' The return value is the count itself; no error-code lookup follows, so a negative
            ' value is returned to the caller unchanged.
            ReturnCode = ViewUses()
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("ViewUses" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("ViewUses" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        nViewUses = ReturnCode

    End Function


    ''' <summary>
    ''' Overload for libraries whose major version digit is 5, calling the ByRef form of ViewUses;
    ''' nAuditLicense calls it with 1.
    ''' </summary>
    Public Function nViewUses(ByVal pUseCounter As Integer) As Integer
        Dim ErrorMessage As String = ""
        Dim ReturnCode As Integer
        Dim myVersion As Integer = 0

        'Check for the DLL version.
        Try
            ' A failed version lookup leaves 0, which the check below rejects.
            myVersion = nReturnVersion()
        Catch pError As Exception
            ErrorMessage = FormatError("ViewUses" _
                        , 0, "Execution Error - " & (pError.Message))
        End Try

        ' Example: 593 passes because its first character is "5"; any 4xx version throws here.
        If myVersion.ToString.Substring(0, 1) <> "5" Then
            ErrorMessage = FormatError("ViewUses" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Throw New ApplicationException(ErrorMessage)
        End If

        ' The library may write through this reference, but the parameter is ByVal, so any change
        ' stays in this local and never reaches the caller.
        Dim myUseCounter As Integer = pUseCounter

        'Call procedure to get the number of uses.
        Try
            ' As in the other overload, the return value is passed back as the count with no
            ' error-code check.
            ReturnCode = ViewUses(myUseCounter)
        Catch notFound As System.DllNotFoundException
            ErrorMessage = FormatError("ViewUses" _
                        , 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch pError As Exception
            ErrorMessage = FormatError("ViewUses" _
                        , 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If ErrorMessage <> "" Then
                Throw New ApplicationException(ErrorMessage)
            End If
        End Try

        nViewUses = ReturnCode

    End Function

#End Region

#Region "Function Decrypt"

    ''' <summary>
    ''' Reverses Encrypt: the value is read as Base64 and decrypted with the same Rijndael setup and
    ''' key data. Any failure, such as text that is not Base64, propagates to the caller;
    ''' ReadProxyFile catches it and returns False.
    ''' </summary>
    Public Function Decrypt(ByVal Value As String) As String
        'Based on the Encryption routines:

        Dim cipher As Encryption.Symmetric = New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)

        ' Must be the same key data as in Encrypt, or values written by SaveProxyFile cannot be
        ' read back.
        Dim KeyData As Encryption.Data = New Encryption.Data("<encryption-key>")
        Dim EncryptedData As Encryption.Data = New Encryption.Data()

        ' The input is taken as Base64 text, which is what Encrypt produces.
        EncryptedData.Base64 = Value
        Return cipher.Decrypt(EncryptedData, KeyData).ToString

    End Function
#End Region

#Region "Function DeleteProxyFile"

    ''' <summary>
    ''' Deletes ProxySettings.txt from the application folder. It returns True when the file is gone
    ''' afterwards, including when it never existed, and False only when an exception occurs.
    ''' </summary>
    Public Function DeleteProxyFile() As Boolean
        Dim ReturnCode As Boolean = False

        Try
            ' Checking for the file first means a missing file counts as success.
            If File.Exists(mApplicationPath & "\" & PROXYFILE) Then
                File.Delete(mApplicationPath & "\" & PROXYFILE)
            End If
        Catch pError As Exception
            'OK to fail here
            Return ReturnCode
        End Try
        ReturnCode = True
        DeleteProxyFile = ReturnCode
    End Function
#End Region

#Region "Function DeleteLicenseFile"

    ''' <summary>
    ''' Same rule as DeleteProxyFile for License.txt in the application folder: True if the file is
    ''' absent or deleted, False on any exception. The registry folder that ReadLicenseFile reads is
    ''' not touched.
    ''' </summary>
    Public Function DeleteLicenseFile() As Boolean
        Dim ReturnCode As Boolean = False

        Try
            If File.Exists(mApplicationPath & "\" & LICENSEFILE) Then
                File.Delete(mApplicationPath & "\" & LICENSEFILE)
            End If
        Catch e As Exception
            'OK to fail here
            Return ReturnCode
        End Try
        ReturnCode = True
        DeleteLicenseFile = ReturnCode

    End Function
#End Region

#Region "Function Encrypt"
    ''' <summary>
    ''' Encrypts the text with the Rijndael provider and returns Base64, the single line that
    ''' SaveProxyFile writes and Decrypt reads back.
    ''' </summary>
    Public Function Encrypt(ByVal Value As String) As String

        'Based on the Encryption routines:
        Dim cipher As Encryption.Symmetric = New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)

        Dim KeyData As Encryption.Data = New Encryption.Data("<encryption-key>")

        Return cipher.Encrypt(New Encryption.Data(Value), KeyData).ToBase64

    End Function
#End Region

#Region "Function FormatError"

    ''' <summary>
    ''' Builds a colon-separated error line: section padded to 50 characters, code padded to 5, the
    ''' word "Error", then the message. Example: ("GetHostName", -3, "Execution Error") gives
    ''' "GetHostName" plus 39 spaces, then ":-3   :Error:Execution Error".
    ''' </summary>
    Public Function FormatError(ByVal pErrorSection As String _
                        , ByVal pErrorCode As Integer _
                        , ByVal pErrorMessage As String) As String

        Dim ReturnValue As String
        ' Section and message are trimmed first; a null argument makes Trim throw
        ' NullReferenceException.
        Dim ErrorSection As String = pErrorSection.Trim
        Dim ErrorCode As String = pErrorCode.ToString
        Dim ErrorType As String = "Error"
        Dim ErrorMessage As String = pErrorMessage.Trim
        Dim Symbol As String = ":"

        'Pad with blanks to the full size of the display fields.
        ErrorSection = ErrorSection.PadRight(50)
        ' PadRight only widens and never cuts: a code such as -113 (4 characters) gets one space,
        ' while a section longer than 50 characters stays whole and pushes the later columns
        ' right.
        ErrorCode = ErrorCode.PadRight(5)

        ' Field order is section, code, type, message, each joined by a colon.
        ReturnValue = ErrorSection & Symbol & ErrorCode & Symbol & ErrorType _
            & Symbol & ErrorMessage
        FormatError = ReturnValue
    End Function
#End Region

#Region "Function FormatCLResult"

    ''' <summary>
    ''' Same column layout as FormatError, but the third field is the caller's parameter instead of
    ''' the word "Error". Example: ("InstallLicense", 0, "OK", "Done") gives "InstallLicense" plus
    ''' 36 spaces, then ":0    :OK:Done".
    ''' </summary>
    Public Function FormatCLResult(ByVal pReturnSection As String _
                        , ByVal pReturnCode As Integer _
                        , ByVal pReturnParameter As String _
                        , ByVal pReturnMessage As String) As String
        Dim ReturnValue As String
        ' Every text argument is trimmed, so a null one throws NullReferenceException.
        Dim ReturnSection As String = pReturnSection.Trim
        Dim ReturnCode As String = pReturnCode.ToString
        Dim ReturnParameter As String = pReturnParameter.Trim
        Dim ReturnMessage As String = pReturnMessage.Trim
        Dim Symbol As String = ":"

        'Pad with blanks to the full size of the display fields.
        ReturnSection = ReturnSection.PadRight(50)
        ReturnCode = ReturnCode.PadRight(5)

        ' Order is section, code, parameter, message, each joined by a colon.
        ReturnValue = ReturnSection & Symbol & ReturnCode & Symbol & ReturnParameter _
            & Symbol & ReturnMessage
        FormatCLResult = ReturnValue
    End Function
#End Region

#Region "Function ReadLicenseFile"

    ''' <summary>
    ''' Reads the first line of License.txt into parmLicenseNumber and returns True, or returns
    ''' False on any exception with parmLicenseNumber unchanged. The folder comes from the
    ''' installpath value in HKEY_LOCAL_MACHINE, under a key built from the Product_Type and
    ''' Product_MajorVersion settings, so it need not be the mApplicationPath folder that
    ''' WriteLicenseFile writes to.
    ''' </summary>
    Public Function ReadLicenseFile(ByRef parmLicenseNumber As String) As Boolean
        '******
        ' parmLicenseNumber is a string, already defined, that is passed by reference.
        '******

        Dim ReturnCode As Boolean = False
        Try

            Dim InstallPath As String = ""
            Dim regKey As RegistryKey
            Dim regkey2 As RegistryKey
            regKey = Registry.LocalMachine
            ' OpenSubKey returns Nothing when the key is missing; GetValue then throws
            ' NullReferenceException, which the Catch turns into False.
            regkey2 = regKey.OpenSubKey("SOFTWARE\LanviTia\" & My.Settings.Product_Type & "\" & My.Settings.Product_MajorVersion & "\Settings")
            InstallPath = regkey2.GetValue("installpath").ToString
            regkey2.Close()
            ' The file is opened read-only; a missing file raises FileNotFoundException, which
            ' also ends as False.
            Dim fStream As New FileStream(InstallPath & "\" & LICENSEFILE, FileMode.Open, FileAccess.Read)
            Dim ff As New StreamReader(fStream)

            ' Only the first line is used. An empty file gives Nothing from ReadLine and still
            ' returns True.
            parmLicenseNumber = ff.ReadLine
            ff.Close()

        Catch pError As Exception
            Return ReturnCode
        End Try
        ReturnCode = True
        ReadLicenseFile = ReturnCode

    End Function
#End Region

#Region "Function ReadProxyFile"

    ''' <summary>
    ''' Loads proxy settings from ProxySettings.txt. The first line is "port-proxy", and an optional
    ''' second line holds Base64-encrypted "username:password". It returns True and fills the ByRef
    ''' values on success, and False when the file is missing, has more than two lines, or has a
    ''' malformed line; values already set before the failing step stay set.
    ''' </summary>
    Public Function ReadProxyFile(ByRef pProxyPort As String _
                                  , ByRef pPortNumber As Integer _
                                  , ByRef pProxyUsername As String _
                                  , ByRef pProxyPassword As String) As Boolean
        '****
        ' pProxyPort is a string, already defined, that is passed by reference.
        ' pPortNumber is an Integer, already defined, that is passed by reference.
        ' pProxyUsername is a string, already defined, that is passed by reference.
        ' pProxyPassword is a string, already defined, that is passed by reference.
        '****

        Dim code As String
        Dim iCounter As Integer = 0
        ' Two slots, one per line; a third line in the file indexes past the array, and the
        ' resulting exception ends as False.
        Dim proxyCode(1) As String
        Dim ReturnCode As Boolean = False
        Dim MyIndex As Integer

        Try
            Dim fStream As New FileStream(mApplicationPath & "\" & PROXYFILE, FileMode.Open, FileAccess.Read)
            Dim ff As New StreamReader(fStream)
            ' Peek returns -1 at end of file, so the loop reads every remaining line.
            Do While ff.Peek >= 0
                proxyCode(iCounter) = ff.ReadLine
                iCounter += 1
            Loop
            ff.Close()
        Catch pError As Exception
            'Proxy file is missing or unreadable.
            Return ReturnCode
        End Try

        MyIndex = 0
        Try
            ' Splits at the first hyphen. Example: "8080-proxyhost" gives port 8080 and proxy
            ' "proxyhost". Without a hyphen, IndexOf returns -1 and Substring(0, -1) throws, so
            ' the method returns False; an empty file leaves proxyCode(0) as Nothing and also
            ' returns False.
            MyIndex = proxyCode(0).IndexOf("-")
            pPortNumber = CInt(proxyCode(0).Substring(0, MyIndex))
            pProxyPort = proxyCode(0).Substring(MyIndex + 1, proxyCode(0).Length - MyIndex - 1)
        Catch
            'Proxy port line is invalid.
            Return ReturnCode
        End Try

        ' A proxy saved without a username has no credentials line, which leaves them unchanged.
        If proxyCode(1) = "" Then Return True
        Try
            ' Decrypts the credentials line and splits it at the first colon, so a username must
            ' not contain ":" while a password may. Example: "name:pa:ss" gives username "name"
            ' and password "pa:ss". A line without a colon or a value that fails to decrypt
            ' returns False.
            code = Decrypt(proxyCode(1))
            MyIndex = code.IndexOf(":")
            pProxyUsername = code.Substring(0, MyIndex)
            pProxyPassword = code.Substring(MyIndex + 1, code.Length - MyIndex - 1)
        Catch
            'Proxy username and password line is invalid.
            Return ReturnCode
        End Try
        ' Reached only when both lines were read and parsed.
        ReturnCode = True
        ReadProxyFile = ReturnCode

    End Function
#End Region

#Region "Function ReformatString"

    ''' <summary>
    ''' Example: 12 characters in blocks of 4 with "-" gives "ABCD-EFGH-IJKL". Where the length is
    ''' not a multiple of parmBlockLength, the last block is shorter: 10 characters give
    ''' "ABCD-EFGH-IJ". An empty string gives an empty result. A block length of 0 makes CInt overflow.
    ''' </summary>
    Public Function ReformatString(ByVal parmString As String, ByVal parmBlockLength As Short, ByVal parmDelimiter As Char) As String
        '******
        ' parmString is a string value without delimiters.
        '******
        ' parmBlockLength is the number of characters between delimiters (less the delimiters).
        '******
        ' parmDelimiter is a character to be placed between the blocks.
        '******
        Dim ReturnString As String = ""
        ' Start offset of the current block within parmString, recomputed on each pass.
        Dim InputPosition As Integer = 0
        Dim BlockCount As Integer = 0
        Dim BlockNum As Integer = 0


        'Figure out how many blocks there are (less 1).
        BlockNum = CInt(Math.Ceiling(parmString.Length / parmBlockLength)) - 1

        'Insert the delimiters between the blocks.
        For BlockCount = 0 To BlockNum
            ' Trace for 10 characters in blocks of 4: Ceiling(10 / 4) is 3, so BlockNum is 2 and
            ' the loop starts blocks at offsets 0, 4 and 8.
            InputPosition = BlockCount * parmBlockLength
            ' Math.Min shortens the last block to what is left. In the trace above, the block at
            ' offset 8 takes Min(4, 2) = 2 characters. For an empty string BlockNum is -1 and the
            ' loop does not run.
            ReturnString = ReturnString & parmString.Substring(InputPosition, Math.Min(parmBlockLength, parmString.Length - InputPosition))
            ' The delimiter is added after every block except the last, so the result never ends
            ' with a delimiter.
            If BlockCount <> BlockNum Then
                ReturnString = ReturnString & parmDelimiter
            End If
        Next
        ReformatString = ReturnString

    End Function
#End Region

#Region "Function RemoveDelimiters"

    ''' <summary>
    ''' Removes spaces, slashes and hyphens and leaves every other character, undoing ReformatString
    ''' when "-" is the delimiter. Example: "ABCD-EFGH IJ/KL" gives "ABCDEFGHIJKL".
    ''' </summary>
    Public Function RemoveDelimiters(ByVal pCode As String) As String

        Dim ReturnCode As String = pCode

        ReturnCode = ReturnCode.Replace(" ", "")
        ReturnCode = ReturnCode.Replace("/", "")
        ReturnCode = ReturnCode.Replace("-", "")

        RemoveDelimiters = ReturnCode
    End Function
#End Region

#Region "Function SaveProxyFile"

    Public Function SaveProxyFile(ByVal pProxyPort As String _
                                   , ByVal pPortNumber As Integer _
                                   , ByVal pProxyUsername As String _
                                   , ByVal pProxyPassword As String) As Boolean
        '******
        ' pProxyPort is a string with the port used by a proxy server.
        '******
        ' pPortNumber is an Integer indicating the use of a proxy server and/or the port
        '    number used by a proxy server.
        '    pPortNumber = 0  No proxy server (default)
        '    pPortNumber = 8080  Proxy server on this port
        ' pProxyUsername is the username required by the proxy server, if relevant.
        ' pProxyPassword is the Password required by the proxy server, if relevant.
        '******

        Dim iCounter As Integer = 0
        ' Holds each line as it is written in the loop below.
        Dim sLine As String
        Dim proxyCode(1) As String
        ' Not initialised, so it is False by default, which is the value returned when writing
        ' fails.
        Dim ReturnCode As Boolean

        'Proxy port line.
        proxyCode(0) = pPortNumber.ToString & "-" & pProxyPort

        'Proxy Username & authentication, saved in an encrypted fashion.
        If pProxyUsername <> "" Then
            ' Username and password are joined with a colon and encrypted as one value. An empty
            ' username leaves proxyCode(1) as Nothing, so no second line is written and
            ' ReadProxyFile later leaves the credentials as they were.
            proxyCode(1) = Encrypt(pProxyUsername.ToString & ":" & pProxyPassword.ToString)
        End If

        'Write the proxy server information to an external file.
        Try
            ' FileMode.Create replaces any existing file, so earlier settings, including saved
            ' credentials, are dropped.
            Dim fStream As New FileStream(mApplicationPath & "\" & PROXYFILE, FileMode.Create, FileAccess.Write)
            Dim ff As New StreamWriter(fStream)
            sLine = ""

            For iCounter = 0 To 1
                'Write text line of the external file.
                sLine = proxyCode(iCounter)
                ' In VB, Nothing compares equal to "", so the unset credentials slot is skipped.
                ' The port line always contains at least the hyphen, so it is always written.
                If sLine <> "" Then
                    ff.WriteLine(sLine)
                End If
            Next
            ff.Close()
        Catch e As Exception
            'Failure to create the file.
            Return ReturnCode
        End Try
        ' Reached only after the file is written and closed.
        ReturnCode = True
        SaveProxyFile = ReturnCode
    End Function
#End Region

#Region "Function WriteLicenseFile"

    ''' <summary>
    ''' Writes the license number as the only line of License.txt in the application folder,
    ''' replacing any earlier file. It returns True on success and False on any exception.
    ''' </summary>
    Public Function WriteLicenseFile(ByVal parmLicenseNumber As String) As Boolean
        '******
        ' parmLicenseNumber is the license number to be written.
        '******

        Dim ReturnCode As Boolean = False

        'Write the license record to an external file.
        Try
            ' FileMode.Create truncates an existing file, so only the newest license number is
            ' kept.
            Dim fStream As New FileStream(mApplicationPath & "\" & LICENSEFILE, FileMode.Create, FileAccess.Write)
            Dim ff As New StreamWriter(fStream)

            'Writes the License record to the license file.
            ff.WriteLine(parmLicenseNumber)

            ' Closing the writer flushes the line to disk; before that the file may still be
            ' empty.
            ff.Close()
        Catch e As Exception
            'Failure to create the file.
            Return ReturnCode
        End Try
        ReturnCode = True
        WriteLicenseFile = ReturnCode
    End Function
#End Region

#Region "Function nErrorMessage"
    '***************************************************************************************************************
    Public Function nErrorMessage(ByVal pErrorNumber As Integer) As String
        ' Maps each named negative return code to its text from the CA_CPROT_ERROR_RETURN_CODE_
        ' settings; the setting's number is the code without its sign.
        Dim ErrorMessage As String

        ' Each case is one of the negative constants above; 0, positive values and codes without a
        ' constant all reach Case Else.
        Select Case pErrorNumber

            Case CPROT_MISSING_PARM
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_1

            Case CPROT_BAD_PARM
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_2

            Case CPROT_BAD_UNLOCK_CODE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_3

            Case CPROT_PRODUCT_NOT_AUTHORIZED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_4

            Case CPROT_DEMO_EXPIRED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_5

            Case CPROT_EVAL_USES_EXPIRED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_6

            Case CPROT_LEASE_EXPIRED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_7

            Case CPROT_USES_EXHAUSED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_8

            Case CPROT_OPEN_DRIVE_FAILURE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_9

            Case CPROT_CANNOT_FIND_HARD_DRIVE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_10

            Case CPROT_SERVICE_INSTALL_FAILED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_11

            Case CPROT_SERVICE_FAILURE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_12

            Case CPROT_HARDDRIVE_READ_FAILURE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_13

            Case CPROT_HARDDRIVE_WRITE_FAILURE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_14

            Case CPROT_NO_ROOM_FOR_ENTRY
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_15

            Case CPROT_FIND_ENTRY_FAILURE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_16

            Case CPROT_INTERNET_DLL_NOT_PRESENT
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_17

            Case CPROT_CANNOT_LOAD_INTERNET_DLL
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_18

            Case CPROT_ERROR_GETTING_UNLOCKING_CODE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_19

            Case CPROT_INVALID_LICENSE_NUMBER
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_20

            Case CPROT_INVALID_INSTALLATION_ID
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_21

            Case CPROT_WRONG_LICENSE_NUMBER
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_22

            Case CPROT_LICENSE_NUMBER_ALREADY_USED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_23

            Case CPROT_CANNOT_ACCESS_WEB_SITE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_24

            Case CPROT_CONCURRENT_USERS_EXCEEDED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_25

            Case CPROT_UNABLE_TO_READ_FROM_MEDIA
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_26

            Case CPROT_UNABLE_TO_WRITE_TO_MEDIA
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_27

            Case CPROT_INVALID_MEDIA_DATA
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_28

            Case CPROT_LICENSE_ALREADY_INSTALLED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_29

            Case CPROT_UNKNOWN_ERROR
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_30

            Case CPROT_INAPPROPRIATE_FUNCTION_CALL
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_31

            Case CPROT_LICENSE_ALREADY_RETURNED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_32

            Case CPROT_DLL_NOT_CUSTOMIZED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_33

            Case CPROT_UNDEFINED_LICENSE_CONDITION
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_34

            Case CPROT_SUBTRACTION_AMOUNT_GREATER_THAN_USES
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_35

            Case CPROT_USER_IS_CHANGING_DATE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_36

            Case CPROT_NO_DRIVE_PRESENT
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_37

            Case CPROT_NOT_INITIALIZED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_38

            Case CPROT_DLLNT_MISSING
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_39

            Case CPROT_DLL9X_MISSING
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_40

            Case CPROT_USBDLL9X_MISSING
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_41

            Case CPROT_ASTDLL_MISSING
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_53

            Case CPROT_ASTDLL_VERSION_NOT_CURRENT
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_54

            Case CPROT_WRITE_DOES_NOT_VERIFY
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_55

            Case CPROT_UNABLE_VERIFY_WRITE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_56

            Case CPROT_FUNCTION_NOT_ALLOWED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_59

            Case CPROT_SERVICE_MISSING
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_63

            Case CPROT_ERROR_GETTING_DISK_SPECIFICATIONS
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_64

            Case CPROT_SERVICE_VERSION_NOT_CURRENT
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_65

            Case CPROT_CANNOT_CONNECT_TO_INTERNET
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_68

            Case CPROT_LICENSE_NUMBER_NOT_AUTHORIZED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_69

            Case CPROT_ERROR_GETTING_REMOVAL_CODE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_70

            Case CPROT_VMWARE_ENVIRONMENT
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_71

            Case CPROT_VPC_ENVIRONMENT
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_72

            Case CPROT_CUSTOMER_REGISTRATION_REQUIRED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_73

            Case CPROT_PROBLEM_WITH_INTERNET_CONNECTION
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_74

            Case CPROT_CANNOT_CONNECT_TO_WEB_SITE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_75

            Case CPROT_SOCKET_ERROR_1
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_76

            Case CPROT_SOCKET_ERROR_2
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_77

            Case CPROT_CANNOT_SEND_DATA
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_78

            Case CPROT_CANNOT_RECEIVE_DATA
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_79

            Case CPROT_LICENSE_READ_FAILURE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_80

            Case CPROT_LICENSE_WRITE_FAILURE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_81

            Case CPROT_MEDIA_INITIALIZED_ON_DRIVE_A
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_82

            Case CPROT_NO_INTERNAL_HARD_DRIVES_FOUND
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_83

            ' Reachable from every wrapper except nAuditLicense, which turns -84 into -4 before
            ' any lookup.
            Case CPROT_WRONG_COMPUTER
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_84

            Case CPROT_DLLNT_VERSION_NOT_CURRENT
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_85

            Case CPROT_TABLE_ERROR
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_86

            Case CPROT_WIN98_OR_ME
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_87

            Case CPROT_DEMO_TIME_EXPIRED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_88

            Case CPROT_USER_CHANGING_TIME
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_89

            Case CPROT_RETURNED_DATA_ERROR
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_98

            Case CPROT_COMPUTER_IS_BACKDATED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_99

            Case CPROT_INTERNET_CONNECTION_REQUIRED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_100

            Case CPROT_LICENSE_ACTIVATED_ON_DIFFERENT_COMPUTER
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_101

            Case CPROT_UNLOCK_KEY_NOT_ALLOWED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_102

            Case CPROT_MOVE_LICENSE_NOT_ALLOWED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_103

            Case CPROT_DRIVE_DOES_NOT_READ_RELIABLY
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_107

            Case CPROT_INSUFFICIENT_PERMISSIONS
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_108

            Case CPROT_RAM_FAILURE
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_109

            Case CPROT_REGISTER_TRIAL_ERROR
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_110

            Case CPROT_TM_ERROR
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_111

            Case CPROT_CHECK_REGISTRATION_ERROR
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_112

            Case CPROT_TRANSMISSION_ERROR
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_113

            Case CPROT_LICENSE_TABLE_ALTERED1
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_114

            Case CPROT_LICENSE_TABLE_ALTERED2
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_115

            Case CPROT_LICENSE_TABLE_ALTERED3
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_116

            Case CPROT_LICENSE_MUST_BE_REACTIVATED
                ErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_117


            ' An empty string tells callers there is no text for this code, and they format a
            ' plain "Execution Error" message in its place.
            Case Else
                ErrorMessage = ""
        End Select

        ' Returns the settings text, or an empty string when the code has no case of its own.
        nErrorMessage = ErrorMessage

    End Function
#End Region

End Class
