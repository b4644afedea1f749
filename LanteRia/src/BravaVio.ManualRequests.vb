' Requests license data and session tokens from a licensing web service by hand-built form POSTs,
' and serves as the manual fallback for the LanteRia client. GetServerLicensingDataManual sends
' the serial, the product and ClientIdentifier (optionally followed by the master database name)
' and turns the reply into either a thrown error or a LicensingData object. RefreshToken runs the
' LanteRia login and refresh no more often than every 20 minutes, calling RefreshTokenManual when
' a Login throws. ClientIdentifier is the shared state: the token methods write it and the
' licensing request reads it. Option Compare Text makes = and <> string comparisons here
' case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class BravaVio


    ''' <summary>
    ''' Returns a LicensingData object only from the LicensingData branch. A WebServiceResponse with
    ''' a blank ErrorMessage returns Nothing, while a non-blank one throws with the serial in the
    ''' message.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Function GetServerLicensingDataManual(Serial As String, LicensedProduct As String, Optional ReturnAllLicensedObjects As Boolean = True) As LicensingData

        Dim retval As LicensingData = Nothing

        Dim DatabaseInfo As String = ""

        ' Any failure while reading the connection source or the master database name is
        ' swallowed, and DatabaseInfo keeps its initial value.
        Try
            If _connectionSource IsNot Nothing Then
                If CBool(_connectionSource.UseMasterDatabase) Then
                    DatabaseInfo = "" & GetMasterDBName() & ""
                End If
            End If
        Catch ex As Exception

        End Try

        ' With the default True, the database info is dropped. The master database name is
        ' appended to ClientIdentifier only when this is False and UseMasterDatabase is set.
        If ReturnAllLicensedObjects Then
            DatabaseInfo = ""
        End If

        Dim URI As String = ""

        URI = URI & ""
        URI = URI & ""
        URI = URI & ""
        URI = URI & ""
        ' Values are HTML-encoded, not URL-encoded, before they go into the form body.
        URI = URI & "serial=" & System.Net.WebUtility.HtmlEncode(Serial) & ""
        URI = URI & "&p=" & System.Net.WebUtility.HtmlEncode(LicensedProduct) & ""
        URI = URI & "" & System.Net.WebUtility.HtmlEncode("") & ""
        URI = URI & "" & System.Net.WebUtility.HtmlEncode(ClientIdentifier & DatabaseInfo) & ""
        URI = URI & ""
        URI = URI & ""
        URI = URI & ""

        Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create("")
        request.Method = "POST"
        request.Headers.Add("", "")
        request.ContentType = "application/x-www-form-urlencoded"
        request.MediaType = ""
        ' The length header and the Write call below both use Len(URI), so the declared size is
        ' the string's character count.
        request.ContentLength = Len(URI)

        Dim newStream As Stream = request.GetRequestStream()
        newStream.Write(StringToByteArray(URI), 0, Len(URI))
        newStream.Close()

        ' A non-success HTTP status makes GetResponse throw a WebException, which leaves this
        ' method unhandled.
        Dim response As System.Net.HttpWebResponse = request.GetResponse()
        Dim ResponseString As String = StreamToString(response.GetResponseStream())

        ' Replies that do not begin with <WebServiceResponse are written to the "BravaVio" event
        ' log and thrown with the raw response text.
        Dim rgxTest As New System.Text.RegularExpressions.Regex("^<WebServiceResponse")
        If Not rgxTest.IsMatch(ResponseString) Then

            EventLog.WriteEntry("BravaVio", "BravaVio:GetServerLicensingDataManual> " & ResponseString, EventLogEntryType.Error)
            Throw New Exception("BravaVio:GetServerLicensingDataManual> " & ResponseString)

        End If

        ' The branches below test this decoded and trimmed text, not the raw response.
        Dim ResultString As String = Trim(System.Net.WebUtility.HtmlDecode(rgxTest.Match(ResponseString).Value))

        If ResultString.StartsWith("<WebServiceResponse") Then

            Dim xmlserializer As New XmlSerializer(GetType(WebServiceResponse))
            Dim WebServiceResponse As WebServiceResponse = CType(xmlserializer.Deserialize(StringToStream(ResultString)), WebServiceResponse)

            If Len(Trim(WebServiceResponse.ErrorMessage)) > 0 Then
                Throw New Exception("BravaVio:GetServerLicensingDataManual> " & Serial & "; " & WebServiceResponse.ErrorMessage)
            End If

        ElseIf ResultString.Contains("") Then

            Try

                ' Leading characters are stripped until a '<' so the deserializer starts at an
                ' element. If no '<' exists, the string shrinks to empty, indexing it throws, and
                ' the Catch reports the reply as unreadable.
                Do While ResultString(0) <> "<"
                    ResultString = ResultString.Substring(1, Len(ResultString) - 1)
                Loop

                Dim xmlserializer As New XmlSerializer(GetType(LicensingData))
                retval = CType(xmlserializer.Deserialize(StringToStream(ResultString)), LicensingData)

            Catch ex As Exception

                ' Every read or deserialize failure ends up here. The original exception is
                ' discarded, and only the result text is kept in the log and the new exception.
                EventLog.WriteEntry("BravaVio", "BravaVio:GetServerLicensingDataManual> <LicensingData> can't be read; " & ResultString, EventLogEntryType.Error)
                Throw New Exception("BravaVio:GetServerLicensingDataManual> <LicensingData> can't be read; " & ResultString)

            End Try

        Else

            EventLog.WriteEntry("BravaVio", "BravaVio:GetServerLicensingDataManual> " & ResultString, EventLogEntryType.Error)
            Throw New Exception("BravaVio:GetServerLicensingDataManual> " & ResultString)

        End If

        Return retval

    End Function

    ''' <summary>
    ''' Runs a scalar query built with the database name on a connection from _connectionSource, and
    ''' converts the result with GStr. Failures in Open or in the query are swallowed, so callers
    ''' get the initial value instead of an exception.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Function GetDatabaseID() As String

        Dim DatabaseID As String = ""

        Try

            Dim sqlcon As New SqlConnection(GetConnectionString(_connectionSource))
            sqlcon.Open()

            Try

                DatabaseID = GStr(New SqlCommand("" & _connectionSource.DatabaseName & "", sqlcon).ExecuteScalar)

            Catch ex As Exception

            End Try

            sqlcon.Close()

        Catch ex As Exception

        End Try
        Return DatabaseID

    End Function

    ''' <summary>
    ''' The serializer is chosen from the runtime type of Input, so a Nothing argument throws at
    ''' GetType before anything is serialized.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Function SerializeObjectXML(ByVal Input As Object) As String
        Dim serializer As New XmlSerializer(Input.GetType())
        Dim buffer As New IO.MemoryStream
        serializer.Serialize(buffer, Input)
        Return StreamToString(buffer)
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Sub RefreshToken()
        Dim CurrentTime As DateTimeOffset = DateTimeOffset.Now
        ' A never-set _lastTokenRefreshTime has zero ticks, so the first call always passes the
        ' 20-minute check. For example, 19.9 minutes skips the refresh and 20.0 minutes runs it.
        Dim Elapsed As TimeSpan = TimeSpan.FromTicks(CurrentTime.Ticks - _lastTokenRefreshTime.Ticks)

        If Elapsed.TotalMinutes >= 20 Then
            Dim bravaVioServer As New LanteRia.LanteRia

            ' A blank ClientIdentifier means there is no session yet, so a login runs first. If
            ' Login throws, the manual HTTP path is used instead.
            If Len(Trim(ClientIdentifier)) = 0 Then
                Try
                    ClientIdentifier = bravaVioServer.Login(MD5(ProductKey & _configValue))
                Catch ex As Exception
                    Me.RefreshTokenManual()
                End Try
            End If

            ' The refresh runs even right after a fresh login. A False result triggers another
            ' login, with the same manual fallback.
            If Not bravaVioServer.RefreshToken(ClientIdentifier) Then

                Try
                    ClientIdentifier = bravaVioServer.Login(MD5(ProductKey & _configValue))
                Catch ex As Exception
                    Me.RefreshTokenManual()
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Posts the MD5 of ProductKey and _configValue and accepts three outcomes: a token, an error
    ''' response, or an unreadable reply that is thrown.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Sub RefreshTokenManual()

        Dim URI As String = ""
        URI = URI & ""
        URI = URI & ""
        URI = URI & ""
        URI = URI & ""
        URI = URI & "serial=" & MD5(ProductKey & _configValue) & ""
        URI = URI & ""
        URI = URI & ""
        URI = URI & ""

        Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create("")
        request.Method = "POST"
        request.Headers.Add("", "")
        request.ContentType = "application/x-www-form-urlencoded"
        request.MediaType = ""
        request.ContentLength = Len(URI)

        Dim newStream As Stream = request.GetRequestStream()
        newStream.Write(StringToByteArray(URI), 0, Len(URI))
        newStream.Close()

        Dim response As System.Net.HttpWebResponse = request.GetResponse()
        Dim ResponseString As String = StreamToString(response.GetResponseStream())

        Dim rgxTest As New System.Text.RegularExpressions.Regex("^<WebServiceResponse")
        If Not rgxTest.IsMatch(ResponseString) Then
            EventLog.WriteEntry("BravaVio", "BravaVio:RefreshTokenManual> " & ResponseString, EventLogEntryType.Error)
            Throw New Exception("BravaVio:RefreshTokenManual> " & ResponseString)
        End If

        Dim ResultString As String = System.Net.WebUtility.HtmlDecode(rgxTest.Match(ResponseString).Value)

        ' The length test uses trimmed text, but the untrimmed value is stored. For example, a
        ' 34-character reply that trims to 32 characters is saved with its spaces.
        If Len(Trim(ResultString)) = 32 Then

            ClientIdentifier = ResultString

        ElseIf ResultString.StartsWith("<WebServiceResponse") Then

            Dim xmlserializer As New XmlSerializer(GetType(WebServiceResponse))
            Dim WebServiceResponse As WebServiceResponse = CType(xmlserializer.Deserialize(StringToStream(ResultString)), WebServiceResponse)

            If Len(Trim(WebServiceResponse.ErrorMessage)) > 0 Then
                Throw New Exception("BravaVio:RefreshTokenManual> " & WebServiceResponse.ErrorMessage)
            End If

        Else

            ' Any other reply is logged to the event log and thrown, so the caller's RefreshToken
            ' sees an exception rather than a stale token.
            EventLog.WriteEntry("BravaVio", "BravaVio:RefreshTokenManual> <WebServiceResponse> could not be read; " & ResultString, EventLogEntryType.Error)
            Throw New Exception("BravaVio:RefreshTokenManual> <WebServiceResponse> could not be read; " & ResultString)

        End If

    End Sub

End Class
