Option Compare Text

Partial Public Class BravaVio


#Region "Membership"

    ''' <summary>
    ''' Forces a refresh first, then checks the stored data. Any exception is logged and the result
    ''' is False.
    ''' </summary>
    Public Function IsLicensed() As Boolean
        Dim returnValue As Boolean = False

        Try
            'Refresh licensing data
            RefreshLicensingData(True)

            Dim LicensingData As LicensingData = Nothing

            'Apparently this seems to be causing some issues when running in Citrix or other isolated conditions
            'May also occure in heavy IO scenarios.  We should trap this situation, just in case
            Try
                ' A failed local read is swallowed and leaves LicensingData as Nothing, which
                ' makes the result False.
                LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
            Catch ex As Exception

            End Try


            If Not LicensingData Is Nothing Then

                ' Cached data counts only until LastVerificationDate plus _gracePeriod. For example, a
                ' refresh at 1 Jan with a 7-day grace period is honoured through 8 Jan; after that
                ' the result is False whatever the mode.
                Dim ValidUntil As DateTimeOffset = LicensingData.LastVerificationDate
                ValidUntil = ValidUntil.Add(_gracePeriod)
                If ValidUntil.Ticks >= DateTimeOffset.UtcNow.Ticks Then

                    Select Case _licensingMode

                        ' Perpetual modes only require the current object to be in the licensed
                        ' list.
                        Case LicensingMode.PerpetualMachineSerial
                            If IsInLicensedObjects(GetLicensedObject(), LicensingData.LicensedObjects) = True Then
                                returnValue = True
                            End If
                        Case LicensingMode.PerpetualWindowsUserSerial
                            If IsInLicensedObjects(GetLicensedObject(), LicensingData.LicensedObjects) = True Then
                                returnValue = True
                            End If
                        Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                            If IsInLicensedObjects(GetLicensedObject(), LicensingData.LicensedObjects) = True Then
                                ' An expiration date that is Nothing or in a year up to 1900
                                ' counts as unset. In that case expiry is InstallDate plus
                                ' LicenseDuration, e.g. created 1 Mar with 30 days runs through 31 Mar.
                                If Not LicensingData.LicenseExpirationOverride = Nothing AndAlso LicensingData.LicenseExpirationOverride.Year > 1900 Then
                                    If LicensingData.LicenseExpirationOverride.Ticks >= DateTimeOffset.UtcNow.Ticks Then
                                        returnValue = True
                                    End If
                                Else
                                    Dim ExpiresOn As DateTimeOffset = LicensingData.InstallDate
                                    ExpiresOn = ExpiresOn.Add(LicensingData.LicenseDuration)
                                    If ExpiresOn.Ticks >= Date.UtcNow.Ticks Then
                                        returnValue = True
                                    End If
                                End If

                            End If

                        Case LicensingMode.TimedDBLicense
                            If IsInLicensedObjects(GetLicensedObject(), LicensingData.LicensedObjects) = True Then
                                If Not LicensingData.LicenseExpirationOverride = Nothing AndAlso LicensingData.LicenseExpirationOverride.Year > 1900 Then
                                    If LicensingData.LicenseExpirationOverride.Ticks >= DateTimeOffset.UtcNow.Ticks Then
                                        returnValue = True
                                    End If
                                Else
                                    Dim ExpiresOn As DateTimeOffset = LicensingData.InstallDate
                                    ExpiresOn = ExpiresOn.Add(LicensingData.LicenseDuration)
                                    If ExpiresOn.Ticks >= Date.UtcNow.Ticks Then
                                        returnValue = True
                                    End If
                                End If

                            End If

                        Case LicensingMode.TimedMachineLicense
                            If IsInLicensedObjects(GetLicensedObject(), LicensingData.LicensedObjects) = True Then
                                If Not LicensingData.LicenseExpirationOverride = Nothing AndAlso LicensingData.LicenseExpirationOverride.Year > 1900 Then
                                    If LicensingData.LicenseExpirationOverride.Ticks >= DateTimeOffset.UtcNow.Ticks Then
                                        returnValue = True
                                    End If
                                Else
                                    Dim ExpiresOn As DateTimeOffset = LicensingData.InstallDate
                                    ExpiresOn = ExpiresOn.Add(LicensingData.LicenseDuration)
                                    If ExpiresOn.Ticks >= Date.UtcNow.Ticks Then
                                        returnValue = True
                                    End If
                                End If

                            End If

                        Case LicensingMode.TimedWindowsUserLicense
                            If IsInLicensedObjects(GetLicensedObject(), LicensingData.LicensedObjects) = True Then
                                If Not LicensingData.LicenseExpirationOverride = Nothing AndAlso LicensingData.LicenseExpirationOverride.Year > 1900 Then
                                    If LicensingData.LicenseExpirationOverride.Ticks >= DateTimeOffset.UtcNow.Ticks Then
                                        returnValue = True
                                    End If
                                Else
                                    Dim ExpiresOn As DateTimeOffset = LicensingData.InstallDate
                                    ExpiresOn = ExpiresOn.Add(LicensingData.LicenseDuration)
                                    If ExpiresOn.Ticks >= Date.UtcNow.Ticks Then
                                        returnValue = True
                                    End If
                                End If

                            End If

                    End Select

                End If

            End If

            ' Final guard: any explicit expiration date (year after 1900) that has passed turns
            ' the result False, perpetual modes included.
            If returnValue = True Then
                If LicensingData.LicenseExpirationOverride.Year > 1900 Then
                    If DateTimeOffset.UtcNow.Ticks > LicensingData.LicenseExpirationOverride.Ticks Then
                        returnValue = False
                    End If
                End If

            End If
        Catch ex As Exception
            CreateEventLog("BravaVio", "IsLicenseValid Exception" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns False when no local data can be read, and True only once LastVerificationDate plus the
    ''' grace period lies in the past.
    ''' </summary>
    Public Function NeedsRefresh() As Boolean
        Dim returnValue As Boolean = False

        Dim LicensingData As LicensingData = Nothing

        Try
            LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
        Catch ex As Exception

        End Try

        If LicensingData Is Nothing Then
            Return returnValue
        End If

        Dim RefreshTime As DateTimeOffset = LicensingData.LastVerificationDate
        RefreshTime = RefreshTime.Add(_gracePeriod)

        If RefreshTime.Ticks < DateTimeOffset.UtcNow.Ticks Then
            returnValue = True
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Applies only when IsTimed is set. It uses InstallDate plus LicenseDuration and ignores
    ''' LicenseExpirationOverride. Unlike the other members, an exception from the local read reaches the
    ''' caller.
    ''' </summary>
    Public Function IsWithinTrialPeriod() As Boolean

        Dim returnValue As Boolean = False

        Dim ExpiryDate As DateTimeOffset

        If IsTimed = True Then
            Dim LD As LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
            ExpiryDate = LD.InstallDate
            ExpiryDate = ExpiryDate.Add(LD.LicenseDuration)
        Else
            Return False
        End If


        If ExpiryDate.Ticks >= Date.UtcNow.Ticks Then
            returnValue = True
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' With no readable local data, the current time is returned, so the deadline reads as already
    ''' reached.
    ''' </summary>
    Public Function ActivationRefreshExpirationDateTimeOffset() As DateTimeOffset
        Dim returnValue As DateTimeOffset

        Dim LicensingData As LicensingData = Nothing

        Try
            LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
        Catch ex As Exception

        End Try

        If LicensingData Is Nothing Then
            returnValue = DateTimeOffset.UtcNow
        Else

            Dim RevokeTime As DateTimeOffset = LicensingData.LastVerificationDate
            returnValue = RevokeTime.Add(_gracePeriod)
        End If
        Return returnValue
    End Function

    Public Sub RefreshLicensingData(ByVal Force As Boolean)

        ' Logging here only happens when DebugLogOn is set.
        If DebugLogOn = True Then CreateEventLog("BravaVio", "RefreshLicensingData (" & Force.ToString & ")", EventLogEntryType.Information)

        Try
            If Force = True Then

                ' A forced refresh within 5 seconds of the last completed one is skipped. Before
                ' any refresh, _lastRefreshTime is the default value, so the span is huge and the
                ' first forced call always runs.
                Dim TmpSpan As TimeSpan = New TimeSpan(Date.UtcNow.Ticks - _lastRefreshTime.Ticks)

                If TmpSpan.TotalSeconds < 5 Then
                    Exit Sub
                End If

            End If
        Catch ex As Exception

        End Try

        Try

            Dim LicensingData As LicensingData = Nothing
            Dim NewLicensingData As LicensingData = Nothing

            'Get LicensingData from local store
            Try
                LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
            Catch ex As Exception

            End Try

            'No LicensingData, try to get serial from server instead.  This gets the per user licensing, which we would otherwise miss
            If LicensingData Is Nothing OrElse LicensingData.NumberOfLicenses = 0 Then

                'Try to get LicensingData base on any user keys on the server

                Try

                    Dim NewLicensingDataForUser As LicensingData = GetServerLicensingDataForUser()

                    If NewLicensingDataForUser.NumberOfLicenses > 0 Then

                        LicensingData = NewLicensingDataForUser

                    End If

                Catch ex As Exception

                End Try

            End If

            ' A non-forced refresh only contacts the server once LastVerificationDate plus the grace
            ' period has passed.
            If Force = False Then

                Dim ValidUntil As DateTimeOffset = LicensingData.LastVerificationDate
                ValidUntil = ValidUntil.Add(_gracePeriod)
                If ValidUntil.Ticks < DateTimeOffset.UtcNow.Ticks Then

                Else
                    Exit Sub
                End If

            End If

            ' Writes the whole serialized licensing data to the event log when DebugLogOn is set.
            If DebugLogOn = True Then CreateEventLog("BravaVio", "RefreshLicensingData (LicensingData)" & vbCrLf & SerializeObjectXML(LicensingData), EventLogEntryType.Information)

            If Not LicensingData Is Nothing Then
                Try
                    NewLicensingData = GetServerLicensingData(LicensingData.Serial, LicensingData.LicensedProduct, False)
                Catch ex As Exception

                End Try

                If Not NewLicensingData Is Nothing Then
                    ' The server reply overwrites the refresh time, duration, expiration date and
                    ' copy count before the entry lists are merged.
                    LicensingData.LastVerificationDate = DateTimeOffset.UtcNow
                    LicensingData.LicenseDuration = NewLicensingData.LicenseDuration
                    LicensingData.LicenseExpirationOverride = NewLicensingData.LicenseExpirationOverride
                    LicensingData.NumberOfLicenses = NewLicensingData.NumberOfLicenses

                    'Check for any licensing depricated licenses
                    Dim TmpAddCount As Integer = 0
                    ' Walk backwards so that RemoveAt(A) only shifts entries that have already
                    ' been visited. Cached entries are matched to server entries by ID, ignoring
                    ' case but not surrounding spaces.
                    For A = LicensingData.LicensedObjects.Count - 1 To 0 Step -1
                        Dim TmpLicensedObject As LicensedObject = LicensingData.LicensedObjects(A)
                        For B = 0 To NewLicensingData.LicensedObjects.Count - 1
                            Dim TmpNewLicensedObject As LicensedObject = NewLicensingData.LicensedObjects(B)
                            If TmpLicensedObject.ID.ToUpper = TmpNewLicensedObject.ID.ToUpper Then
                                If TmpNewLicensedObject.ForceDisable = True Then
                                    'Remove it
                                    LicensingData.LicensedObjects.RemoveAt(A)
                                Else

                                    ' For ACT user licences, a cached entry is dropped when the
                                    ' server's DBName contains the cached value but not the
                                    ' other way round. For example, cached "AB" and server "ABC"
                                    ' is dropped. Because its ID is then missing locally, the add
                                    ' pass below puts the server copy back in its place.
                                    If (NewLicensingData.Type = LicensingMode.TimedACTUserLicense Or NewLicensingData.Type = LicensingMode.PerpetualACTUserLicense) AndAlso _
                                        (Not TmpLicensedObject.DBName.ToString.Trim.ToUpper.Contains(TmpNewLicensedObject.DBName.ToString.Trim.ToUpper) And TmpNewLicensedObject.DBName.ToString.Trim.ToUpper.Contains(TmpLicensedObject.DBName.ToString.Trim.ToUpper)) Then

                                        'Remove it
                                        LicensingData.LicensedObjects.RemoveAt(A)

                                    Else

                                        'Update Properties - these can change
                                        LicensingData.LicensedObjects(A).SerialNumber = TmpNewLicensedObject.SerialNumber

                                        TmpAddCount += 1
                                    End If
                                End If

                            End If
                        Next

                    Next

                    ' Second pass: find cached entries whose ID the server no longer lists. They
                    ' are collected first and removed by reference afterwards, so the scan never
                    ' runs over a list that is changing.
                    Dim TmpAddLicensesToRemove As New List(Of LicensedObject)

                    For A = LicensingData.LicensedObjects.Count - 1 To 0 Step -1
                        Dim TmpLicensedObject As LicensedObject = LicensingData.LicensedObjects(A)
                        Dim TmpRemove As Boolean = False

                        For B = 0 To NewLicensingData.LicensedObjects.Count - 1
                            Dim TmpNewLicensedObject As LicensedObject = NewLicensingData.LicensedObjects(B)
                            If TmpLicensedObject.ID.ToUpper = TmpNewLicensedObject.ID.ToUpper Then
                                TmpRemove = True

                            End If
                        Next
                        If TmpRemove = False Then
                            TmpAddLicensesToRemove.Add(TmpLicensedObject)
                        End If
                    Next
                    For A = 0 To TmpAddLicensesToRemove.Count - 1
                        If DebugLogOn = True Then CreateEventLog("BravaVio", "RefreshLicensingData (Remove)" & vbCrLf & TmpAddLicensesToRemove(A).ID, EventLogEntryType.Information)

                        LicensingData.LicensedObjects.Remove(TmpAddLicensesToRemove(A))
                    Next

                    ' Add pass: server entries with no matching ID in the cache (compared
                    ' trimmed, ignoring case) are copied in as new objects with ForceDisable forced
                    ' to False. ForceDisable server entries are never added.
                    For A = 0 To NewLicensingData.LicensedObjects.Count - 1
                        Dim TmpNewLicensedObject As LicensedObject = NewLicensingData.LicensedObjects(A)
                        Dim TmpAdd As Boolean = False

                        For B = 0 To LicensingData.LicensedObjects.Count - 1
                            If LicensingData.LicensedObjects(B).ID.Trim.ToUpper = TmpNewLicensedObject.ID.Trim.ToUpper Then
                                TmpAdd = True

                            End If
                        Next

                        If TmpAdd = False Then

                            If TmpNewLicensedObject.ForceDisable = True Then
                                'Do nothing
                            Else
                                LicensingData.LicensedObjects.Add(New LicensedObject(TmpNewLicensedObject.Type, TmpNewLicensedObject.Name, TmpNewLicensedObject.ID, TmpNewLicensedObject.DBName, TmpNewLicensedObject.MachineName, TmpNewLicensedObject.SerialNumber, False, TmpNewLicensedObject.LastVerificationDate))
                            End If
                        End If
                    Next
                End If

                ' With no entries left, the serial is blanked and NumberOfLicenses set to 0. On the next
                ' refresh, NumberOfLicenses = 0 sends it down the per-user server lookup again.
                If LicensingData.LicensedObjects.Count = 0 Then
                    LicensingData.Serial = ""
                    LicensingData.NumberOfLicenses = 0
                    LicensingData.LicensedObjects.Clear()
                End If

                ' Rebuild the serial from SerialNumber of each distinct ID.DBName.MachineName
                ' key, joined with "-". For example, entries with SerialNumber "X1" and "Y2" give
                ' "X1-Y2".
                Dim TmpKeyString As String = ""
                Dim TmpKeyStringCompare As String = ""

                For A = 0 To LicensingData.LicensedObjects.Count - 1
                    If Not TmpKeyString.Contains(LicensingData.LicensedObjects(A).ID + "." + LicensingData.LicensedObjects(A).DBName + "." + LicensingData.LicensedObjects(A).MachineName) Then
                        If TmpKeyString.Trim.Length > 0 Then
                            TmpKeyString += "-"
                        End If
                        TmpKeyString += LicensingData.LicensedObjects(A).ID + "." + LicensingData.LicensedObjects(A).DBName + "." + LicensingData.LicensedObjects(A).MachineName

                        If TmpKeyStringCompare.Trim.Length > 0 Then
                            TmpKeyStringCompare += "-"
                        End If
                        TmpKeyStringCompare += LicensingData.LicensedObjects(A).SerialNumber
                    End If

                Next

                ' Only the lengths of the rebuilt and stored serials are compared. When they
                ' differ, the new serial is stored and NumberOfLicenses is fetched again from the server
                ' under that serial.
                If TmpKeyStringCompare.Trim.Length <> LicensingData.Serial.Trim.Length Then

                    LicensingData.Serial = TmpKeyStringCompare

                    'Get a new NewLicensingData
                    NewLicensingData = GetServerLicensingData(LicensingData.Serial, LicensingData.LicensedProduct, False)
                    LicensingData.NumberOfLicenses = NewLicensingData.NumberOfLicenses
                End If

                ' _lastRefreshTime is set only after the data has been saved, so the 5-second
                ' throttle counts from the last completed refresh.
                SetLocalLicensingData(LicensingData, LicensingMode.Unknown)
                _lastRefreshTime = DateTimeOffset.UtcNow
            End If

        Catch ex As Exception
            CreateEventLog("BravaVio", "RefreshLicensingData Exception" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub

#End Region

    Public Function GetLicensingDataForSerial(Serial As String) As LicensingData
        Return GetServerLicensingData(Serial, ProductKey, True)
    End Function

End Class
