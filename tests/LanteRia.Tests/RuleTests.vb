Imports Xunit

''' <summary>
''' The rules the jobs rest on: the licence decision (which licensed objects count), the trial
''' days, LicensedObjectList.Add, and LicensingData serialisation and encryption.
''' </summary>
Public Class RuleTests
    Private Const Mode As BravaVio.LicensingMode = BravaVio.LicensingMode.TimedWindowsUserLicense

    Private Shared Function Record(ByVal Serial As String, ByVal Count As Integer, ByVal ParamArray Objects() As BravaVio.LicensedObject) As BravaVio.LicensingData
        Dim data As New BravaVio.LicensingData With {.Serial = Serial, .NumberOfLicenses = Count, .Type = Mode}
        For Each o As BravaVio.LicensedObject In Objects
            data.LicensedObjects.Add(o)
        Next
        Return data
    End Function

    ' IsLicensed and CombineLicensingData count an object only when its ID (any case) is this
    ' licence's object, its type is the mode's and it is not disabled.
    <Theory>
    <InlineData(BravaVio.LicensedObjectType.WindowsUser, False, False, True)>
    <InlineData(BravaVio.LicensedObjectType.WindowsUser, False, True, True)>
    <InlineData(BravaVio.LicensedObjectType.Machine, False, False, False)>
    <InlineData(BravaVio.LicensedObjectType.WindowsUser, True, False, False)>
    Public Sub LicenceDecision_CountsOnlyThisEnabledObjectOfTheModesType(ByVal Type As BravaVio.LicensedObjectType, ByVal Disabled As Boolean, ByVal UpperCaseId As Boolean, ByVal Licensed As Boolean)
        Dim licence As BravaVio = NewLicence(Mode)
        Dim id As String = licence.GetLicensedObject()
        If UpperCaseId Then id = id.ToUpper
        Dim merged As BravaVio.LicensingData = licence.CombineLicensingData({Record("AB-1", 2, New BravaVio.LicensedObject(Type, "me", id, "", "", "", Disabled, DateTimeOffset.Now))})
        Assert.Equal(If(Licensed, "AB-1", ""), merged.Serial)
        Assert.Equal(If(Licensed, 2, 0), merged.NumberOfLicenses)
        Assert.Equal(If(Licensed, 1, 0), merged.LicensedObjects.Count)
    End Sub

    <Fact>
    Public Sub CombineLicensingData_MergesEachSerialOnceAndAddsTheirCounts()
        Dim licence As BravaVio = NewLicence(Mode)
        Dim mine As New BravaVio.LicensedObject(BravaVio.LicensedObjectType.WindowsUser, "me", licence.GetLicensedObject(), "", "", "", False, DateTimeOffset.Now)
        Dim first As BravaVio.LicensingData = Record("AB-1", 2, mine)
        Dim second As BravaVio.LicensingData = Record("ab1", 3, mine)
        Dim third As BravaVio.LicensingData = Record("CD-2", 1)
        third.TrialDuration = TimeSpan.FromDays(90)
        Dim merged As BravaVio.LicensingData = licence.CombineLicensingData({first, second, third})
        Assert.Equal("AB-1;CD-2", merged.Serial)
        Assert.Equal(3, merged.NumberOfLicenses)
        Assert.Single(merged.LicensedObjects)
        Assert.Equal(TimeSpan.FromDays(90), merged.TrialDuration)
    End Sub

    <Fact>
    Public Sub TrialDaysLeft_NoTrialAllowed_ZeroWithoutReadingTheStore()
        Assert.Equal(0, NewLicence(Mode, AllowTrial:=False).TrialDaysLeft)
    End Sub

    <Fact>
    Public Sub LicensedObjectListAdd_SkipsSameIdNameAndDatabaseInAnyCase()
        Dim list As New BravaVio.LicensedObjectList
        list.Add(New BravaVio.LicensedObject(BravaVio.LicensedObjectType.Database, "Sales", "id-1", "CRM", "", "", False, DateTimeOffset.Now))
        list.Add(New BravaVio.LicensedObject(BravaVio.LicensedObjectType.Database, "SALES", "ID-1", "crm", "", "", False, DateTimeOffset.Now))
        list.Add(New BravaVio.LicensedObject(BravaVio.LicensedObjectType.Database, "Sales", "id-1", "Other", "", "", False, DateTimeOffset.Now))
        Assert.Equal(2, list.Count)
    End Sub

    ' With a framework set, an ACT user object asks it a member whose name is hidden: CallByName
    ' with "" throws and the object is not added.
    <Fact>
    Public Sub LicensedObjectListAdd_ActUserWithFramework_EndsInHiddenMemberName()
        Dim licence As BravaVio = NewLicence(Mode)
        Dim list As New BravaVio.LicensedObjectList
        licence.FrameworkReference = New Object
        Try
            Assert.Throws(Of MissingMemberException)(Sub() list.Add(New BravaVio.LicensedObject With {.ID = "7", .Name = "Chris", .Type = BravaVio.LicensedObjectType.User}))
        Finally
            licence.FrameworkReference = Nothing
        End Try
        Assert.Empty(list)
    End Sub

    ' The store keeps the licensing data's XML encrypted and hex-encoded; what is written decrypts back.
    <Fact>
    Public Sub LicensingData_EncryptedForTheStore_DecryptsBack()
        Dim licence As BravaVio = NewLicence(Mode)
        Dim xml As String = licence.SerializeObjectXML(Record("AB-1", 2))
        Dim stored As String = App.Helpers.SharedUtilities.Encrypt(xml, True)
        Assert.DoesNotContain("AB-1", stored)
        Assert.Equal(xml, App.Helpers.SharedUtilities.Decrypt(stored, True))
    End Sub
End Class
