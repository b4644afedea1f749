Option Compare Text

Imports System.Xml.Serialization
Imports System.Text
Imports Microsoft.Win32
Imports App.Helpers

Partial Public Class BravaVio


#Region "DB Serial management"

#Region "Low-level"
    ''' <summary>
    ''' Set the licensing Data to the database
    ''' </summary>
    Friend Function SetDBLicenseData(ByVal EncryptedData As String) As String
        ' Each ExecuteNonQuery row count is converted to text and kept here, so the function
        ' returns the last statement's count. It returns empty text if no statement ran or if any
        ' step failed.
        Dim errorsResults As String = ""
        Try
            Dim sqlConnection As New SqlClient.SqlConnection(GetConnectionString(_connectionSource))
            sqlConnection.Open()

            ' Only the three database-backed modes write anything. For any other mode the
            ' connection is just opened and closed.
            Select Case _licensingMode
                Case LicensingMode.TimedDBLicense, LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense

                    ' The base table name is a resource prefix plus the product's registry name.
                    Dim TableName As String = GetString(3402) & GetRegistryName(ProductKey)
                    Dim SerialsList As New Generic.List(Of String)
                    Dim aSerial As String = TableName
                    ' In the ACT user modes, the target name becomes the base name plus a
                    ' separator plus the upper-cased value of a nested property of the connection
                    ' source. This gives a per-user entry.
                    If (_licensingMode = LicensingMode.TimedACTUserLicense Or _licensingMode = LicensingMode.PerpetualACTUserLicense) AndAlso _connectionSource IsNot Nothing Then aSerial = aSerial & GetString(456) & CallByName(CallByName(_connectionSource, GetString(3226), CallType.Get), GetString(3252), CallType.Get).ToString.ToUpper

                    SerialsList.Add(aSerial)
                    If _licensingMode = (LicensingMode.TimedACTUserLicense Or _licensingMode = LicensingMode.PerpetualACTUserLicense) Then
                        Dim xmls As New XmlSerializer(GetType(LicensingData))
                        Dim LicData As LicensingData = CType(xmls.Deserialize(New IO.StringReader(SharedUtilities.Decrypt(EncryptedData, True))), LicensingData)
                        For i As Integer = 0 To LicData.LicensedObjects.Count - 1
                            ' Contains keeps the list free of duplicate names when several
                            ' licensed objects share an ID.
                            If Not SerialsList.Contains(TableName & GetString(456) & LicData.LicensedObjects(i).ID.ToUpper) Then SerialsList.Add(TableName & GetString(456) & LicData.LicensedObjects(i).ID.ToUpper)
                        Next
                    End If

                    Try
                        ' The base table is dropped first. The error is ignored, for example when
                        ' the table does not exist yet.
                        Dim sqlCmdTableDrop As New SqlClient.SqlCommand(GetString(3900) & TableName & GetString(3606), sqlConnection)
                        Call sqlCmdTableDrop.ExecuteNonQuery()
                    Catch Ex As Exception
                    End Try

                    Dim sqlCmdTableExists As Boolean = False

                    ' Each name in the list gets the same encrypted data. The data has one
                    ' resource string replaced by another before it is spliced into the SQL text.
                    For i As Integer = 0 To SerialsList.Count - 1


                        aSerial = SerialsList(i)
                        sqlCmdTableExists = False

                        Try
                            ' If the existence query fails, the table is treated as missing and
                            ' the creation path runs.
                            sqlCmdTableExists = CBool(New SqlClient.SqlCommand(GetString(3986) & aSerial & GetString(4114), sqlConnection).ExecuteScalar())
                        Catch Ex As Exception
                        End Try
                        ' A missing table is created with the data and the connection source's
                        ' nested property value. An existing one receives a statement keyed by the
                        ' same name.
                        If sqlCmdTableExists = False Then
                            Try
                                Dim CreationSQL As String = GetString(4122) & aSerial & GetString(4330) & EncryptedData.Replace(GetString(4344), GetString(4350)) & _
                                                            GetString(4358) & CallByName(CallByName(_connectionSource, GetString(3226), CallType.Get), GetString(3252), CallType.Get).ToString & GetString(4370)
                                errorsResults = New SqlClient.SqlCommand(CreationSQL, sqlConnection).ExecuteNonQuery()
                            Catch Ex As Exception
                            End Try
                        Else
                            Try
                                Dim InsertSQL As String = GetString(4406) & EncryptedData.Replace(GetString(4344), GetString(4350)) & GetString(4502) & _
                                                          CallByName(CallByName(_connectionSource, GetString(3226), CallType.Get), GetString(3252), CallType.Get).ToString & GetString(4540) & aSerial & GetString(4344)
                                errorsResults = New SqlClient.SqlCommand(InsertSQL, sqlConnection).ExecuteNonQuery()
                            Catch Ex As Exception
                            End Try
                        End If
                    Next


                    ' After the loop, aSerial holds the last name in the list. It differs from the
                    ' base name only in the per-user modes, and then one more statement runs
                    ' against the base table if that table exists.
                    If TableName <> aSerial Then
                        sqlCmdTableExists = False
                        Try
                            sqlCmdTableExists = CBool(New SqlClient.SqlCommand(GetString(3986) & TableName & GetString(4114), sqlConnection).ExecuteScalar())
                        Catch Ex As Exception
                        End Try

                        If sqlCmdTableExists = True Then
                            Try
                                errorsResults = New SqlClient.SqlCommand(GetString(4626) & TableName & GetString(4344), sqlConnection).ExecuteNonQuery()
                            Catch Ex As Exception
                            End Try
                        End If

                    End If

            End Select

            sqlConnection.Close()
        Catch Ex As Exception
        End Try
        Return errorsResults
    End Function
#End Region

#Region "User"
    Friend Function GetLocalLicensingData(Optional ByVal ModeOverride As LicensingMode = LicensingMode.Unknown) As LicensingData


        Dim RegKey As String
        ' The legacy registry value must be moved before the new key is read. This call sits
        ' outside the Try, so its exception reaches the caller instead of being logged here.
        MoveLegacyLicensingData()
        RegKey = GetString(4706) & GetEncodedRegistryName()

        Try
            Dim SerialNumber As String = ""
            Dim ALicData As LicensingData = Nothing
            Dim MyMode As LicensingMode = _licensingMode
            ' Unknown means no override, and the instance's own mode is used.
            If ModeOverride <> LicensingMode.Unknown Then MyMode = ModeOverride

            Try
                ' Machine modes read from LocalMachine and Windows-user modes from CurrentUser,
                ' both under the same key and value name. The three database modes read through
                ' GetDBLicenseData.
                Select Case MyMode
                    Case LicensingMode.PerpetualMachineSerial
                        SerialNumber = ReadRegStr(RegistryHive.LocalMachine, RegKey, GetString(4784))

                    Case LicensingMode.PerpetualWindowsUserSerial
                        SerialNumber = ReadRegStr(RegistryHive.CurrentUser, RegKey, GetString(4784))

                    Case LicensingMode.TimedMachineLicense
                        SerialNumber = ReadRegStr(RegistryHive.LocalMachine, RegKey, GetString(4784))

                    Case LicensingMode.TimedWindowsUserLicense
                        SerialNumber = ReadRegStr(RegistryHive.CurrentUser, RegKey, GetString(4784))

                    Case LicensingMode.TimedACTUserLicense
                        SerialNumber = GetDBLicenseData()
                    Case LicensingMode.PerpetualACTUserLicense
                        SerialNumber = GetDBLicenseData()
                    Case LicensingMode.TimedDBLicense
                        SerialNumber = GetDBLicenseData()
                End Select

            Catch Ex As Exception
                ' A read failure is logged, and SerialNumber stays empty, so the fallback paths
                ' below run.
                CreateEventLog("BravaVio", GetString(4796) & Ex.Message & GetString(260) & Ex.StackTrace, EventLogEntryType.Error)
            End Try


            ' The fallback runs only for timed products when nothing was found. CheckMode is
            ' fixed, so only the CurrentUser registry branch of this Select is reached.
            If SerialNumber.Trim.Length = 0 And IsTimed Then
                ' not found in the Current Machine/User Settings
                ' Try the Machine/Current User settings
                Dim CheckMode As LicensingMode = LicensingMode.TimedWindowsUserLicense

                Try
                    Select Case CheckMode
                        Case LicensingMode.PerpetualMachineSerial
                            SerialNumber = ReadRegStr(RegistryHive.LocalMachine, RegKey, GetString(4784))

                        Case LicensingMode.PerpetualWindowsUserSerial
                            SerialNumber = ReadRegStr(RegistryHive.CurrentUser, RegKey, GetString(4784))
                        Case LicensingMode.TimedMachineLicense
                            SerialNumber = ReadRegStr(RegistryHive.LocalMachine, RegKey, GetString(4784))
                        Case LicensingMode.TimedWindowsUserLicense
                            SerialNumber = ReadRegStr(RegistryHive.CurrentUser, RegKey, GetString(4784))
                        Case LicensingMode.TimedACTUserLicense
                            SerialNumber = GetDBLicenseData()
                        Case LicensingMode.PerpetualACTUserLicense
                            SerialNumber = GetDBLicenseData()
                        Case LicensingMode.TimedDBLicense
                            SerialNumber = GetDBLicenseData()
                        Case Else

                    End Select

                Catch Ex As Exception
                    CreateEventLog("BravaVio", GetString(4942) & Ex.Message & GetString(260) & Ex.StackTrace, EventLogEntryType.Error)
                End Try

                ' Still nothing found, so a fresh trial record dated now is built. It is saved
                ' unless the immediate caller's upper-cased method name (stack frame 1) equals
                ' resource string 5088. The value is then read again from the store that matches
                ' its type.
                If SerialNumber.Trim.Length = 0 Then
                    ALicData = New LicensingData
                    ALicData.Type = CheckMode
                    ALicData.AllowTrial = IsTimed
                    ALicData.InstallDate = DateTimeOffset.Now
                    ALicData.TrialDuration = ExpiryOffset
                    ALicData.LicensedProduct = ProductKey

                    If New StackFrame(1).GetMethod.Name.ToString.ToUpper <> GetString(5088) Then
                        Call Me.SetLocalLicensingData(ALicData, ALicData.Type)
                    End If

                    ' the check on the license mode should include the perpetual serial modes
                    Select Case ALicData.Type

                        Case LicensingMode.PerpetualMachineSerial
                            SerialNumber = ReadRegStr(RegistryHive.LocalMachine, RegKey, GetString(4784))
                        Case LicensingMode.PerpetualWindowsUserSerial
                            SerialNumber = ReadRegStr(RegistryHive.CurrentUser, RegKey, GetString(4784))

                        Case LicensingMode.TimedMachineLicense
                            SerialNumber = ReadRegStr(RegistryHive.LocalMachine, RegKey, GetString(4784))

                        Case LicensingMode.TimedWindowsUserLicense
                            SerialNumber = ReadRegStr(RegistryHive.CurrentUser, RegKey, GetString(4784))

                        Case LicensingMode.TimedDBLicense
                            SerialNumber = GetDBLicenseData()

                        Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                            SerialNumber = GetDBLicenseData()
                    End Select
                End If
            End If

            ' Stored text is decrypted and deserialized. Undecryptable or malformed data throws,
            ' and the outer Catch turns that into Nothing.
            If CInt(SerialNumber.Trim.Length) > 0 Then

                Dim ADecryptedSerial As String = SharedUtilities.Decrypt(SerialNumber, True)
                Dim xmls As New XmlSerializer(GetType(LicensingData))
                ALicData = CType(xmls.Deserialize(New IO.StringReader(ADecryptedSerial)), LicensingData)
            Else
                ' Default record for a non-timed product, or one with nothing stored. It takes the
                ' effective mode and is saved with Unknown as the mode argument, under the same
                ' caller-name check as above.
                ALicData = New LicensingData
                ALicData.AllowTrial = IsTimed
                ALicData.InstallDate = DateTimeOffset.Now
                ALicData.TrialDuration = ExpiryOffset
                ALicData.LicensedProduct = ProductKey

                ALicData.Type = MyMode

                If New StackFrame(1).GetMethod.Name.ToString.ToUpper <> GetString(5088) Then
                    Call SetLocalLicensingData(ALicData, LicensingMode.Unknown)
                End If
            End If

            ' This check uses the Mode property rather than MyMode. For the ACT user modes, the
            ' record is passed through CombineLicensingData as a two-element array holding the
            ' same record twice.
            If Mode = LicensingMode.PerpetualACTUserLicense Or Mode = LicensingMode.TimedACTUserLicense Then
                ALicData = CombineLicensingData(New LicensingData() {ALicData, ALicData})
            End If

            Return ALicData
        Catch Ex As Exception
            ' Callers must handle Nothing, because any failure after the migration step ends here.
            CreateEventLog("BravaVio", GetString(5134) & Ex.Message & GetString(260) & Ex.StackTrace, EventLogEntryType.Error)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Support routines"
    Private Function GetEncodedRegistryName() As String
        ' The product's registry name is encoded as UTF-8 bytes, then as Base64, and every
        ' occurrence of one resource string is removed from the result.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(GetRegistryName(ProductKey))).Replace(GetString(5242), "")
    End Function

    Private Sub MoveLegacyLicensingData()
        Try
            Dim OldRegKeyName As String = ""
            Dim NewRegKeyName As String = ""
            Dim ARegKey As RegistryKey = Nothing
            ' CurrentUser is the default hive. It applies to the database modes, which have no
            ' case in the Select below.
            Dim Hive As RegistryHive = RegistryHive.CurrentUser

            OldRegKeyName = GetString(5248) & GetRegistryName(ProductKey)
            NewRegKeyName = GetString(4706) & GetEncodedRegistryName()

            Select Case _licensingMode

                Case LicensingMode.PerpetualMachineSerial
                    Hive = RegistryHive.LocalMachine

                Case LicensingMode.PerpetualWindowsUserSerial
                    Hive = RegistryHive.CurrentUser

                Case LicensingMode.TimedMachineLicense
                    Hive = RegistryHive.LocalMachine

                Case LicensingMode.TimedWindowsUserLicense
                    Hive = RegistryHive.CurrentUser

            End Select

            Select Case Hive
                Case RegistryHive.ClassesRoot
                    ARegKey = Registry.ClassesRoot
                Case RegistryHive.CurrentUser
                    ARegKey = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    ARegKey = Registry.LocalMachine
                Case RegistryHive.Users
                    ARegKey = Registry.Users
                Case RegistryHive.PerformanceData
                    ARegKey = Registry.PerformanceData
                Case RegistryHive.CurrentConfig
                    ARegKey = Registry.CurrentConfig
                Case RegistryHive.DynData
                    ARegKey = Registry.PerformanceData
            End Select

            ' The legacy value is moved only when the old subkey exists: the new subkey is created
            ' if needed, the value is written, and then the old subkey is deleted.
            If OldRegKeyExists(ARegKey) Then
                Dim OldKeyValue As String
                Dim NewKey As RegistryKey
                OldKeyValue = GetOldKeyValue(ARegKey)

                If NewRegKeyExists(ARegKey) = False Then
                    NewKey = ARegKey.CreateSubKey(NewRegKeyName)
                    NewKey.Close()
                End If
                ' DeleteSubKey throws if the old key has child keys. Like any other error here,
                ' that surfaces as the generic exception below, and the original detail is lost.
                ARegKey.OpenSubKey(NewRegKeyName, True).SetValue(GetString(4784), OldKeyValue, RegistryValueKind.String)
                ARegKey.DeleteSubKey(OldRegKeyName)
            End If

        Catch MoveLegacyLicensingDataError As Exception
            Throw New Exception(GetString(5290))
        End Try
    End Sub

    ''' <summary>
    ''' Returns empty text when the legacy subkey or its value is missing, so the migration then
    ''' writes an empty value.
    ''' </summary>
    Private Function GetOldKeyValue(ByVal Key As RegistryKey) As String
        Dim ARegKey As RegistryKey = Nothing

        Dim OldKeyValue As String = ""
        ARegKey = Key.OpenSubKey(GetString(5248) & GetRegistryName(ProductKey))
        If ARegKey IsNot Nothing Then
            OldKeyValue = ARegKey.GetValue(GetString(5340))
        End If
        If OldKeyValue Is Nothing Then
            OldKeyValue = ""
        End If
        Return OldKeyValue
    End Function

    ''' <summary>
    ''' Opening the subkey read-only tests whether it exists. Nothing means it is absent.
    ''' </summary>
    Private Function NewRegKeyExists(ByVal Key As RegistryKey) As Boolean
        Dim ARegKey As RegistryKey
        Dim FoundKey As Boolean

        ARegKey = Key.OpenSubKey(GetString(4706) & GetEncodedRegistryName())
        If ARegKey Is Nothing Then

            FoundKey = False
        Else

            FoundKey = True

        End If

        Return FoundKey
    End Function

    ''' <summary>
    ''' The same test as NewRegKeyExists, applied to the legacy path built from the unencoded
    ''' registry name.
    ''' </summary>
    Private Function OldRegKeyExists(ByVal Key As RegistryKey) As Boolean
        Dim ARegKey As RegistryKey
        Dim FoundKey As Boolean

        ARegKey = Key.OpenSubKey(GetString(5248) & GetRegistryName(ProductKey))
        If ARegKey Is Nothing Then

            FoundKey = False
        Else

            FoundKey = True

        End If

        Return FoundKey
    End Function

#End Region


#End Region
End Class
