' Builds one combined licence record for the current product from rows stored in a SQL Server
' table. GetDBLicenseData first waits briefly for _connectionSource to report a ready response. It
' then opens a connection built from that source and, for three licensing modes only, reads every
' stored data value, decrypts and deserializes each one into LicensingData, and merges them.
' Product and mode settings come from this instance, while counts, dates, serials and licensed
' objects come from the rows. The merged record is serialized, encrypted and returned; any failure
' yields an empty string, and diagnostics go to the event log only on one machine.
Option Compare Text
Option Explicit On

Imports System.Data.SqlClient
Imports System.Threading
Imports App.Helpers

Partial Public Class BravaVio

#Region "GetDBLicenseData()"

    ''' <summary>
    ''' Returns the encrypted, serialized merged LicensingData. It returns an empty string when the
    ''' mode is not one of the three handled cases, when the read or merge throws, or when anything
    ''' else throws, so callers cannot tell an error apart from having no data.
    ''' </summary>
    Private Function GetDBLicenseData() As String

        Dim dtStartTime As Date

        ' This empty default is what every failure path and every unhandled licensing mode
        ' returns.
        GetDBLicenseData = ""

        Try

            ' The wait is skipped when there is no connection source. Exceptions during the wait
            ' are ignored, and the code goes on to connect anyway.
            If Not _connectionSource Is Nothing Then

                ' Diagnostic logging happens only when the machine name matches the value from
                ' GetString(268). Under Option Compare Text this comparison is case-insensitive
                ' even without ToUpper.
                If Environment.MachineName.ToUpper() = GetString(268) Then

                    EventLog.WriteEntry("BravaVio", "Error. " & _connectionSource.IsResponseReady, EventLogEntryType.Information)

                End If

                dtStartTime = Now

                ' Polls every 100 ms until the source reports ready or 30 seconds pass, so the
                ' caller can be blocked for about half a minute. The code continues even if the
                ' source never becomes ready.
                Do While Not _connectionSource.IsResponseReady And TimeSpan.FromTicks(Now.Ticks - dtStartTime.Ticks).TotalSeconds < 30

                    Thread.Sleep(100)

                Loop

            End If

        Catch ex As Exception

        End Try

        Try

            ' The connection string is derived from the same _connectionSource that was waited on
            ' above.
            Dim cn As SqlConnection = New SqlConnection(GetConnectionString(_connectionSource))

            cn.Open()

            ' Only these three modes read the table; any other mode closes the connection and
            ' returns the empty default.
            Select Case _licensingMode

                Case LicensingMode.TimedDBLicense,
                     LicensingMode.TimedACTUserLicense,
                     LicensingMode.PerpetualACTUserLicense

                    ' Each product has its own table, named "LicensingData" followed by the
                    ' registry name of the product key.
                    Dim sProdTableName As String = "LicensingData" & GetRegistryName(ProductKey)

                    Try

                        Dim ds As DataTable = New DataTable("tmp")
                        Dim da As SqlDataAdapter = New SqlDataAdapter("SELECT data FROM " & sProdTableName & GetString(3606), cn)
                        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)

                        ' Each returned row becomes one encrypted string in l, read from the
                        ' column named by GetString(3614).
                        da.Fill(ds)

                        Dim l As List(Of String) = New List(Of String)

                        If Not ds Is Nothing Then

                            For intIndex As Integer = 0 To ds.Rows.Count - 1 Step 1

                                l.Add(CStr(ds.Rows(intIndex).Item(GetString(3614))))

                            Next

                        End If

                        ' Merge accumulators: dtInstallDate starts at the current time and can
                        ' only move earlier, and dtLastVerification starts at the date parsed from
                        ' GetString(3654) and can only move later. dtExpiryDate starts at MaxValue
                        ' as a marker meaning no override has been seen.
                        Dim sSerials As String = ""
                        Dim dtInstallDate As DateTimeOffset = DateTimeOffset.Now
                        Dim dtLastVerification As DateTimeOffset = DateTimeOffset.Parse(GetString(3654))
                        Dim lstLicensingData As List(Of LicensingData) = New List(Of LicensingData)
                        Dim lstLicensedObjects As List(Of LicensedObject) = New List(Of LicensedObject)
                        Dim lstObjects As Dictionary(Of String, LicensedObject) = New Dictionary(Of String, LicensedObject)
                        Dim intNumberOfLicenses As Integer = 0
                        Dim lstSerials As List(Of String) = New List(Of String)
                        Dim tsDecryptTime As TimeSpan = TimeSpan.FromTicks(0)
                        Dim tsSerialTime As TimeSpan = TimeSpan.FromTicks(0)
                        Dim dtExpiryDate As DateTimeOffset = DateTimeOffset.MaxValue
                        Dim ser As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(LicensingData))
                        Dim sObjTmp As String

                        For intJ As Integer = 0 To l.Count - 1 Step 1

                            Dim dtDecryptStart As Date = Now
                            ' A row that fails to decrypt or deserialize throws into the inner
                            ' Catch, which abandons the whole merge and leaves the empty result.
                            Dim dsDecryptedData As String = SharedUtilities.Decrypt(l.Item(intJ), True)
                            Dim dsLicenseData As LicensingData = CType(ser.Deserialize(StringToStream(dsDecryptedData)), LicensingData)

                            ' The expiry override kept is the earliest one across all rows whose
                            ' year is after 2000, whether or not the row has a serial. Of two
                            ' valid overrides, the earlier one wins.
                            If Not DateIsNothing(dsLicenseData.LicenseExpirationOverride) AndAlso
                               dsLicenseData.LicenseExpirationOverride.Year > 2000 AndAlso
                               dsLicenseData.LicenseExpirationOverride.Ticks < dtExpiryDate.Ticks Then

                                dtExpiryDate = dsLicenseData.LicenseExpirationOverride

                            End If

                            tsDecryptTime = tsDecryptTime.Add(TimeSpan.FromTicks(Now.Ticks - dtDecryptStart.Ticks))

                            Dim dtSerialStart As Date = Now
                            Dim lstSerialParts As List(Of String) = New List(Of String)

                            ' A serial containing the GetString(468) separator is split on
                            ' semicolons. Otherwise a non-blank serial becomes a single part, and
                            ' a blank serial yields no parts.
                            If dsLicenseData.Serial.Contains(GetString(468)) Then

                                lstSerialParts.AddRange(dsLicenseData.Serial.Split(";"c))

                            ElseIf dsLicenseData.Serial.Trim().Length > 0 Then

                                lstSerialParts.Add(dsLicenseData.Serial)

                            End If

                            ' Walks backwards so that RemoveAt does not shift indexes that are
                            ' still to be visited.
                            For intEmpty As Integer = lstSerialParts.Count - 1 To 0 Step -1

                                If lstSerialParts.Item(intEmpty).Trim().Length = 0 Then

                                    lstSerialParts.RemoveAt(intEmpty)

                                End If

                            Next

                            If lstSerialParts.Count > 0 Then

                                For intSerial As Integer = 0 To lstSerialParts.Count - 1 Step 1

                                    ' Parts are compared after removing the GetString(450),
                                    ' GetString(456) and GetString(462) substrings and
                                    ' upper-casing. This way, differently formatted copies of the
                                    ' same serial are counted once.
                                    If lstSerialParts.Item(intSerial).Trim().Length > 0 AndAlso
                                       lstSerials.IndexOf(lstSerialParts.Item(intSerial).Replace(GetString(450), "").Replace(GetString(456), "").Replace(GetString(462), "").ToUpper()) < 0 Then

                                        If sSerials.Trim().Length > 0 Then

                                            sSerials = sSerials & GetString(468)

                                        End If

                                        sSerials = sSerials & lstSerialParts.Item(intSerial)

                                        lstSerials.Add(lstSerialParts.Item(intSerial).Replace(GetString(450), "").Replace(GetString(456), "").Replace(GetString(462), "").ToUpper())

                                        lstLicensingData.Add(dsLicenseData)

                                        ' A row's NumberOfLicenses is added only when its first
                                        ' part is new. For a row "A;B" with 5 licences, 5 is added
                                        ' once, and nothing is added if A came from an earlier
                                        ' row, even when B is new.
                                        If intSerial = 0 Then

                                            intNumberOfLicenses = intNumberOfLicenses + dsLicenseData.NumberOfLicenses

                                        End If

                                        ' In this branch, install and verification dates count
                                        ' only from rows with at least one new part; a row whose
                                        ' parts were all seen before contributes neither.
                                        If dsLicenseData.InstallDate.Ticks < dtInstallDate.Ticks Then

                                            dtInstallDate = dsLicenseData.InstallDate
                                            sObjTmp = dsLicenseData.Serial

                                        End If

                                        If dsLicenseData.LastVerificationDate.Ticks > dtLastVerification.Ticks Then

                                            dtLastVerification = dsLicenseData.LastVerificationDate

                                        End If

                                        For intLKObject As Integer = 0 To dsLicenseData.LicensedObjects.Count - 1 Step 1

                                            ' An object with a blank serial inherits the whole
                                            ' serial of its row, which may hold several
                                            ' semicolon-separated parts.
                                            If dsLicenseData.LicensedObjects.Item(intLKObject).SerialNumber.ToString().Trim().Length = 0 Then

                                                dsLicenseData.LicensedObjects.Item(intLKObject).SerialNumber = dsLicenseData.Serial

                                            End If

                                            ' Objects are deduplicated by a normalized ID, which
                                            ' strips more substrings than serial normalization
                                            ' does. The first occurrence wins, so later rows
                                            ' cannot replace an object already collected.
                                            If Not lstObjects.ContainsKey(dsLicenseData.LicensedObjects.Item(intLKObject).ID.Replace(GetString(450), "").Replace(GetString(456), "").Replace(GetString(462), "").Replace(GetString(3708), "").Replace(GetString(3714), "").ToUpper()) Then

                                                lstObjects.Add(dsLicenseData.LicensedObjects.Item(intLKObject).ID.Replace(GetString(450), "").Replace(GetString(456), "").Replace(GetString(462), "").Replace(GetString(3708), "").Replace(GetString(3714), "").ToUpper(),
                                                               dsLicenseData.LicensedObjects.Item(intLKObject))

                                                lstLicensedObjects.Add(dsLicenseData.LicensedObjects.Item(intLKObject))

                                            End If

                                        Next

                                    End If

                                Next

                            Else

                                ' Rows with no usable serial parts still affect the earliest
                                ' install date and the latest verification date, but add no
                                ' licences or objects.
                                If dsLicenseData.InstallDate.Ticks < dtInstallDate.Ticks Then

                                    dtInstallDate = dsLicenseData.InstallDate
                                    sObjTmp = dsLicenseData.Serial

                                End If

                                If dsLicenseData.LastVerificationDate.Ticks > dtLastVerification.Ticks Then

                                    dtLastVerification = dsLicenseData.LastVerificationDate

                                End If

                            End If

                            tsSerialTime = tsSerialTime.Add(TimeSpan.FromTicks(Now.Ticks - dtSerialStart.Ticks))

                        Next

                        ' Customer and disk licence-number objects are dropped unless
                        ' IsKnownDatabase accepts their DBName. Iterating backwards keeps the
                        ' remaining indexes valid after each RemoveAt.
                        For intLKObjectCount As Integer = lstLicensedObjects.Count - 1 To 0 Step -1

                            Select Case lstLicensedObjects.Item(intLKObjectCount).Type

                                Case LicensedObjectType.CustomerLicenceNum,
                                     LicensedObjectType.DiskLicenceNum

                                    If Not IsKnownDatabase(lstLicensedObjects.Item(intLKObjectCount).DBName) Then

                                        lstLicensedObjects.RemoveAt(intLKObjectCount)

                                    End If

                            End Select

                        Next

                        ' The output serial list is rebuilt from the surviving objects, not from
                        ' the row serials, so a serial whose objects were all dropped above does
                        ' not appear in it.
                        Dim sSerialNumbers As String = ""
                        Dim sSerialNumbersNorm As String = ""

                        For intObject As Integer = 0 To lstLicensedObjects.Count - 1 Step 1

                            Dim sParts As String() = Nothing

                            If lstLicensedObjects.Item(intObject).SerialNumber.Contains(GetString(468)) Then

                                sParts = lstLicensedObjects.Item(intObject).SerialNumber.Split(";"c)

                            Else

                                sParts = New String() {lstLicensedObjects.Item(intObject).SerialNumber}

                            End If

                            For intPart As Integer = 0 To sParts.Length - 1 Step 1

                                ' The duplicate check is a substring test on the joined normalized
                                ' list, so a part is skipped when its normalized form occurs
                                ' anywhere in that list. For example, after "AB12", a later "B1"
                                ' is also skipped. The original text of each kept part goes into
                                ' sSerialNumbers.
                                If Not sSerialNumbersNorm.Contains(sParts(intPart).Replace(GetString(450), "").Replace(GetString(456), "").Replace(GetString(462), "").ToUpper()) Then

                                    If sSerialNumbersNorm.Length > 0 Then

                                        sSerialNumbersNorm = sSerialNumbersNorm & GetString(468)

                                    End If

                                    sSerialNumbersNorm = sSerialNumbersNorm & sParts(intPart).Replace(GetString(450), "").Replace(GetString(456), "").Replace(GetString(462), "").ToUpper()

                                    If sSerialNumbers.Length > 0 Then

                                        sSerialNumbers = sSerialNumbers & GetString(468)

                                    End If

                                    sSerialNumbers = sSerialNumbers & sParts(intPart)

                                End If

                            Next

                        Next

                        ' Product key, mode, durations and trial settings come from this instance
                        ' rather than from the rows; only counts, dates, serials and objects are
                        ' merged data.
                        Dim ld As LicensingData = New LicensingData

                        ld.LicensedProduct = ProductKey
                        ld.Serial = sSerialNumbers
                        ld.NumberOfLicenses = intNumberOfLicenses
                        ld.Type = _licensingMode
                        ld.LicenseDuration = LicenseDuration2
                        ld.AllowTrial = IsTimed
                        ld.TrialDuration = ExpiryOffset
                        ld.InstallDate = dtInstallDate
                        ld.LastVerificationDate = dtLastVerification
                        ld.LicensedObjects = New LicensedObjectList
                        ld.LicensedObjects.AddRange(lstLicensedObjects.ToArray())

                        ' The override is set only if some row supplied a valid one; otherwise the
                        ' property keeps the default that LicensingData gives it.
                        If dtExpiryDate.Ticks < DateTimeOffset.MaxValue.Ticks AndAlso dtExpiryDate.Year > 2000 Then

                            ld.LicenseExpirationOverride = dtExpiryDate

                        End If

                        ' The merged record is serialized to XML and passed through
                        ' SharedUtilities.Encrypt with the same flag used when decrypting each
                        ' row.
                        GetDBLicenseData = SharedUtilities.Encrypt(SerializeObjectXML(ld), True)

                    Catch ex As Exception

                    End Try

                    ' This log entry is written even when the merge failed, in which case it shows
                    ' the table name with an empty result.
                    If Environment.MachineName.ToUpper() = GetString(268) Then

                        EventLog.WriteEntry("BravaVio",
                                            "Table used: " & sProdTableName & vbCrLf & vbCrLf & "Data File returned: " & GetDBLicenseData,
                                            EventLogEntryType.Information)

                    End If

            End Select

            ' Close is reached only when no exception escapes. Otherwise the outer Catch logs the
            ' message and stack trace on the diagnostic machine and leaves the empty result.
            cn.Close()

        Catch ex As Exception

            If Environment.MachineName.ToUpper() = GetString(268) Then

                EventLog.WriteEntry("BravaVio",
                                    GetString(3778) & ex.Message & GetString(260) & ex.StackTrace,
                                    EventLogEntryType.Information)

            End If

        End Try

    End Function

#End Region

End Class
