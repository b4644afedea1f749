' Merges several licensing records into one, then keeps its serials and licensed objects only if
' the current licensing mode finds its own object among them. Each record's semicolon-separated
' serials are trimmed and deduplicated, then appended to the combined serial when not already
' present. Dates and durations are folded as earliest install, latest verification, longest
' durations and latest expiration override, while product and type come from the last record. Text
' comparison mode makes the string equality tests in this file case-insensitive.
Option Compare Text

Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Web.Security.Membership
Imports System.Web.Security
Imports System.Data.SqlClient
Imports System.Security.Permissions

Partial Public Class BravaVio
#Region "Configuration"
    ''' <summary>
    ''' Records are folded in array order into a fresh instance, so the last record decides the
    ''' fields that are simply overwritten.
    ''' </summary>
    Friend Function CombineLicensingData(ByVal LicensingData() As BravaVio.LicensingData) As BravaVio.LicensingData
        Dim bt As New BravaVio.LicensingData
        bt.TrialDuration = TimeSpan.FromTicks(0)
        bt.LicenseDuration = TimeSpan.FromTicks(0)

        For ctr As Integer = 0 To LicensingData.Length - 1
            Dim ld As BravaVio.LicensingData = LicensingData(ctr)
            Dim Serials As New List(Of String)
            If ld.Serial.Contains(";") Then
                Serials.AddRange(ld.Serial.Split(New Char() {";"c}))
                For cts As Integer = 0 To Serials.Count - 1
                    Serials(cts) = Serials(cts).Trim
                Next
                Dim FoundSerials As New List(Of String)
                ' Walks backwards so RemoveAt does not shift indexes still to be visited, which
                ' keeps the last duplicate; e.g. {"ab-12", "AB.12"} both normalise to "AB12", so
                ' "ab-12" is removed and "AB.12" stays.
                For cts As Integer = Serials.Count - 1 To 0 Step -1
                    If FoundSerials.IndexOf(Serials(cts).Replace("-", "").Replace(".", "").Replace("_", "").ToUpper) >= 0 Then
                        Serials.RemoveAt(cts)
                    Else
                        FoundSerials.Add(Serials(cts).Replace("-", "").Replace(".", "").Replace("_", "").ToUpper)
                    End If
                Next
                FoundSerials = Nothing
            Else
                Serials.Add(ld.Serial)
            End If

            For cts As Integer = 0 To Serials.Count - 1
                ' Normalised substring test, so a serial is skipped if its normalised form appears
                ' anywhere in the combined string; e.g. "AB1" is skipped once "AB12" is present.
                If Not bt.Serial.Replace("-", "").Replace(".", "").Replace("_", "").ToUpper.Contains(Serials(cts).Replace("-", "").Replace(".", "").Replace("_", "").ToUpper) Then
                    If bt.Serial.Trim.Length > 0 Then
                        bt.Serial &= ";"
                    End If
                    bt.Serial &= Serials(cts)
                    ' Licence counts are added once per record, and only when its first serial was
                    ' new; e.g. record A (2 licences, "X") then record B (3 licences, "X;Y") gives
                    ' 2, because B's first serial X is already present.
                    If cts = 0 Then
                        bt.NumberOfLicenses += ld.NumberOfLicenses
                    End If
                End If
            Next

            ' Year 1900 is treated as an unset date, so the first real date is taken and then the
            ' earliest install date wins.
            If bt.InstallDate.Year = 1900 Or bt.InstallDate.Ticks > ld.InstallDate.Ticks Then
                bt.InstallDate = ld.InstallDate
            End If
            ' Ends true if any record allows a trial.
            If Not bt.AllowTrial Then
                bt.AllowTrial = ld.AllowTrial
            End If
            If bt.LastVerificationDate.Year = 1900 Or bt.LastVerificationDate.Ticks < ld.LastVerificationDate.Ticks Then
                bt.LastVerificationDate = ld.LastVerificationDate
            End If
            If bt.TrialDuration.Ticks < ld.TrialDuration.Ticks Then
                bt.TrialDuration = ld.TrialDuration
            End If
            If bt.LicenseDuration.Ticks < ld.LicenseDuration.Ticks Then
                bt.LicenseDuration = ld.LicenseDuration
            End If
            bt.LicensedProduct = ld.LicensedProduct
            ' An unset override takes the first set one; after that the larger tick value wins.
            If bt.LicenseExpirationOverride.Year = 1900 And Not (ld.LicenseExpirationOverride.Year = 1900) Then
                bt.LicenseExpirationOverride = ld.LicenseExpirationOverride
            ElseIf bt.LicenseExpirationOverride.Ticks < ld.LicenseExpirationOverride.Ticks Then
                bt.LicenseExpirationOverride = ld.LicenseExpirationOverride
            End If
            bt.Type = ld.Type

            ' Objects are matched by upper-cased Id text; the first record carrying an Id wins,
            ' and that object is stamped with the record's whole serial string.
            For cts As Integer = 0 To ld.LicensedObjects.Count - 1
                Dim hasFound As Boolean = False
                For ctu As Integer = 0 To bt.LicensedObjects.Count - 1
                    If ld.LicensedObjects(cts).Id.ToString.ToUpper = bt.LicensedObjects(ctu).Id.ToString.ToUpper Then
                        hasFound = True
                        Exit For
                    End If
                Next
                If hasFound = False Then
                    ld.LicensedObjects(cts).SerialNumber = ld.Serial
                    bt.LicensedObjects.Add(ld.LicensedObjects(cts))
                End If
            Next
        Next

        If bt.LicensedObjects Is Nothing Then
            bt.Serial = ""
            bt.NumberOfLicenses = 0
            Return bt
        End If

        Dim isLicensed As Boolean = False
        ' Every listed mode runs the same membership test of GetLicensedObject; any mode not
        ' listed leaves isLicensed false, so the merged record is cleared below.
        Select Case _licensingMode
            Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                If IsInLicensedObjects(GetLicensedObject, bt.LicensedObjects) Then
                    isLicensed = True
                End If
            Case LicensingMode.PerpetualWindowsUserSerial
                If IsInLicensedObjects(GetLicensedObject, bt.LicensedObjects) Then
                    isLicensed = True
                End If
            Case LicensingMode.TimedMachineLicense
                If IsInLicensedObjects(GetLicensedObject, bt.LicensedObjects) Then
                    isLicensed = True
                End If
            Case LicensingMode.TimedWindowsUserLicense
                If IsInLicensedObjects(GetLicensedObject, bt.LicensedObjects) Then
                    isLicensed = True
                End If
            Case LicensingMode.PerpetualMachineSerial
                If IsInLicensedObjects(GetLicensedObject, bt.LicensedObjects) Then
                    isLicensed = True
                End If
            Case LicensingMode.TimedDBLicense
                If IsInLicensedObjects(GetLicensedObject, bt.LicensedObjects) Then
                    isLicensed = True
                End If
        End Select

        ' Clearing keeps dates, durations, product and type, so callers still see trial and expiry
        ' data without any serial or licence count.
        If isLicensed = False Then
            bt.Serial = ""
            bt.LicensedObjects.Clear()
            bt.NumberOfLicenses = 0
        End If

        Return bt
    End Function
#End Region
End Class
