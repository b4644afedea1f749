' Holds licence settings and the list of licensed objects in a form that XmlSerializer can read
' and write. Each typed date or time value is marked XmlIgnore and paired with a string property
' that the serializer uses in its place, so values are written as text and parsed back on load.
' Setting the expiration override recomputes LicenseDuration from the current time. Object names
' and identifiers go through HtmlEncodeValue when written and HtmlDecodeValue when read.
Option Strict On
Imports System.Xml.Serialization
Imports App.Helpers


Partial Public Class BravaVio

    Public Class LicensingData
        ''' <summary>
        ''' Date.MinValue is turned into text and parsed back, so the override starts in year 1,
        ''' which the Year &gt; 2000 checks below treat as no override.
        ''' </summary>
        Private _licenseExpirationOverride As DateTimeOffset = DateTimeOffset.Parse(Date.MinValue.ToString)

        Public Property Serial() As String
        Public Property NumberOfLicenses As Integer
        Public Property LicensedProduct As String
        Public Property Type As LicensingMode
        Public Property RenewalKey As String
        <XmlIgnore()> Public Property InstallDate As DateTimeOffset
        ''' <summary>
        ''' The serializer writes this element in place of InstallDate, in the "G" format; a blank
        ''' or whitespace-only value leaves InstallDate unchanged.
        ''' </summary>
        <XmlElement("InstallDate")> Public Property InstallDateForXML As String
            Get
                Return InstallDate.ToString("G")
            End Get
            Set(value As String)
                If SharedUtilities.GStr(value).Trim.Length > 0 Then
                    InstallDate = DateTimeOffset.Parse(value)
                End If
            End Set
        End Property
        <XmlIgnore()> Public Property LastVerificationDate As DateTimeOffset
        <XmlElement("LastVerificationDate")> Public Property LastVerificationDateForXML As String
            Get
                Return LastVerificationDate.ToString("G")
            End Get
            Set(value As String)
                If SharedUtilities.GStr(value).Trim.Length > 0 Then
                    LastVerificationDate = DateTimeOffset.Parse(value)
                End If
            End Set
        End Property
        <XmlIgnore()> Public Property LicenseDuration() As TimeSpan
        ''' <summary>
        ''' TimeSpan.ToString gives text such as "365.00:00:00", which TimeSpan.Parse reads back; a
        ''' blank value keeps the duration set by the constructor.
        ''' </summary>
        <XmlElement("LicenseDuration")> Public Property LicenseDurationForXML As String
            Get
                Return LicenseDuration.ToString
            End Get
            Set(value As String)
                If SharedUtilities.GStr(value).Trim.Length > 0 Then
                    LicenseDuration = TimeSpan.Parse(value)
                End If
            End Set
        End Property
        <XmlIgnore()> Public Property LicenseExpirationOverride() As DateTimeOffset
            Get
                Return _licenseExpirationOverride
            End Get
            Set(ByVal value As DateTimeOffset)
                _licenseExpirationOverride = value
                ' Only an override after 2000 counts, so the year-1 default never changes the
                ' duration.
                If _licenseExpirationOverride.Year > 2000 Then
                    ' This writes the auto-property's backing field directly. For example, an
                    ' override 30 days from now gives a duration of about 30 days, which shrinks
                    ' each time it is recomputed later.
                    _licenseDuration = TimeSpan.FromTicks(_licenseExpirationOverride.Ticks - DateTimeOffset.Now.Ticks)
                End If
            End Set
        End Property
        <XmlElement("LicenseExpirationOverride")> Public Property LicenseExpirationOverrideForXML As String
            Get
                Return _licenseExpirationOverride.ToString("G")
            End Get
            Set(value As String)
                ' This repeats the setter's logic against the field. A blank value keeps the
                ' previous override and duration. When elements arrive in declaration order, the
                ' duration computed here replaces the one read from LicenseDuration.
                If SharedUtilities.GStr(value).Trim.Length > 0 Then
                    _licenseExpirationOverride = DateTimeOffset.Parse(value)
                    If _licenseExpirationOverride.Year > 2000 Then
                        _licenseDuration = TimeSpan.FromTicks(_licenseExpirationOverride.Ticks - DateTimeOffset.Now.Ticks)
                    End If
                End If
            End Set
        End Property

        Public Property AllowTrial As Boolean
        <XmlIgnore()> Public Property TrialDuration() As TimeSpan
        <XmlElement("TrialDuration")> Public Property TrialDurationForXML As String
            Get
                Return TrialDuration.ToString
            End Get
            Set(value As String)
                If SharedUtilities.GStr(value).Trim.Length > 0 Then
                    TrialDuration = TimeSpan.Parse(value)
                End If
            End Set
        End Property
        Public Property LicensedObjects() As LicensedObjectList
        Sub New()
            ' This is one calendar year measured from today, so it is 365 or 366 days depending on
            ' whether a leap day falls inside it.
            Me.LicenseDuration = TimeSpan.FromTicks(Now.AddYears(1).Ticks - Now.Ticks)
            Serial = ""
            NumberOfLicenses = 0
            LicensedProduct = ""
            Type = BravaVio.LicensingMode.PerpetualMachineSerial
            RenewalKey = ""
            InstallDate = DateTimeOffset.Parse(Date.MinValue.ToString)
            LastVerificationDate = DateTimeOffset.Parse(Date.MinValue.ToString)
            AllowTrial = False
            ' This is one calendar month from today, which is 28 to 31 days.
            TrialDuration = TimeSpan.FromTicks(Now.AddMonths(1).Ticks - Now.Ticks)
            LicensedObjects = New LicensedObjectList

        End Sub
    End Class
    Partial Public Class LicensedObject

        <XmlIgnore> Public Property Name As String
        ''' <summary>
        ''' Name is stored in the XML in encoded form and decoded on load; ID, DBName, MachineName
        ''' and SerialNumber follow the same pattern.
        ''' </summary>
        <XmlElement("Name")> Public Property NameForXML As String
            Get
                Return HtmlEncodeValue(Name)
            End Get
            Set(value As String)
                Name = HtmlDecodeValue(value)
            End Set
        End Property
        Public Property Type As LicensedObjectType

        <XmlIgnore> Public Property ID As String
        <XmlElement("ID")> Public Property IDForXML As String
            Get
                Return HtmlEncodeValue(ID)
            End Get
            Set(value As String)
                ID = HtmlDecodeValue(value)
            End Set
        End Property

        <XmlIgnore> Public Property DBName As String
        <XmlElement("DBName")> Public Property DBNameForXML As String
            Get
                Return HtmlEncodeValue(DBName)
            End Get
            Set(value As String)
                DBName = HtmlDecodeValue(value)
            End Set
        End Property

        <XmlIgnore> Public Property MachineName As String
        <XmlElement("MachineName")> Public Property MachineNameForXML As String
            Get
                Return HtmlEncodeValue(MachineName)
            End Get
            Set(value As String)
                MachineName = HtmlDecodeValue(value)
            End Set
        End Property

        Public Property ForceDisable As Boolean
        <XmlIgnore> Public Property SerialNumber As String
        ''' <summary>
        ''' This is the last encoded field; ForceDisable and Type above are written as they are,
        ''' without encoding.
        ''' </summary>
        <XmlElement("SerialNumber")> Public Property SerialNumberForXML As String
            Get
                Return HtmlEncodeValue(SerialNumber)
            End Get
            Set(value As String)
                SerialNumber = HtmlDecodeValue(value)
            End Set
        End Property
    End Class

End Class
