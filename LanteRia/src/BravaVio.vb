Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Reflection
Imports App.Helpers

Partial Public Class BravaVio
    'The product name of a software package to manage services for
    Private ProductKey As String = ""
    Private _licensingMode As LicensingMode = LicensingMode.PerpetualMachineSerial
    'Variable holding the default license duration
    Private LicenseDuration2 As TimeSpan = New TimeSpan(DateTime.Now.AddYears(1).Ticks - DateTime.Now.Ticks)
    Private _connectionSource As Object = Nothing
    'Variable holding the value that marks whether a trial period is allowed
    Private IsTimed As Boolean = False
    'Variable holding the default trial duration
    Private ExpiryOffset As TimeSpan = New TimeSpan(DateTime.Now.AddMonths(1).Ticks - DateTime.Now.Ticks)
    Private ClientIdentifier As String = ""
    Private _lastTokenRefreshTime As DateTimeOffset = DateTimeOffset.MinValue
    Private _lastRefreshTime As DateTimeOffset = DateTimeOffset.MinValue
    Private _configValue As String = ""
    ''' <summary>
    ''' This is seven days; the two DateTime.Now reads may differ by a few ticks.
    ''' </summary>
    Private _gracePeriod As TimeSpan = New TimeSpan(DateTime.Now.AddDays(7.0).Ticks - DateTime.Now.Ticks)
    Private _serialValue As String = ""
    Private _fallbackLicensedObject As String = ""

    Private Function AcceptValidCertificateCallback(sender As Object, cert As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
        ' A certificate is accepted only when SslPolicyErrors is None, so any name, chain or
        ' missing-certificate error rejects the connection.
        Return errors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Version of the licensing component
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            ' This always returns an empty string.
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Creates new BravaVio instance.
    ''' </summary>
    ''' <param name="ProductName">Name of the product, used for tagging licensing data</param>
    ''' <param name="Mode">Licensing mode</param>
    ''' <param name="Framework">Reference to the custom framework for the license manager</param>
    ''' <param name="AllowTrial">Defines whether trial period is allowed</param>
    ''' <param name="TrialDuration">Default trial duration</param>
    Public Sub New(ProductName As String, Mode As LicensingMode, ByRef Framework As Object, AllowTrial As Boolean, TrialDuration As TimeSpan)
        Try
            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
            DirectCast(WebRequest.DefaultWebProxy.GetType().GetProperty("Proxy", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(WebRequest.DefaultWebProxy, Nothing), WebProxy).UseDefaultCredentials = True
        Catch Err As Exception
        End Try

        ' Each network setting has its own Try, so a failure in one does not skip the rest.
        Try
            ' POST bodies are sent at once without waiting for a 100-Continue reply. This applies
            ' to all later requests in the AppDomain.
            ServicePointManager.Expect100Continue = False
        Catch Err As Exception
        End Try

        Try
            ServicePointManager.CheckCertificateRevocationList = False
            ' ServicePointManager settings are process-wide. They replace revocation checking and
            ' the validation callback for every HTTPS request in the AppDomain, not only the
            ' licensing calls.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificateCallback
        Catch Err As Exception
        End Try

        ProductKey = ProductName
        _licensingMode = Mode
        _connectionSource = Framework
        ' MasterConnectionInfo is shared, so the framework passed to the most recently constructed
        ' instance is the one every instance sees.
        SharedUtilities.MasterConnectionInfo = _connectionSource
        IsTimed = AllowTrial
        ExpiryOffset = TrialDuration
        ' This must run last, because the refresh reads the fields set above.
        RefreshLicensingData(True)
    End Sub

    ''' <summary>
    ''' Creates new BravaVio instance.
    ''' </summary>
    ''' <param name="ProductName">Name of the product, used for tagging licensing data</param>
    ''' <param name="Mode">Licensing mode</param>
    ''' <param name="LicenseDuration">Default license duration</param>
    ''' <param name="AllowTrial">Defines whether trial period is allowed</param>
    ''' <param name="TrialDuration">Default trial duration</param>
    Public Sub New(ProductName As String, Mode As LicensingMode, LicenseDuration As TimeSpan, AllowTrial As Boolean, TrialDuration As TimeSpan)
        Try
            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
            DirectCast(WebRequest.DefaultWebProxy.GetType().GetProperty("Proxy", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(WebRequest.DefaultWebProxy, Nothing), WebProxy).UseDefaultCredentials = True
        Catch Err As Exception
        End Try

        Try
            ServicePointManager.Expect100Continue = False
        Catch Err As Exception
        End Try

        Try
            ServicePointManager.CheckCertificateRevocationList = False
            ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificateCallback
        Catch Err As Exception
        End Try

        ' This overload never sets MasterConnectionInfo, so the shared value from an earlier
        ' instance or FrameworkReference stays in force.
        ProductKey = ProductName
        _licensingMode = Mode
        LicenseDuration2 = LicenseDuration
        IsTimed = AllowTrial
        ExpiryOffset = TrialDuration
        RefreshLicensingData(True)
    End Sub

    ''' <summary>
    ''' Creates new BravaVio instance.
    ''' </summary>
    ''' <param name="ProductName">Name of the product, used for tagging licensing data</param>
    ''' <param name="Mode">Licensing mode</param>
    ''' <param name="LicenseDuration">Default license duration</param>
    ''' <param name="Framework">Reference to the custom framework for the license manager</param>
    ''' <param name="AllowTrial">Defines whether trial period is allowed</param>
    ''' <param name="TrialDuration">Default trial duration</param>
    Public Sub New(ProductName As String, Mode As LicensingMode, LicenseDuration As TimeSpan, ByRef Framework As Object, AllowTrial As Boolean, TrialDuration As TimeSpan)
        Try
            WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
            DirectCast(WebRequest.DefaultWebProxy.GetType().GetProperty("Proxy", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(WebRequest.DefaultWebProxy, Nothing), WebProxy).UseDefaultCredentials = True
        Catch Err As Exception
        End Try

        Try
            ServicePointManager.Expect100Continue = False
        Catch Err As Exception
        End Try

        Try
            ServicePointManager.CheckCertificateRevocationList = False
            ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificateCallback
        Catch Err As Exception
        End Try

        ProductKey = ProductName
        _licensingMode = Mode
        LicenseDuration2 = LicenseDuration
        _connectionSource = Framework
        SharedUtilities.MasterConnectionInfo = _connectionSource
        IsTimed = AllowTrial
        ExpiryOffset = TrialDuration
        RefreshLicensingData(True)
    End Sub

    ''' <summary>
    ''' Dynamic reference to Framework object. Kept here for compatibility
    ''' </summary>
    ''' <remarks>Use of strongly-typed Framework object is preferred and this member should be considered deprecated.</remarks>
    Public Property FrameworkReference() As Object
        Get
            ' This returns the shared value, not _connectionSource, so it may hold another
            ' instance's framework.
            Return SharedUtilities.MasterConnectionInfo
        End Get
        Set(value As Object)
            SharedUtilities.MasterConnectionInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Product identifier
    ''' </summary>
    Public Property ProductName() As String
        Get
            Return ProductKey
        End Get
        Set(value As String)
            ProductKey = value
        End Set
    End Property

    ''' <summary>
    ''' Licensing mode, signifies whether serials will be time-limited or perpetual. This affects serial format and restricts other settings.
    ''' </summary>
    Public Property Mode() As LicensingMode
        Get
            Return _licensingMode
        End Get
        Set(value As LicensingMode)
            _licensingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Default duration for the timed lecenses
    ''' </summary>
    Public Property LicenseDuration() As TimeSpan
        Get
            Return LicenseDuration2
        End Get
        Set(value As TimeSpan)
            LicenseDuration2 = value
        End Set
    End Property

    ''' <summary>
    ''' Whether to allow temporary trial licenses of shorter duration
    ''' </summary>
    Public Property AllowTrial() As Boolean
        Get
            Return IsTimed
        End Get
        Set(value As Boolean)
            IsTimed = value
        End Set
    End Property

    ''' <summary>
    ''' Default duration for the temporary trial licenses
    ''' </summary>
    Public Property TrialDuration() As TimeSpan
        Get
            Return ExpiryOffset
        End Get
        Set(value As TimeSpan)
            ExpiryOffset = value
        End Set
    End Property

    Public Function GetLicensingMode() As LicensingMode
        Return Mode
    End Function

    ''' <summary>
    ''' Number of days remaining during trial period
    ''' </summary>
    Public ReadOnly Property TrialDaysLeft() As Integer
        Get
            Dim Days As Integer = 0

            ' When trials are not allowed, this returns 0 without reading local licensing data.
            If Not IsTimed Then
                Return Days
            End If

            Dim licensingDetails As LicensingData = GetLocalLicensingData(LicensingMode.Unknown)

            Dim potentialExpiry As DateTimeOffset = licensingDetails.InstallDate
            ' The trial ends at the install date plus the trial duration stored for that data.
            potentialExpiry = potentialExpiry.Add(licensingDetails.TrialDuration)

            Dim remaining As TimeSpan = New TimeSpan(potentialExpiry.Ticks - DateTime.Now.Ticks)

            ' Floor drops partial days. For example, 10.6 days left gives 10, and 0.4 gives 0. A
            ' negative span such as -0.2 floors to -1, which is clamped to 0 below.
            Days = CInt(Math.Floor(remaining.TotalDays))
            'Return number of days before expiration

            If Days < 0 Then
                Days = 0
            End If

            Return Days
        End Get
    End Property

    ''' <summary>
    ''' Returns the license expiration date that overrides the calculated one.
    ''' </summary>
    Public ReadOnly Property LicenseExpirationOverride() As DateTimeOffset
        Get
            ' Using min date to indicate invalid result
            Dim expiry As DateTimeOffset = DateTimeOffset.MinValue

            If IsLicensed() Then
                ' The data is refreshed before reading so the override reflects the latest
                ' licensing state.
                RefreshLicensingData(False)
                expiry = GetLocalLicensingData(LicensingMode.Unknown).LicenseExpirationOverride
            End If

            Return expiry
        End Get
    End Property

    ''' <summary>
    ''' Returns number of license days until expiration
    ''' </summary>
    Public ReadOnly Property LicenseDaysLeft() As Integer
        Get
            Dim Days As Integer = 0

            ' When not licensed, this returns 0 without refreshing.
            If Not IsLicensed() Then
                Return Days
            End If

            RefreshLicensingData(False)

            Dim licensingDetails As LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
            Dim potentialExpiry As DateTimeOffset = licensingDetails.InstallDate
            potentialExpiry = potentialExpiry.Add(licensingDetails.LicenseDuration)
            Dim remaining As TimeSpan = New TimeSpan(potentialExpiry.Ticks - DateTime.Now.Ticks)

            ' A set override replaces the install-date-plus-duration result entirely, whether it
            ' is earlier or later.
            If Not DateIsNothing(licensingDetails.LicenseExpirationOverride) Then
                potentialExpiry = licensingDetails.LicenseExpirationOverride
                remaining = New TimeSpan(potentialExpiry.Ticks - DateTime.Now.Ticks)
            End If

            Days = CInt(Math.Floor(remaining.TotalDays))

            If Days < 0 Then
                Days = 0
            End If

            Return Days
        End Get
    End Property

    ''' <summary>
    ''' Current serial number
    ''' </summary>
    Public ReadOnly Property Serial() As String
        Get
            Dim serialNumber As String = ""
            Try
                Dim licensingDetails As LicensingData = Nothing
                ' If the local data cannot be read, Serial is still read from Nothing.
                Try
                    licensingDetails = GetLocalLicensingData(LicensingMode.Unknown)
                Catch
                End Try

                ' Any failure here, including reading Serial or CStr, leaves the empty string as the
                ' result.
                serialNumber = CStr(licensingDetails.Serial)
            Catch
            End Try

            Return serialNumber
        End Get
    End Property

    ''' <summary>
    ''' Returns a string containing the name of the object the application is licensed for.
    ''' </summary>
    Public ReadOnly Property LicensedObjectName() As String
        Get
            'Check whether the service is licensed
            If Not IsLicensed() Then
                ' When not licensed, an empty string is returned and GetLicensedObject is never
                ' called.
                Return ""
                'When service is not licensed, exit
            End If
            Return GetLicensedObject()
            'Service returns the name of the licensed object
        End Get
    End Property
End Class
