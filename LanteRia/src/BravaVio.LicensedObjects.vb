Option Compare Text
Option Explicit On
Imports System
Imports App.Helpers

Partial Public Class BravaVio


    Partial Public Class LicensedObject
        Private _lastVerificationDate As DateTimeOffset

        ''' <summary>
        ''' XmlSerializer skips this property, so the date is written and read only through the
        ''' string property below, which uses a fixed text format.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public Property LastVerificationDate() As DateTimeOffset
            Get
                Return _lastVerificationDate
            End Get
            Set(ByVal value As DateTimeOffset)
                _lastVerificationDate = value
            End Set
        End Property

        <Xml.Serialization.XmlElement("LastVerificationDate")> _
        Public Property LastVerificationDateForXML() As String
            Get
                ' The "o" round-trip format keeps the offset. For example, the constructor default
                ' serializes as 2012-11-28T21:00:00.0000000-05:00, and DateTimeOffset.Parse in the
                ' setter reads that text back to the same instant and offset.
                Return LastVerificationDate.ToString("o")
            End Get
            Set(ByVal value As String)
                ' Blank or whitespace-only text leaves the current date unchanged, so an empty
                ' element keeps the constructor default. Non-blank text that Parse cannot read
                ' throws.
                If SharedUtilities.GStr(value).Trim.Length > 0 Then
                    LastVerificationDate = DateTimeOffset.Parse(value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' XmlSerializer needs this parameterless constructor. It sets every string member to empty
        ''' text, the type to Machine and the verification date to a fixed past instant.
        ''' </summary>
        Sub New()

            Name = ""
            Type = BravaVio.LicensedObjectType.Machine
            ID = ""
            DBName = ""
            MachineName = ""
            ForceDisable = False
            SerialNumber = ""
            LastVerificationDate = DateTimeOffset.Parse("2012-11-28T21:00:00.0000000-05:00")

        End Sub

        ''' <summary>
        ''' The defaults are applied first and then each one is overwritten by its argument. The
        ''' final state is therefore exactly the arguments, including Nothing if a caller passes it.
        ''' </summary>
        Sub New(ByVal Type As LicensedObjectType, ByVal Name As String, ByVal ID As String, ByVal DBName As String, ByVal MachineName As String, ByVal SerialNumber As String, ByVal ForceDisable As Boolean, ByVal LastVerificationDate As DateTimeOffset)

            Me.Name = ""
            Me.Type = BravaVio.LicensedObjectType.Machine
            Me.ID = ""
            Me.DBName = ""
            Me.MachineName = ""
            Me.ForceDisable = False
            Me.SerialNumber = ""
            Me.LastVerificationDate = DateTimeOffset.Parse("2012-11-28T21:00:00.0000000-05:00")

            Me.Type = Type
            Me.Name = Name
            Me.ID = ID
            Me.DBName = DBName
            Me.MachineName = MachineName
            Me.ForceDisable = ForceDisable
            Me.SerialNumber = SerialNumber
            Me.LastVerificationDate = LastVerificationDate
        End Sub

    End Class

    ''' <summary>
    ''' A plain result holder. A new instance reports failure with empty data and an empty message
    ''' until its properties are set.
    ''' </summary>
    Public Class WebServiceResponse
        Private _success As Boolean
        Private _data As String
        Private _errorMessage As String

        Sub New()

            Success = False
            Data = ""
            ErrorMessage = ""

        End Sub

        Public Property Success() As Boolean
            Get
                Return _success
            End Get
            Set(ByVal value As Boolean)
                _success = value
            End Set
        End Property

        Public Property Data() As String
            Get
                Return _data
            End Get
            Set(ByVal value As String)
                _data = value
            End Set
        End Property

        Public Property ErrorMessage() As String
            Get
                Return _errorMessage
            End Get
            Set(ByVal value As String)
                _errorMessage = value
            End Set
        End Property

    End Class

    Public Class LicensedObjectList
        Inherits List(Of LicensedObject)

        Sub New()

        End Sub

        ''' <summary>
        ''' This hides List.Add only when called through a LicensedObjectList reference. A call
        ''' through a List(Of LicensedObject) reference goes straight to the base Add and skips the
        ''' duplicate check and the database lookup.
        ''' </summary>
        Public Overloads Sub Add(ByRef TheObject As LicensedObject)

            Dim i As Integer
            Dim DBNAME As String
            Dim IDMatch As Boolean
            IDMatch = False
            For i = 0 To Me.Count - 1
                ' A duplicate needs ID, Name and DBName to all match, ignoring case. For example,
                ' an existing ("a1", "Bob", "db") matches a new ("A1", "bob", "DB"), so the new
                ' object is dropped without an error.
                If SharedUtilities.GStr(Me(i).ID).ToUpper = SharedUtilities.GStr(TheObject.ID).ToUpper And SharedUtilities.GStr(Me(i).Name).ToUpper = SharedUtilities.GStr(TheObject.Name).ToUpper And SharedUtilities.GStr(Me(i).DBName).ToUpper = SharedUtilities.GStr(TheObject.DBName).ToUpper Then
                    IDMatch = True
                End If
            Next
            If IDMatch Then
                ' Do Nothing - this object is already in the list
                Exit Sub
            End If

            ' Only ACTUser objects can have their DBName changed here. This needs a master
            ' connection and its flag property, read by name through CallByName, to be true.
            If TheObject.Type = LicensedObjectType.ACTUser Then
                If Not SharedUtilities.MasterConnectionInfo Is Nothing Then
                    If CBool(CallByName(SharedUtilities.MasterConnectionInfo, GetResourceString(3378), CallType.Get)) Then
                        DBNAME = CStr(CallByName(SharedUtilities.MasterConnectionInfo, GetResourceString(708), CallType.Get))
                        DBNAME = ""

                        '/////////////////////////////////////////////////////
                        '
                        'Ddetect the database that this user is linked to
                        '
                        '/////////////////////////////////////////////////////
                        Try
                            ' Any connection or query failure is swallowed, and DBNAME stays
                            ' empty.
                            Dim dbConn As New Data.SqlClient.SqlConnection(SharedUtilities.GetConnectionString(SharedUtilities.MasterConnectionInfo))
                            dbConn.Open()
                            Try
                                DBNAME = CStr((New Data.SqlClient.SqlCommand(GetResourceString(742), dbConn)).ExecuteScalar)
                            Catch ex As Exception
                            End Try
                            dbConn.Close()
                        Catch ex As Exception
                        End Try

                        ' DBName is replaced only when the current name is a known database, the
                        ' query returned non-blank text, and that text differs from the current
                        ' name ignoring case.
                        If SharedUtilities.IsKnownDatabase(SharedUtilities.GStr(TheObject.DBName)) AndAlso SharedUtilities.GStr(TheObject.DBName).ToString.ToUpper <> SharedUtilities.GStr(DBNAME).ToString.ToUpper And SharedUtilities.GStr(DBNAME).Trim.Length > 0 Then
                            '
                            'Update to the latest information...
                            '
                            TheObject.DBName = DBNAME
                        End If
                    End If
                End If
            End If

            ' The object is stored whether or not its DBName was updated.
            MyBase.Add(TheObject)

        End Sub

        ''' <summary>
        ''' Maps an index to text from the shared resource string table.
        ''' </summary>
        Private Shared Function GetResourceString(ByVal index As Integer) As String
            Return ResourceTable.StringTable.GetString(index)
        End Function

    End Class

    Partial Public Class SingleSerialException
        Inherits Exception

        Sub New(ByVal Message As String)

            MyBase.New()
            ' The base constructor gets no message, so the Message override below returns the
            ' stored text instead.
            _Message = Message

        End Sub

        Private _Message As String = ""
        Public Overrides ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property

    End Class

End Class
