Imports Xunit

''' <summary>
''' One test per use of BravaVio, as a caller uses it. The local licensing store is
''' named from hidden strings (empty here), so every read or write of it throws: those tests pin
''' the error. IsOnline calls wininet.dll, which Mono lacks.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Drives BravaVio as a caller would, each test through NewLicence, which starts the shared
    ''' local licence server once and points the library at it. Calls that read or write the local
    ''' licensing store are expected to fail inside MoveLegacyLicensingData, checked by
    ''' AssertStoreError. Calls that go online first are expected to fail on wininet.dll, while
    ''' RegisterSerial reaches the server, whose answers are logged in Calls. Calls is shared by all
    ''' tests, so each one either clears it or records its count before acting.
    ''' </summary>
    Private Const Mode As BravaVio.LicensingMode = BravaVio.LicensingMode.TimedWindowsUserLicense

    Private Shared Sub AssertStoreError(ByVal ex As Exception)
        ' MoveLegacyLicensingData rethrows the ArgumentException of .Replace("", "") with a hidden message.
        Assert.Equal("", ex.Message)
        ' Checking the throwing method keeps an unrelated exception with the same message from
        ' passing.
        Assert.Equal("MoveLegacyLicensingData", ex.TargetSite.Name)
    End Sub

    <Fact>
    Public Sub CreateForProductAndMode_TrialRecordNotWritten()
        Dim licence As BravaVio = NewLicence(Mode)
        Assert.Equal("PrinoLio", licence.ProductName)
        Assert.Equal(Mode, licence.Mode)
        AssertStoreError(Assert.Throws(Of Exception)(Function() licence.GetLicensingData()))
    End Sub

    <Fact>
    Public Sub LicenceState_NotLicensed_TrialUnreadable()
        Dim licence As BravaVio = NewLicence(Mode)
        ' With no serial registered, these properties return defaults without touching the store;
        ' only the trial queries below read it and throw.
        Assert.False(licence.IsLicensed())
        Assert.Equal(0, licence.LicenseDaysLeft)
        Assert.Equal(DateTimeOffset.MinValue, licence.LicenseExpirationOverride)
        Assert.False(licence.NeedsRefresh())
        Assert.Equal("", licence.Serial)
        Assert.Equal("", licence.LicensedObjectName)
        AssertStoreError(Assert.Throws(Of Exception)(Function() licence.TrialDaysLeft))
        AssertStoreError(Assert.Throws(Of Exception)(Function() licence.IsWithinTrialPeriod()))
    End Sub

    <Fact>
    Public Sub LookUpKey_EndsInOnlineCheck()
        Dim licence As BravaVio = NewLicence(Mode)
        Dim before As Integer = Calls.Count
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() licence.GetLicensingDataForSerial("MADE-UP-KEY-1234"))
        Assert.Contains("wininet.dll", ex.Message)
        ' An unchanged count shows the lookup failed before any request reached the server.
        Assert.Equal(before, Calls.Count)
    End Sub

    <Fact>
    Public Sub RegisterKey_RefusedByServer()
        Dim licence As BravaVio = NewLicence(Mode)
        Dim data As New BravaVio.LicensingData With {.Serial = "MADE-UP-KEY-1234", .NumberOfLicenses = 1, .Type = Mode}
        data.LicensedObjects.Add(New BravaVio.LicensedObject(licence.GetLicensedObjectType(), licence.GetLicensedObjectName(), licence.GetLicensedObject(), "", Environment.MachineName, "", False, DateTimeOffset.Now))
        ' Cleared so that only this registration's requests remain to be matched.
        Calls.Clear()
        Assert.False(licence.RegisterSerial(data))
        ' The server logs the object ID that was sent, and RegisterSerial returns False when the
        ' request is refused.
        Assert.Contains(Calls, Function(c) c.StartsWith("UpdateLicensingData2 ActivatingObject=" & licence.GetLicensedObject()) AndAlso c.EndsWith("-> refused"))
    End Sub

    ' A key in the "QCS" series is cleaned of substrings held in the hidden table: .Replace("", "") throws.
    <Fact>
    Public Sub RegisterQcsKey_EndsInHiddenStrings()
        Dim licence As BravaVio = NewLicence(Mode)
        Dim data As New BravaVio.LicensingData With {.Serial = "QCS-1234", .NumberOfLicenses = 1, .Type = Mode}
        Calls.Clear()
        Assert.Throws(Of ArgumentException)(Function() licence.RegisterSerial(data))
        ' The throw comes before any request, so the server logs nothing.
        Assert.Empty(Calls)
    End Sub

    <Fact>
    Public Sub ApplyRenewalCode_EndsInStoreError()
        Dim licence As BravaVio = NewLicence(Mode)
        AssertStoreError(Assert.Throws(Of Exception)(Function() licence.ApplyRenewalCode("RENEW-1")))
    End Sub

    <Fact>
    Public Sub Unregister_EndsInOnlineCheck()
        Dim licence As BravaVio = NewLicence(Mode)
        ' Unregister goes online before anything else, so a missing wininet.dll ends it.
        Assert.Throws(Of DllNotFoundException)(Function() licence.Unregister())
    End Sub

    <Fact>
    Public Sub LocalData_ObjectOfTheWindowsUser()
        Dim licence As BravaVio = NewLicence(Mode)
        Dim user As String = Environment.UserDomainName & "\" & Environment.UserName
        Assert.Equal(user, licence.GetLicensedObject())
        Assert.Equal(user, licence.GetLicensedObjectName())
        Assert.Equal(BravaVio.LicensedObjectType.WindowsUser, licence.GetLicensedObjectType())
        ' The refresh itself does not throw here, but a later read of the store still fails.
        licence.RefreshLicensingData(True)
        AssertStoreError(Assert.Throws(Of Exception)(Function() licence.GetLicensingData()))
    End Sub
End Class
