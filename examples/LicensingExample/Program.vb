' Example: a timed Windows-user licence for one product, its state, and a key tried on the
' licence server. Usage: LicensingExample.exe KEY
Module Program

    ''' <summary>
    ''' Builds a timed Windows-user licence for the product "PrinoLio", with trial allowed and two
    ''' durations of 365 and 30 days, and prints its state. It then looks up the first command-line
    ''' argument (or an empty key) on the licence server and registers it. Every query goes through
    ''' Show, so a failing call prints as one line and the later steps still run. The program always
    ''' exits with 0, whatever registration returns.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim key As String = If(args.Length > 0, args(0), "")
        Dim licence As New BravaVio("PrinoLio", BravaVio.LicensingMode.TimedWindowsUserLicense, TimeSpan.FromDays(365), True, TimeSpan.FromDays(30))

        Show("IsLicensed", Function() licence.IsLicensed())
        Show("TrialDaysLeft", Function() licence.TrialDaysLeft)
        Show("LicenseDaysLeft", Function() licence.LicenseDaysLeft)
        Show("LicensedObjectName", Function() licence.LicensedObjectName)
        Show("GetLicensedObjectName", Function() licence.GetLicensedObjectName())

        Dim data As BravaVio.LicensingData = Nothing
        ' Show runs the lambda at once, so data is set before the check below; if the lookup
        ' throws, data stays Nothing and the fallback record is built.
        Show("GetLicensingDataForSerial(" & key & ")", Function()
                                                          data = licence.GetLicensingDataForSerial(key)
                                                          Return If(data Is Nothing, "Nothing", "serial " & data.Serial & ", " & data.NumberOfLicenses & " licence(s)")
                                                      End Function)
        If data Is Nothing Then
            ' The key as a caller registers it: one seat, for this Windows user.
            data = New BravaVio.LicensingData With {.Serial = key, .NumberOfLicenses = 1, .Type = licence.Mode, .LicensedProduct = licence.ProductName}
            ' Arguments in order: the licence's object type, name and ID, an empty database, this
            ' machine, the key, not disabled, and the current time.
            data.LicensedObjects.Add(New BravaVio.LicensedObject(licence.GetLicensedObjectType(), licence.GetLicensedObjectName(), licence.GetLicensedObject(), "", Environment.MachineName, key, False, DateTimeOffset.Now))
        End If
        Show("RegisterSerial(" & key & ")", Function() licence.RegisterSerial(data))
        Return 0
    End Function

    Private Sub Show(ByVal label As String, ByVal value As Func(Of Object))
        Try
            ' Convert.ToString turns Nothing into an empty string and a Boolean into True or
            ' False.
            Console.WriteLine(label & ": " & Convert.ToString(value()))
        Catch ex As Exception
            Console.WriteLine(label & ": error " & ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

End Module
