' Stores and fetches licensing data for the class, sharing the state `_licensingMode`, `Mode` and
' `_connectionSource`. SetLocalLicensingData may first merge the incoming data with what is
' already stored, then XML-serialises and encrypts it. It writes the result to a registry hive or
' to the database, depending on the licensing mode. GetServerLicensingData and
' GetServerLicensingDataForUser call the LanteRia web service and turn its XML reply into
' LicensingData. IsDemoDB lets the per-user lookup skip recognised demo databases. With Option
' Compare Text, every `=` and `<>` string comparison in this file ignores case.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports App.Helpers

Partial Public Class BravaVio

#Region "SetLocalLicensingData"
    ''' <summary>
    ''' ModeOverride chooses only where the data is stored, and Unknown means use `_licensingMode`.
    ''' Whether to merge depends on the `Mode` property instead.
    ''' </summary>
    Private Sub SetLocalLicensingData(ByVal LicenseData As LicensingData, Optional ByVal ModeOverride As LicensingMode = LicensingMode.Unknown)

        Dim RwsAssemblyLocation As String
        Dim CallingMethod As String
        Dim ExistingLicensingData As LicensingData
        Dim OriginalLicensingData As LicensingData
        Dim SaveMode As LicensingMode

        Dim SerialisedLicensingData As String

        ' Registry key path used by every registry case below, built from a fixed string plus the
        ' encoded registry name.
        RwsAssemblyLocation = GetString(4706) & GetEncodedRegistryName()

        CallingMethod = ""
        Try
            ' Frame 1 is the immediate caller. If the lookup fails, CallingMethod stays empty,
            ' which does not match the name checked below, so merging is still allowed.
            CallingMethod = New StackFrame(1).GetMethod.Name
        Catch exMeth As Exception

        End Try

        ' Diagnostic logging happens only on the one machine whose name equals this configured
        ' string.
        If UCase(Environment.MachineName) = GetString(268) Then
            Call CreateEventLog("BravaVio", GetString(5366) & SerializeObjectXML(LicenseData), EventLogEntryType.Information)
        End If

        ' Reads the currently stored data with mode Unknown before anything is overwritten. It
        ' drives both the merge and the lost-serial warning.
        ExistingLicensingData = GetLocalLicensingData(LicensingMode.Unknown)
        ' Keeps the caller's object before LicenseData may be replaced by the combined result, so
        ' the warning below can log incoming, existing and final data separately.
        OriginalLicensingData = LicenseData

        ' Calls from the method named by this string skip merging. Otherwise, in either ACT user
        ' mode, the new data is combined with the stored data, with the new data first in the
        ' array.
        If UCase(CallingMethod) <> GetString(5436) Then
            If Mode = LicensingMode.PerpetualACTUserLicense Or Mode = LicensingMode.TimedACTUserLicense Then
                LicenseData = CombineLicensingData(New LicensingData() {LicenseData, ExistingLicensingData})
            End If
        End If

        ' Raises a warning when a stored serial would be replaced by data with a blank serial. A
        ' logging failure is swallowed so the save still goes ahead.
        If Len(Trim(GStr(ExistingLicensingData.Serial))) > 0 And Len(Trim(GStr(LicenseData.Serial))) = 0 Then
            Try
                Call CreateEventLog("BravaVio", GetString(5480) & ExistingLicensingData.Serial & GetString(5544) & SerializeObjectXML(ExistingLicensingData) & GetString(5722) & SerializeObjectXML(OriginalLicensingData) & GetString(5750) & SerializeObjectXML(LicenseData), EventLogEntryType.Warning)
            Catch exLog As Exception

            End Try
        End If

        SaveMode = _licensingMode
        If ModeOverride <> LicensingMode.Unknown Then SaveMode = ModeOverride

        If UCase(Environment.MachineName) = GetString(268) Then
            Call CreateEventLog("BravaVio", GetString(5788) & SerializeObjectXML(LicenseData), EventLogEntryType.Information)
        End If

        ' Every storage case receives this same encrypted XML string.
        SerialisedLicensingData = SharedUtilities.Encrypt(SerializeObjectXML(LicenseData), True)

        ' Machine modes write the "Certificate" value under LocalMachine, and Windows-user modes
        ' write it under CurrentUser. ACT-user and DB modes go through SetDBLicenseData. Unknown
        ' or any other mode writes nothing.
        Select Case SaveMode

            Case LicensingMode.PerpetualMachineSerial
                SharedUtilities.WriteRegStr(Microsoft.Win32.RegistryHive.LocalMachine, RwsAssemblyLocation, "Certificate", SerialisedLicensingData, False)

            Case LicensingMode.PerpetualWindowsUserSerial
                SharedUtilities.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RwsAssemblyLocation, "Certificate", SerialisedLicensingData, False)

            Case LicensingMode.PerpetualACTUserLicense
                SetDBLicenseData(SerialisedLicensingData)

            Case LicensingMode.TimedDBLicense
                SetDBLicenseData(SerialisedLicensingData)

            Case LicensingMode.TimedMachineLicense
                SharedUtilities.WriteRegStr(Microsoft.Win32.RegistryHive.LocalMachine, RwsAssemblyLocation, "Certificate", SerialisedLicensingData, False)

                Dim SyncRes As Integer = 1

            Case LicensingMode.TimedACTUserLicense
                SetDBLicenseData(SerialisedLicensingData)

            Case LicensingMode.TimedWindowsUserLicense
                SharedUtilities.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RwsAssemblyLocation, "Certificate", SerialisedLicensingData, False)

        End Select

    End Sub
#End Region

#Region "GetServerLicensingData"

    ''' <summary>
    ''' Returns Nothing when offline. With a blank serial it builds demo data locally without
    ''' contacting the server; otherwise it queries the web service. Any exception that escapes is
    ''' rethrown as a new Exception that embeds the original message.
    ''' </summary>
    Private Function GetServerLicensingData(ByVal Serial As String, ByVal LicensedProduct As String, Optional ByVal ReturnAllLicensedObjects As Boolean = True) As LicensingData
        Dim Response As WebServiceResponse
        Dim LiccData As LicensingData

        LiccData = Nothing
        Try

            If IsOnline() Then

                ' A whitespace-only serial also counts as blank here.
                If Len(Trim(Serial)) = 0 Then
                    ' ... Set demo data
                    LiccData = New LicensingData
                    LiccData.LicensedProduct = LicensedProduct
                    LiccData.TrialDuration = ExpiryOffset
                    LiccData.LicenseDuration = LicenseDuration2
                    LiccData.AllowTrial = IsTimed
                    LiccData.Type = _licensingMode

                Else
                    ' Online
                    Dim K As New LanteRia.LanteRia
                    Dim XMLReply As String

                    ' Refreshes the token before the service call.
                    Call RefreshToken()

                    Dim strLicensedConnectionString As String = ""

                    Try

                        ' For database-backed modes on SQL Server, a master-database segment is
                        ' appended to ClientIdentifier. Any error here leaves the segment empty.
                        If Mode = LicensingMode.TimedACTUserLicense Or Mode = LicensingMode.PerpetualACTUserLicense Or Mode = LicensingMode.TimedDBLicense Then

                            If _connectionSource IsNot Nothing Then

                                If CBool(_connectionSource.IsSqlServerConnection) Then
                                    strLicensedConnectionString = GetString(3708) & GetMasterDBName() & GetString(3714)
                                End If

                            End If

                        End If

                    Catch exError As Exception

                    End Try

                    ' With the default True, the segment is dropped, so the server receives only
                    ' ClientIdentifier.
                    If ReturnAllLicensedObjects Then
                        strLicensedConnectionString = ""
                    End If

                    Try
                        XMLReply = K.GetLicensingData(Serial, LicensedProduct, GetString(936), ClientIdentifier & strLicensedConnectionString)

                        ' The reply is classified by marker substring. One marker means a
                        ' WebServiceResponse envelope, and a non-empty ErrorMessage in it throws
                        ' into the fallback below. An envelope without an error, or a reply with
                        ' neither marker, leaves the result Nothing.
                        If XMLReply.Contains(GetString(2542)) Then
                            Dim XmlSer As New XmlSerializer(GetType(WebServiceResponse))
                            Response = XmlSer.Deserialize(StringToStream(XMLReply))

                            If Len(Trim(Response.ErrorMessage)) > 0 Then
                                Throw New Exception(GetString(2582) & Serial & GetString(2726) & Response.ErrorMessage)
                            End If

                        ElseIf XMLReply.Contains(GetString(5860)) Then

                            If UCase(Environment.MachineName) = GetString(268) Then
                                Call CreateEventLog("BravaVio", GetString(5890) & XMLReply, EventLogEntryType.Information)
                            End If

                            Dim XmSer As New XmlSerializer(GetType(LicensingData))
                            LiccData = XmSer.Deserialize(StringToStream(XMLReply))

                        End If

                    Catch ex As Exception

                        ' Any failure in the call or parsing retries through
                        ' GetServerLicensingDataManual with the same arguments.
                        LiccData = GetServerLicensingDataManual(Serial, LicensedProduct, ReturnAllLicensedObjects)
                    End Try
                End If
            End If

        Catch ex As Exception
            Throw New Exception(GetString(5938) & ex.Message & GetString(6068))
        End Try

        Return LiccData

    End Function


#End Region

#Region "GetServerLicensingDataForUser"

    ''' <summary>
    ''' Identifies the user from the connection rather than a serial. Returns Nothing when offline,
    ''' when the source is not SQL Server, for a demo database, when company or master name is
    ''' blank, or on any error. Its outer catch means it never throws.
    ''' </summary>
    Private Function GetServerLicensingDataForUser() As LicensingData
        Dim LiccData As LicensingData

        LiccData = Nothing
        Try
            If IsOnline() Then

                'Online
                Dim K As New LanteRia.LanteRia
                Dim XMLReply As String

                Call RefreshToken()

                Dim strUserCompany As String = ""
                Dim strMasterDBName As String = ""

                Try
                    If Not _connectionSource Is Nothing Then
                        If CBool(_connectionSource.IsSqlServerConnection) Then
                            If Not IsDemoDB() Then
                                strMasterDBName = GetMasterDBName()
                                GetMasterMachineName()
                                ' Reads the company by late binding: the property named by
                                ' GetString(3226) on the connection source, then the property
                                ' named by GetString(3252) on that result, upper-cased.
                                strUserCompany = UCase(CallByName(CallByName(_connectionSource, GetString(3226), CallType.Get), GetString(3252), CallType.Get).ToString())
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try


                ' Both values are required; if either is blank, the service is not called.
                If Len(Trim(strUserCompany)) > 0 And Len(Trim(strMasterDBName)) > 0 Then

                    Try
                        XMLReply = K.GetLicensingDataForUser(strUserCompany, strMasterDBName, ProductKey, GetString(936), ClientIdentifier)

                        ' Only a LicensingData reply is parsed here; an error envelope is ignored
                        ' and the result stays Nothing.
                        If XMLReply.Contains(GetString(5860)) Then

                            If UCase(Environment.MachineName) = GetString(268) Then
                                Call CreateEventLog("BravaVio", GetString(5890) & XMLReply, EventLogEntryType.Information)
                            End If

                            Dim XmlSer As New XmlSerializer(GetType(LicensingData))
                            LiccData = XmlSer.Deserialize(StringToStream(XMLReply))

                        End If

                    Catch ex As Exception
                        ' Service failures are logged with their stack trace and leave the result
                        ' Nothing.
                        Call CreateEventLog("BravaVio", GetString(6400) & ex.Message & GetString(260) & ex.StackTrace, EventLogEntryType.Error)
                    End Try

                End If

            End If

        Catch ex As Exception

        End Try
        Return LiccData

    End Function
#End Region


    ''' <summary>
    ''' Returns True only when the session's CONTEXT_INFO, read as text, equals the fixed value and
    ''' the database name contains both configured substrings. A missing connection source, a
    ''' non-SQL Server source or any exception gives False.
    ''' </summary>
    Private Function IsDemoDB() As Boolean

        Dim boolTestDB As Boolean = False

        Try

            If _connectionSource IsNot Nothing AndAlso CBool(_connectionSource.IsSqlServerConnection) Then

                Dim cTest As New SqlConnection(GetConnectionString(_connectionSource))
                If cTest.State <> ConnectionState.Open Then
                    cTest.Open()
                End If

                Dim strTestVal As String = ""

                Try
                    ' A failing query leaves strTestVal empty, which cannot match the fixed value.
                    strTestVal = GStr(New SqlCommand("SELECT CONVERT(VARCHAR(MAX), CONTEXT_INFO())", cTest).ExecuteScalar())

                Catch ex As Exception
                End Try

                ' The `=` comparison ignores case under Option Compare Text, but String.Contains
                ' on the database name is case-sensitive.
                If (strTestVal = "DOIUSDI73UDSA") AndAlso (cTest.Database.Contains(GetString(6614)) And cTest.Database.Contains(GetString(6624))) Then
                    boolTestDB = True
                End If

                cTest.Close()

            End If

        Catch ex As Exception

        End Try

        Return boolTestDB

    End Function

End Class
