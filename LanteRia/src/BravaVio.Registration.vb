' Registers and unregisters license serials by sending the current licensing data to the LanteRia
' web service, then re-reading the server's copy and saving it locally. RegisterSerial normalises
' a combined serial, drops blank licensed objects, checks the object count against the license
' count, maps database names to the ACT user name, fills in missing serial numbers, and then
' submits. If the service reply cannot be parsed, both RegisterSerial and Unregister fall back to
' UpdateLicensingDataManual. After a successful submission, both fill in a missing install date
' and store the result through SetLocalLicensingData. Option Compare Text makes the `=` string
' comparisons here case-insensitive.
Option Compare Text
Imports System.Xml.Serialization
Imports App.Helpers

Partial Public Class BravaVio

    ''' <summary>
    ''' Maps the current _licensingMode to the kind of object a license is bound to. Timed and
    ''' perpetual variants of the same kind give the same result.
    ''' </summary>
    Public Function GetLicensedObjectType() As LicensedObjectType
        Dim Mode As LicensingMode
        Dim ObjectType As LicensedObjectType
        Mode = _licensingMode
        Select Case Mode
            Case LicensingMode.TimedACTUserLicense
                ObjectType = LicensedObjectType.ACTUser
            Case LicensingMode.PerpetualACTUserLicense
                ObjectType = LicensedObjectType.ACTUser
            Case LicensingMode.PerpetualWindowsUserSerial
                ObjectType = LicensedObjectType.WindowsUser
            Case LicensingMode.PerpetualMachineSerial
                ObjectType = LicensedObjectType.Machine
            Case LicensingMode.TimedWindowsUserLicense
                ObjectType = LicensedObjectType.WindowsUser
            Case LicensingMode.TimedMachineLicense
                ObjectType = LicensedObjectType.Machine
            Case LicensingMode.TimedDBLicense
                ObjectType = LicensedObjectType.Database
            ' Any mode not listed leaves ObjectType unassigned, so the enum's default value is
            ' returned.
            Case Else
        End Select
        Return ObjectType
    End Function

    Public Function RegisterSerial(ByVal LicenseData As LicensingData) As Boolean
        ' Contains is a method call, so this match is case-sensitive even under Option Compare
        ' Text.
        If LicenseData.Serial.Contains("QCS") Then
            ' A semicolon-separated input such as "a;A; ;" becomes three parts before the blank
            ' ones are removed.
            Dim NewSerials As String() = LicenseData.Serial.Split(";"c)
            Dim AllSerials As New System.Collections.Generic.List(Of String)
            AllSerials.AddRange(NewSerials)
            Dim UniqueSerials As New System.Collections.Generic.List(Of String)
            ' Walks backwards so RemoveAt does not shift entries that have not been checked yet.
            For i As Integer = AllSerials.Count - 1 To 0 Step -1
                If AllSerials(i).Trim.ToUpper = "" Then
                    AllSerials.RemoveAt(i)
                End If
            Next
            For i As Integer = 0 To AllSerials.Count - 1
                ' Entries are compared after uppercasing and removing several GetString
                ' substrings. For example, "abc" and "ABC" collapse into one entry, and only that
                ' normalised form is kept.
                If UniqueSerials.IndexOf(AllSerials(i).ToUpper.Replace(GetString(450), "").Replace(GetString(456), "").Replace(GetString(462), "").Replace(GetString(584), "").Replace(GetString(260), "").Replace(GetString(590), "").Replace(GetString(596), "")) < 0 Then
                    UniqueSerials.Add(AllSerials(i).ToUpper.Replace(GetString(450), "").Replace(GetString(456), "").Replace(GetString(462), "").Replace(GetString(584), "").Replace(GetString(260), "").Replace(GetString(590), "").Replace(GetString(596), ""))
                End If
            Next
            AllSerials = UniqueSerials
            ' Only a single distinct serial is accepted; more than one raises
            ' SingleSerialException.
            If AllSerials.Count <= 1 Then
                LicenseData.Serial = AllSerials(0)
            Else
                Throw New SingleSerialException(GetString(602))
            End If
        End If

        ' Removes objects whose ID and Name are both blank, so they do not count against
        ' NumberOfLicenses below.
        For i As Integer = LicenseData.LicensedObjects.Count - 1 To 0 Step -1
            If LicenseData.LicensedObjects(i).ID.Trim.Length = 0 And LicenseData.LicensedObjects(i).Name.Trim.Length = 0 Then
                LicenseData.LicensedObjects.RemoveAt(i)
            End If
        Next

        ' Rejects the request before any network call. For example, 3 remaining objects with 2
        ' licenses returns False.
        If LicenseData.LicensedObjects.Count > LicenseData.NumberOfLicenses Then
            Return False
        End If

        Dim ws As New LanteRia.LanteRia
        ' Called before the service calls below that pass ClientIdentifier.
        RefreshToken()

        Dim sqlconn As SqlClient.SqlConnection
        Try
            ' Only ACT user and database license types rewrite database names. Any failure here is
            ' swallowed, so DBName values stay as they were.
            If LicenseData.Type = LicensingMode.TimedACTUserLicense Or _
                    LicenseData.Type = LicensingMode.PerpetualACTUserLicense Or _
                    LicenseData.Type = LicensingMode.TimedDBLicense Then
                If SharedUtilities.MasterConnectionInfo IsNot Nothing Then
                    ' Reads a property of the master connection info by name at run time; its
                    ' value is matched against each object's DBName.
                    Dim dbusers As String = CStr(CallByName(SharedUtilities.MasterConnectionInfo, GetString(708), CallType.Get))
                    Dim actuser As String = ""
                    Try
                        sqlconn = New SqlClient.SqlConnection(GetConnectionString(SharedUtilities.MasterConnectionInfo))
                        sqlconn.Open()
                        Try
                            ' ExecuteScalar returns the first column of the first row only. A
                            ' query failure leaves actuser empty, which skips the rename.
                            actuser = GStr(New SqlClient.SqlCommand("select real_user_name from act_user", sqlconn).ExecuteScalar)
                        Catch ex As Exception

                        End Try
                        sqlconn.Close()
                    Catch ex As Exception

                    End Try
                    If actuser.Trim.Length > 0 Then
                        For i As Integer = 0 To LicenseData.LicensedObjects.Count - 1
                            ' The match ignores case, so a DBName equal to dbusers in any letter
                            ' case is replaced by the ACT user name.
                            If LicenseData.LicensedObjects(i).DBName.ToUpper = dbusers.ToUpper Then
                                LicenseData.LicensedObjects(i).DBName = actuser
                            End If
                        Next
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

        Try
            For i As Integer = 0 To LicenseData.LicensedObjects.Count - 1
                ' Objects without their own serial number inherit the serial that was just
                ' registered.
                If GStr(LicenseData.LicensedObjects(i).SerialNumber).Trim.Length = 0 Then
                    LicenseData.LicensedObjects(i).SerialNumber = LicenseData.Serial
                End If
            Next
        Catch ex As Exception

        End Try

        'REQUEST ACTIVATION
        Dim activationresponseraw As String = ws.UpdateLicensingData2(SerializeObjectXML(LicenseData), GetLicensedObject, "QCSERIAL_SERIES1", ClientIdentifier)

        Dim response As BravaVio.WebServiceResponse = Nothing
        Try
            ' A reply that does not deserialise into a WebServiceResponse triggers the manual
            ' update path, which supplies the response instead.
            response = CType((New XmlSerializer(GetType(BravaVio.WebServiceResponse))).Deserialize(StringToStream(activationresponseraw)), BravaVio.WebServiceResponse)
        Catch ex As Exception
            response = UpdateLicensingDataManual(SerializeObjectXML(LicenseData), "QCSERIAL_SERIES1")
        End Try

        If Not response.Success Then

            RegisterSerial = False

        Else
            ' Re-reads the server's copy so the local store matches what was accepted, then
            ' reapplies this instance's trial settings.
            Dim newlicensingdata As LicensingData = GetLicensingDataForSerial(LicenseData.Serial)
            newlicensingdata.AllowTrial = Me.AllowTrial
            newlicensingdata.TrialDuration = Me.TrialDuration
            ' Install date precedence: the server's date first, then the local trial record's
            ' date, then the current time. Only when the server had none is the data pushed back.
            If DateIsNothing(newlicensingdata.InstallDate) Then
                Dim trialdata As LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
                If DateIsNothing(trialdata.InstallDate) Then
                    newlicensingdata.InstallDate = DateTimeOffset.Now
                Else
                    newlicensingdata.InstallDate = trialdata.InstallDate
                End If
                Try
                    ws.UpdateLicensingData2(SerializeObjectXML(newlicensingdata), GetLicensedObject, "QCSERIAL_SERIES1", ClientIdentifier)
                Catch

                    ' A failed follow-up update is retried through the manual path; its result is
                    ' ignored.
                    UpdateLicensingDataManual(SerializeObjectXML(newlicensingdata), "QCSERIAL_SERIES1")
                End Try
            End If
            SetLocalLicensingData(newlicensingdata, LicensingMode.Unknown)
            RegisterSerial = True
        End If
    End Function

    ''' <summary>
    ''' Returns True when offline, when no entry matches this object, or when any exception is
    ''' swallowed. Only a failed service response returns False.
    ''' </summary>
    Public Function Unregister() As Boolean

        If IsOnline() Then
            Try
                Dim LicenseData As LicensingData = GetServerLicensingData(Serial, ProductKey, False)
                Dim LicenseDataToDelete As New System.Collections.Generic.List(Of LicensedObject)
                Dim i2 As Integer
                For i2 = 0 To LicenseData.LicensedObjects.Count - 1
                    ' Collected first and removed afterwards, so the list is not changed while it
                    ' is being indexed.
                    If LicenseData.LicensedObjects(i2).ID = GetLicensedObject() Then
                        LicenseDataToDelete.Add(LicenseData.LicensedObjects(i2))
                    End If
                Next
                ' The service is contacted only when at least one entry was removed.
                If LicenseDataToDelete.Count > 0 Then
                    For i2 = 0 To LicenseDataToDelete.Count - 1
                        LicenseData.LicensedObjects.Remove(LicenseDataToDelete(i2))
                    Next
                    Dim ws As New LanteRia.LanteRia
                    'REQUEST ACTIVATION
                    RefreshToken()
                    Dim activationresponse As String = ws.UpdateLicensingData2(SerializeObjectXML(LicenseData), GetLicensedObject, "QCSERIAL_SERIES1", ClientIdentifier)
                    Dim response As BravaVio.WebServiceResponse = Nothing
                    Try
                        ' As in RegisterSerial, an unparseable reply falls back to
                        ' UpdateLicensingDataManual.
                        response = CType((New XmlSerializer(GetType(BravaVio.WebServiceResponse))).Deserialize(StringToStream(activationresponse)), BravaVio.WebServiceResponse)
                    Catch ex As Exception
                        response = UpdateLicensingDataManual(SerializeObjectXML(LicenseData), "QCSERIAL_SERIES1")

                    End Try

                    If response.Success Then

                        'REFRESH EVERYTHING
                        Dim lnewdt As LicensingData = GetLicensingDataForSerial(LicenseData.Serial)
                        lnewdt.AllowTrial = Me.AllowTrial
                        lnewdt.TrialDuration = Me.TrialDuration
                        ' Uses the same install-date precedence as RegisterSerial before saving
                        ' locally.
                        If DateIsNothing(lnewdt.InstallDate) Then
                            Dim trialdata As LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
                            If DateIsNothing(trialdata.InstallDate) Then
                                lnewdt.InstallDate = DateTimeOffset.Now
                            Else
                                lnewdt.InstallDate = trialdata.InstallDate
                            End If
                            Try
                                ws.UpdateLicensingData2(SerializeObjectXML(lnewdt), GetLicensedObject, "QCSERIAL_SERIES1", ClientIdentifier)
                            Catch

                                UpdateLicensingDataManual(SerializeObjectXML(lnewdt), "QCSERIAL_SERIES1")
                            End Try
                        End If
                        SetLocalLicensingData(lnewdt, LicensingMode.Unknown)
                        Return True
                    Else

                        Return False

                    End If

                End If
            Catch

            End Try
        End If
        Return True

    End Function
End Class
