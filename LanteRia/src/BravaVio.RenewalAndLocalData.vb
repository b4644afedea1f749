' Identifies what is licensed, requests licensing data from a remote service, applies renewal
' keys, and checks the current identity against a list of licensed objects. The mode in
' _licensingMode, unless overridden by a nonblank _fallbackLicensedObject, decides which identity
' GetLicensedObject and GetLicensedObjectName return. The manual update and renewal paths send
' that identity to the server together with ClientIdentifier. Replies are deserialized into
' WebServiceResponse, whose error message or success flag decides between a result, an exception
' or a refresh. Option Compare Text makes the plain = string comparisons here case-insensitive.
Option Compare Text

Imports System.Web
Imports System.Xml.Serialization
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports App.Helpers

Partial Public Class BravaVio

    ''' <summary>
    ''' Manually updates the licensing data by polling the webservice
    ''' </summary>
    Private Function UpdateLicensingDataManual(ByVal EncodedLicensingData As String, ByVal ResponseType As String) As WebServiceResponse
        ' The request body is built by hand, and each value goes through HtmlEncode so characters
        ' such as < or & in the data or identity cannot break the XML structure.
        Dim XMLString As String = ""
        XMLString = XMLString & "<?xml version=""1.0"" encoding=""utf-8""?>"
        XMLString = XMLString & "<BravaVio>"
        XMLString = XMLString & "<Request>"
        XMLString = XMLString & "<GetLicensingData>"
        XMLString = XMLString & "<LicensingData>" & HttpUtility.HtmlEncode(EncodedLicensingData) & "</LicensingData>"
        XMLString = XMLString & "<LicensedObject>" & HttpUtility.HtmlEncode(GetLicensedObject()) & "</LicensedObject>"
        XMLString = XMLString & "<ResponseType>" & HttpUtility.HtmlEncode(ResponseType) & "</ResponseType>"
        XMLString = XMLString & "<ClientID>" & HttpUtility.HtmlEncode(ClientIdentifier) & "</ClientID>"
        XMLString = XMLString & "</GetLicensingData>"
        XMLString = XMLString & "</Request>"
        XMLString = XMLString & "</BravaVio>"

        Dim ResponseString As String
        Dim ResponseXML As String

        Dim tRequest As HttpWebRequest = CType(WebRequest.Create("https://licensing.example/GetLicensingData_XML"), HttpWebRequest)
        tRequest.Method = "POST"
        tRequest.Headers.Add("SOAPAction", "https://licensing.example/GetLicensingData_XML")
        tRequest.ContentType = "application/x-www-form-urlencoded"
        tRequest.MediaType = "text/xml"
        ' The length is the character count, which equals the byte count written below because
        ' ASCIIEncoding emits exactly one byte per character.
        tRequest.ContentLength = XMLString.Length
        Dim tDataStream As Stream = tRequest.GetRequestStream
        Dim tEncoder As New ASCIIEncoding
        Dim tBuffer() As Byte = tEncoder.GetBytes(XMLString)
        tDataStream.Write(tBuffer, 0, XMLString.Length)
        tDataStream.Close()
        ' GetResponse throws a WebException for HTTP error statuses, so those replies never reach
        ' the regex checks below.
        ResponseString = New StreamReader(CType(tRequest.GetResponse, HttpWebResponse).GetResponseStream).ReadToEnd

        ' The lookbehind and lookahead capture everything from after the first opening string tag
        ' up to the last closing one; [\s\S]* is greedy and spans newlines, so a multi-line
        ' payload is taken whole.
        Dim RegexResponse As New Regex("(?<=<string[^>]*>)[\s\S]*(?=</string>)")

        If (RegexResponse.IsMatch(ResponseString)) Then
            ' The payload arrives HTML-encoded inside the wrapper, so it is decoded back into XML
            ' before the marker check and deserialization.
            ResponseXML = HttpUtility.HtmlDecode(RegexResponse.Match(ResponseString).Value)
            If ResponseXML.Contains("<WebServiceResponse") Then
                Dim tResponse As WebServiceResponse = DirectCast(New XmlSerializer(GetType(WebServiceResponse)).Deserialize(New StringReader(ResponseXML)), WebServiceResponse)
                ' Trim returns an empty string for Nothing, so a missing message counts as
                ' success, while any nonblank message turns the reply into an exception even if
                ' other fields are filled.
                If Trim(tResponse.ErrorMessage).Length > 0 Then
                    Throw New Exception("The license server " & Serial & " returned an error: " & tResponse.ErrorMessage)
                End If
                Return tResponse
            Else
                ' Both failure branches write the raw server text to the event log under the
                ' BravaVio source before throwing, so the text is kept even if a caller swallows
                ' the exception.
                EventLog.WriteEntry("BravaVio", "The server returned an unexpected response: " & ResponseXML, EventLogEntryType.Error)
                Throw New Exception("The server returned an unexpected response: " & ResponseXML)
            End If
        Else
            EventLog.WriteEntry("BravaVio", "The server encountered an error: " & ResponseString, EventLogEntryType.Error)
            Throw New Exception("The server encountered an error: " & ResponseString)
        End If
    End Function

    ''' <summary>
    ''' Applies a renewal key 
    ''' </summary>
    Public Function ApplyRenewalCode(ByVal RenewalKey As String) As Boolean
        ' The stored local data is reused with only the renewal key replaced, then sent whole as
        ' serialized XML; RefreshToken runs before the service call is made.
        Dim tLocalLicensingData As LicensingData = GetLocalLicensingData(LicensingMode.Unknown)
        tLocalLicensingData.RenewalKey = RenewalKey
        Dim tLanteRia As New LanteRia.LanteRia
        RefreshToken()
        Dim ServerResponse As String = tLanteRia.UpdateLicensingData2(SerializeObjectXML(tLocalLicensingData), GetLicensedObject, "", ClientIdentifier)
        ' Only the Success flag is read here. A rejected key returns False without consulting
        ' ErrorMessage, and RefreshLicensingData(True) is called only after success.
        If DirectCast(New XmlSerializer(GetType(WebServiceResponse)).Deserialize(New StringReader(ServerResponse)), WebServiceResponse).Success Then
            RefreshLicensingData(True)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gets the licensing data associated with the license
    ''' </summary>
    Public Function GetLicensingData() As LicensingData
        ' Passes LicensingMode.Unknown rather than the current mode.
        Return GetLocalLicensingData(LicensingMode.Unknown)
    End Function

    ''' <summary>
    ''' Returns the licensed object associated with the license 
    ''' </summary>
    Public Function GetLicensedObject() As String
        ' A nonblank fallback overrides every mode, so the same fixed value is returned whatever
        ' the machine or user.
        If Trim(_fallbackLicensedObject).Length <> 0 Then
            Return _fallbackLicensedObject
        End If
        Select Case _licensingMode
            Case LicensingMode.PerpetualMachineSerial
                Return Environment.MachineName
            Case LicensingMode.PerpetualWindowsUserSerial, LicensingMode.TimedWindowsUserLicense
                Return Environment.UserDomainName & "\" & Environment.UserName
            Case LicensingMode.TimedDBLicense
                Return GetDatabaseID()
            Case LicensingMode.TimedMachineLicense
                Return Environment.MachineName.ToUpper
            Case LicensingMode.PerpetualACTUserLicense, LicensingMode.TimedACTUserLicense
                Return _connectionSource.CurrentUser.ID.ToString.ToUpper
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the name of the licensed object
    ''' </summary>
    Public Function GetLicensedObjectName() As String
        ' Mirrors GetLicensedObject but returns display names: database mode gives the default
        ' database name instead of GetDatabaseID, and ACT-user modes give the user's name instead
        ' of its ID. Keep both case lists in step when adding modes.
        If Trim(_fallbackLicensedObject).Length <> 0 Then
            Return _fallbackLicensedObject
        End If
        Select Case _licensingMode
            Case LicensingMode.TimedDBLicense
                Return _connectionSource.DefaultDatabase.ToString
            Case LicensingMode.PerpetualWindowsUserSerial
                Return Environment.UserDomainName & "\" & Environment.UserName
            Case LicensingMode.PerpetualMachineSerial
                Return Environment.MachineName
            Case LicensingMode.PerpetualACTUserLicense, LicensingMode.TimedACTUserLicense
                Return _connectionSource.CurrentUser.Name.ToString
            Case LicensingMode.TimedMachineLicense
                Return Environment.MachineName.ToUpper
            Case LicensingMode.TimedWindowsUserLicense
                Return Environment.UserDomainName & "\" & Environment.UserName
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Indicates if the specified object is a licensed object
    ''' </summary>
    Private Function IsInLicensedObjects(ByVal ID As String, ByVal LicensedObjects As List(Of LicensedObject)) As Boolean
        Dim tFound As Boolean = False
        ' Machine is the starting value, so a mode not listed below is matched against Machine
        ' entries.
        Dim tLicensedObjectType As LicensedObjectType = LicensedObjectType.Machine
        Select Case _licensingMode
            Case LicensingMode.PerpetualMachineSerial, LicensingMode.TimedMachineLicense
                tLicensedObjectType = LicensedObjectType.Machine
            Case LicensingMode.PerpetualWindowsUserSerial, LicensingMode.TimedWindowsUserLicense
                tLicensedObjectType = LicensedObjectType.WindowsUser
            Case LicensingMode.TimedACTUserLicense, LicensingMode.PerpetualACTUserLicense
                tLicensedObjectType = LicensedObjectType.ACTUser
            Case LicensingMode.TimedDBLicense
                tLicensedObjectType = LicensedObjectType.Database
        End Select
        Try
            If IsNothing(_connectionSource) = False Then
                Dim tDatabaseName As String = CStr(_connectionSource.DefaultDatabase)
                Try
                    Dim tSQLConnection As New SqlClient.SqlConnection(SharedUtilities.GetConnectionString(_connectionSource))
                    tSQLConnection.Open()
                    Try
                        SharedUtilities.GStr(New SqlClient.SqlCommand("SELECT SYSTEM_USER", tSQLConnection).ExecuteScalar)
                    Catch ex As Exception
                    End Try
                    tSQLConnection.Close()
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
        For i As Integer = 0 To LicensedObjects.Count - 1
            ' An entry matches only with the same ID ignoring case, the type derived from the
            ' mode, and ForceDisable off; for example, ID "pc01" matches an entry "PC01" of type
            ' Machine in either machine mode.
            If LicensedObjects(i).ID.ToUpper = ID.ToUpper And LicensedObjects(i).Type = tLicensedObjectType And LicensedObjects(i).ForceDisable = False Then
                If tLicensedObjectType = LicensedObjectType.ACTUser Then
                    ' ACT-user entries also need a DBName that SharedUtilities recognises. A
                    ' matching entry on an unrecognised database does not end the loop, so a later
                    ' entry can still match.
                    If SharedUtilities.IsKnownDatabase(LicensedObjects(i).DBName) Then
                        tFound = True
                        Exit For
                    End If
                Else
                    tFound = True
                    Exit For
                End If
            End If
        Next
        ' An empty list, or no qualifying entry, returns False.
        Return tFound
    End Function

End Class
