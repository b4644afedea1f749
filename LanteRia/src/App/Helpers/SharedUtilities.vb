' Provides shared helpers for the rest of the application: symmetric encryption with an optional
' hex text form, registry reads, writes and deletes, network and connectivity checks through
' native calls, SQL Server lookups over the master connection, event-log writing, string, number
' and duration parsing, PAD file parsing, and XML escaping. Many helpers build on each other: GStr
' normalizes values for most string checks, GVal feeds GetNumberBefore, and GetNumberBefore feeds
' ParseDuration. The three SQL helpers get their connection string from GetConnectionString, which
' finds it by reflection on MasterConnectionInfo. Encryption state lives in shared module fields,
' so the key, IV and algorithm must be set before Encrypt or Decrypt runs. Option Compare Text
' makes =, <> and InStr in this file case-insensitive.
Option Compare Text

Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Namespace App.Helpers
Partial Module SharedUtilities

    ''' <summary>
    ''' Applied to EncryptionAlgorithm before each encryptor is created and before the first
    ''' decryptor is cached.
    ''' </summary>
    Private EncryptionIV() As Byte
    Private EncryptionKey() As Byte
    ''' <summary>
    ''' Shared algorithm instance; Encrypt reassigns its IV and Key from the two fields above on
    ''' every call.
    ''' </summary>
    Private EncryptionAlgorithm As SymmetricAlgorithm
    ''' <summary>
    ''' Compared with MasterDatabase in GetConnectionString; while the two are equal, the cached
    ''' string is returned without any reflection.
    ''' </summary>
    Private CachedConnectionKey As Object
    ''' <summary>
    ''' Last connection string found by GetConnectionString, with any "Pooling=False" text removed.
    ''' </summary>
    Private CachedConnectionString As String
    ''' <summary>
    ''' Late-bound object; the code here reads its MasterDatabase and DataConnection members at run
    ''' time.
    ''' </summary>
    Friend MasterConnectionInfo As Object
    Private InitializationState As Integer
    ''' <summary>
    ''' Built on the first Decrypt call and reused after that. Set it back to Nothing to make later
    ''' key or IV changes take effect for decryption.
    ''' </summary>
    Private CachedDecryptor As ICryptoTransform

#Region "Date functin overloads"
    ''' <summary>
    ''' Treats three cases as an empty date: year 1 (the Date default), a value equal to Nothing,
    ''' and any date in year 1900, not only its first day. For example, 1900-06-15 returns True and
    ''' 1901-01-01 returns False.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function DateIsNothing(ByVal Input As Date) As Boolean
        If Input.Year = 1 Then
            Return True
        ElseIf Input = Nothing Then
            Return True
        ElseIf Input.Year = 1900 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same empty-date rule for DateTimeOffset. The year is read from the value's own clock time,
    ''' without converting to UTC first.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function DateIsNothing(ByVal Input As DateTimeOffset) As Boolean
        If Input.Year = 1 Then
            Return True
        ElseIf Input = Nothing Then
            Return True
        ElseIf Input.Year = 1900 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Encryption"

    ''' <summary>
    ''' Converts the text to bytes with the system default encoding, encrypts them with a fresh
    ''' encryptor from the shared algorithm, and turns the cipher bytes back into a string with the
    ''' same encoding. With ASCIISafe the result goes through EncodeHex so it holds only hex digits;
    ''' Decrypt must then be called with ASCIISafe as well.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function Encrypt(ByVal Input As String, Optional ByVal ASCIISafe As Boolean = False) As String
        Dim inputArray() As Byte = StringToByteArray(Input)
        EncryptionAlgorithm.IV = EncryptionIV
        EncryptionAlgorithm.Key = EncryptionKey

        Dim tmpResult As String = ByteArrayToString(EncryptionAlgorithm.CreateEncryptor().TransformFinalBlock(inputArray, 0, inputArray.Length))

        If ASCIISafe Then
            Return EncodeHex(tmpResult)
        Else
            Return tmpResult
        End If

    End Function

    ''' <summary>
    ''' Reverses Encrypt: it undoes the hex step when ASCIISafe is set, then decrypts with the
    ''' cached decryptor. If decryption throws, for example on text that was never encrypted, the
    ''' input is returned as it stands (already hex-decoded when ASCIISafe is set), so plain text
    ''' passes through unchanged.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function Decrypt(ByVal Input As String, Optional ByVal ASCIISafe As Boolean = False) As String

        If ASCIISafe Then
            Input = DecodeHex(Input)
        End If

        Dim cipherBytes() As Byte = StringToByteArray(Input)

        ' The decryptor is created only once, so later changes to EncryptionKey or EncryptionIV do
        ' not reach it.
        If CachedDecryptor Is Nothing Then
            EncryptionAlgorithm.IV = EncryptionIV
            EncryptionAlgorithm.Key = EncryptionKey
            CachedDecryptor = EncryptionAlgorithm.CreateDecryptor()
        End If

        Try
            Return ByteArrayToString(CachedDecryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
        Catch ex As Exception
            Return Input
        End Try
    End Function

    ''' <summary>
    ''' Builds the reversed string one character at a time, from the last position down to the
    ''' first; "ab\cd" becomes "dc\ba", and empty input gives "". RegDeleteKey uses it to locate the
    ''' last backslash.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Private Function StrRev(ByVal Input As String) As String
        Dim ctr2 As Integer
        Dim str99 As String

        str99 = ""
        ctr2 = Len(Input)

        Do While ctr2 > 0
            str99 = str99 & Mid(Input, ctr2, 1)
            ctr2 -= 1
        Loop

        StrRev = str99
    End Function

    ''' <summary>
    ''' Writes each character's ANSI code as uppercase hex padded to two digits, so the output is
    ''' twice the input length. "A" gives "41" and a line feed (code 10) gives "0A". DecodeHex reads
    ''' these pairs back.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Private Function EncodeHex(ByVal Input As String) As String
        Dim ctr As Integer
        Dim tmpStr As String
        ' Encode everything as hex
        EncodeHex = ""
        For ctr = 1 To Len(Input)
            tmpStr = Hex(Asc(Mid(Input, ctr, 1)))
            If Len(tmpStr) = 1 Then
                tmpStr = "0" & tmpStr
            End If
            EncodeHex = EncodeHex & tmpStr
        Next
    End Function

    ''' <summary>
    ''' Parses the input two hex digits at a time into bytes, then decodes them with the default
    ''' encoding, so "4142" becomes "AB". An odd length makes the last Substring throw, and a
    ''' non-hex pair makes Convert.ToByte throw.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Private Function DecodeHex(ByVal Input As String) As String
        Dim buf As New List(Of Byte)
        For i As Integer = 0 To Input.Length - 1 Step 2
            buf.Add(Convert.ToByte(Input.Substring(i, 2), 16))
        Next
        Return ByteArrayToString(buf.ToArray)
    End Function

#End Region

#Region "Registry access"
    ' Direct registry access functions. Saves time if you just want to
    ' read/write a key in the registry.


    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function ReadRegStr(ByVal Hive As Microsoft.Win32.RegistryHive, _
                              ByVal Key As String, ByVal ValueName As String) As String
        ' Opens a registry key and returns the value of a given
        ' named entry.

        Dim objRegistryKey As RegistryKey = Nothing
        Dim objOut As RegistryKey = Nothing
        Dim ReturnValue As String = ""

        ' Maps the hive to its root key; DynData is mapped to the PerformanceData root. Any other
        ' value leaves the root as Nothing, so OpenSubKey below throws and the empty default is
        ' returned.
        Select Case Hive
            Case RegistryHive.CurrentUser
                objRegistryKey = Registry.CurrentUser
            Case RegistryHive.ClassesRoot
                objRegistryKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                objRegistryKey = Registry.CurrentConfig
            Case RegistryHive.LocalMachine
                objRegistryKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                objRegistryKey = Registry.PerformanceData
            Case RegistryHive.Users
                objRegistryKey = Registry.Users
            Case RegistryHive.DynData
                objRegistryKey = Registry.PerformanceData
        End Select

        Try
            ' The key is opened read-only. A missing key or value yields "", and CStr converts
            ' non-string data, so a DWORD 5 becomes "5". A value CStr cannot convert throws before
            ' ReturnValue changes, which also leaves "".
            objOut = objRegistryKey.OpenSubKey(Key, False)

            If objOut IsNot Nothing Then
                ReturnValue = CStr(objOut.GetValue(ValueName))
            End If
            If ReturnValue Is Nothing Then
                ReturnValue = ""
            End If
        Catch ex As Exception
        Finally
            ' Only the opened subkey is closed; the hive roots come from Registry and stay open.
            If objOut IsNot Nothing Then objOut.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the value converted with CInt, so a string value "12" gives 12. It returns 0 when
    ''' the hive, key or value is missing or the conversion throws.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function ReadRegDWORD(ByVal Hive As Microsoft.Win32.RegistryHive, _
                                ByVal Key As String, ByVal ValueName As String) As Integer
        Dim objRegistryKey As RegistryKey = Nothing
        Dim objOut As RegistryKey = Nothing

        ReadRegDWORD = 0

        Select Case Hive
            Case RegistryHive.CurrentUser
                objRegistryKey = Registry.CurrentUser
            Case RegistryHive.ClassesRoot
                objRegistryKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                objRegistryKey = Registry.CurrentConfig
            Case RegistryHive.LocalMachine
                objRegistryKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                objRegistryKey = Registry.PerformanceData
            Case RegistryHive.Users
                objRegistryKey = Registry.Users
            Case RegistryHive.DynData
                objRegistryKey = Registry.PerformanceData
        End Select

        Try
            objOut = objRegistryKey.OpenSubKey(Key)

            If (objOut IsNot Nothing) Then
                ReadRegDWORD = CInt(objOut.GetValue(ValueName))
            End If
            If ReadRegDWORD = Nothing Then
                ReadRegDWORD = 0
            End If
        Catch ex As Exception
        Finally
            If objOut IsNot Nothing Then objOut.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored byte array, or an empty array when the key or value is missing. The
    ''' assignment from Object to Byte() is checked at run time, so a value of another type throws
    ''' inside the Try and the method returns Nothing instead of an empty array.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function ReadRegBinary(ByVal Hive As Microsoft.Win32.RegistryHive, _
                                  ByVal Key As String, ByVal ValueName As String) As Byte()
        Dim objRegistryKey As RegistryKey = Nothing
        Dim objOut As RegistryKey = Nothing
        Dim retvalue() As Byte = Nothing

        Select Case Hive
            Case RegistryHive.CurrentUser
                objRegistryKey = Registry.CurrentUser
            Case RegistryHive.ClassesRoot
                objRegistryKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                objRegistryKey = Registry.CurrentConfig
            Case RegistryHive.LocalMachine
                objRegistryKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                objRegistryKey = Registry.PerformanceData
            Case RegistryHive.Users
                objRegistryKey = Registry.Users
            Case RegistryHive.DynData
                objRegistryKey = Registry.PerformanceData
        End Select

        Try
            objOut = objRegistryKey.OpenSubKey(Key)

            If objOut IsNot Nothing Then
                retvalue = objOut.GetValue(ValueName)
            End If

            If retvalue Is Nothing Then
                retvalue = New Byte() {}
            End If
        Catch ex As Exception
        Finally
            If objOut IsNot Nothing Then objOut.Close()
        End Try

        Return retvalue
    End Function

    ''' <summary>
    ''' Creates each missing level of Key below the hive, writes the string value and returns True.
    ''' On any exception it returns False and, unless NoErrors is set, shows a message box naming
    ''' the value and the hive.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function WriteRegStr(ByVal Hive As Microsoft.Win32.RegistryHive, _
                                ByVal Key As String, ByVal ValueName As String, _
                                ByVal Value As String, Optional ByVal NoErrors As Boolean = False) As Boolean
        Dim objRegistryKey As RegistryKey
        Dim objWrite As RegistryKey
        Dim arr() As String
        Dim ctr As Integer
        Dim ubVal As Integer

        Try
            ' A hive of 0 matches no RegistryHive member, so it is treated as CurrentUser.
            If CInt(Hive) = 0 Then Hive = RegistryHive.CurrentUser

            objRegistryKey = Nothing
            objWrite = Nothing

            Select Case Hive
                Case RegistryHive.CurrentUser
                    objRegistryKey = Registry.CurrentUser
                Case RegistryHive.ClassesRoot
                    objRegistryKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    objRegistryKey = Registry.CurrentConfig
                Case RegistryHive.LocalMachine
                    objRegistryKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    objRegistryKey = Registry.PerformanceData
                Case RegistryHive.Users
                    objRegistryKey = Registry.Users
                Case RegistryHive.DynData
                    objRegistryKey = Registry.PerformanceData
            End Select

            ' The path is walked one level at a time. For "Software\A\B" the loop creates and
            ' opens Software under the root, then A under Software, then B under A, opening each
            ' one writable.
            arr = Split(Key, "\")

            ubVal = arr.Length - 1
            For ctr = 0 To ubVal
                If objWrite IsNot Nothing Then
                    objWrite.CreateSubKey(arr(ctr)).Close()
                    ' The parent is closed only after the child has been opened from it, so one
                    ' opened subkey is carried across iterations; the root from Registry is never
                    ' closed.
                    Dim parentKey As RegistryKey = objWrite
                    objWrite = parentKey.OpenSubKey(arr(ctr), True)
                    parentKey.Close()
                Else
                    objRegistryKey.CreateSubKey(arr(ctr)).Close()
                    objWrite = objRegistryKey.OpenSubKey(arr(ctr), True)
                End If
            Next

            objWrite.SetValue(ValueName, Value)
            objWrite.Close()

            Return True
        Catch ex As Exception
            If Not NoErrors Then
                MsgBox("Error writing value '" & ValueName & _
                       "' to registry hive " & [Enum].GetName(GetType(RegistryHive), Hive) & _
                       " - Error = " & ex.Message, MsgBoxStyle.OkOnly)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks and creates the path the same way as WriteRegStr, but stores an Integer, which
    ''' SetValue writes as a DWORD. Failure is reported only through the False result: there is no
    ''' message box and no zero-hive default.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function WriteRegDWord(ByVal Hive As Microsoft.Win32.RegistryHive, _
                                ByVal Key As String, ByVal ValueName As String, _
                                ByVal Value As Integer) As Boolean
        Dim objRegistryKey As RegistryKey
        Dim objWrite As RegistryKey
        Dim arr() As String
        Dim ctr As Integer
        Dim ubVal As Integer

        Try
            objRegistryKey = Nothing
            objWrite = Nothing
            Select Case Hive
                Case RegistryHive.CurrentUser
                    objRegistryKey = Registry.CurrentUser
                Case RegistryHive.ClassesRoot
                    objRegistryKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    objRegistryKey = Registry.CurrentConfig
                Case RegistryHive.LocalMachine
                    objRegistryKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    objRegistryKey = Registry.PerformanceData
                Case RegistryHive.Users
                    objRegistryKey = Registry.Users
                Case RegistryHive.DynData
                    objRegistryKey = Registry.PerformanceData
            End Select

            arr = Split(Key, "\")

            ubVal = arr.Length - 1
            For ctr = 0 To ubVal
                If objWrite IsNot Nothing Then
                    objWrite.CreateSubKey(arr(ctr)).Close()
                    Dim parentKey As RegistryKey = objWrite
                    objWrite = parentKey.OpenSubKey(arr(ctr), True)
                    parentKey.Close()
                Else
                    objRegistryKey.CreateSubKey(arr(ctr)).Close()
                    objWrite = objRegistryKey.OpenSubKey(arr(ctr), True)
                End If
            Next

            objWrite.SetValue(ValueName, Value)
            objWrite.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the path the same way as WriteRegStr and stores the byte array as a binary value. It
    ''' returns no result and discards every exception, so callers cannot tell whether the write
    ''' took place.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Sub WriteRegBinary(ByVal Hive As Microsoft.Win32.RegistryHive, _
                                ByVal Key As String, ByVal ValueName As String, _
                                ByVal Value() As Byte)
        Dim objRegistryKey As RegistryKey = Nothing
        Dim objWrite As RegistryKey = Nothing
        Dim strvalues() As String
        Dim ctr As Integer
        Dim ubVal As Integer

        Select Case Hive
            Case RegistryHive.CurrentUser
                objRegistryKey = Registry.CurrentUser
            Case RegistryHive.ClassesRoot
                objRegistryKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                objRegistryKey = Registry.CurrentConfig
            Case RegistryHive.LocalMachine
                objRegistryKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                objRegistryKey = Registry.PerformanceData
            Case RegistryHive.Users
                objRegistryKey = Registry.Users
            Case RegistryHive.DynData
                objRegistryKey = Registry.PerformanceData
        End Select

        Try
            strvalues = Split(Key, "\")

            ubVal = strvalues.Length - 1
            For ctr = 0 To ubVal
                If objWrite IsNot Nothing Then
                    objWrite.CreateSubKey(strvalues(ctr)).Close()
                    Dim parentKey As RegistryKey = objWrite
                    objWrite = parentKey.OpenSubKey(strvalues(ctr), True)
                    parentKey.Close()
                Else
                    objRegistryKey.CreateSubKey(strvalues(ctr)).Close()
                    objWrite = objRegistryKey.OpenSubKey(strvalues(ctr), True)
                End If
            Next

            objWrite.SetValue(ValueName, Value)
            objWrite.Close()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Splits Key at its last backslash into a parent path and a final name, opens the parent
    ''' writable, and deletes the final name with its whole subtree. For "Software\Vendor\App" (19
    ''' characters), the reversed string has its backslash at position 4. The parent is then the
    ''' first 19-4=15 characters, "Software\Vendor", and the tail starts at 19-4+2=17 with length 3,
    ''' giving "App". Failures, including a missing parent, are swallowed.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Sub RegDeleteKey(ByVal Hive As Microsoft.Win32.RegistryHive, _
        ByVal Key As String)
        Dim objOut As RegistryKey = Nothing
        Dim objLcKey As RegistryKey = Nothing
        Dim subkey As String
        Dim tailkey As String
        Dim ctr As Integer

        Select Case Hive
            Case RegistryHive.CurrentUser
                objLcKey = Registry.CurrentUser
            Case RegistryHive.ClassesRoot
                objLcKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                objLcKey = Registry.CurrentConfig
            Case RegistryHive.LocalMachine
                objLcKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                objLcKey = Registry.PerformanceData
            Case RegistryHive.Users
                objLcKey = Registry.Users
            Case RegistryHive.DynData
                objLcKey = Registry.PerformanceData
        End Select

        Try
            ' A key with no backslash gives 0 here, which makes the tail's Mid length negative.
            ' The resulting exception is caught and nothing is deleted.
            ctr = InStr(StrRev(Key), "\")
            subkey = Mid(Key, 1, Len(Key) - ctr)
            tailkey = Mid(Key, Len(Key) - ctr + 2, ctr - 1)
            objOut = objLcKey.OpenSubKey(subkey, True)
            objOut.DeleteSubKeyTree(tailkey)
        Catch ex As Exception
        Finally
            If objOut IsNot Nothing Then objOut.Close()
        End Try
    End Sub

#End Region

#Region "Byte Array Conversions"

    ''' <summary>
    ''' Encrypt, Decrypt, DecodeHex, GStr, StringToStream and Base64Encode all depend on this pair
    ''' using the system default encoding. Bytes produced on one machine read back the same only
    ''' where the default code page matches.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function StringToByteArray(ByVal Input As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(Input)
    End Function

    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function ByteArrayToString(ByVal arrInput() As Byte) As String
        Return System.Text.Encoding.Default.GetString(arrInput)
    End Function

#End Region

#Region "Online check"

    ''' <summary>
    ''' Three string pointers in sequence, read back from the buffer that WNetGetUniversalName
    ''' fills.
    ''' </summary>
    Private Structure UniversalNameInfo
        <MarshalAs(UnmanagedType.LPTStr)> Public UniversalName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public ConnectionName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public RemainingPath As String
    End Structure

    ''' <summary>
    ''' Auto selects the ANSI or Unicode export to match the LPTStr fields above. The size is passed
    ''' by reference, so the call can write a size back.
    ''' </summary>
    Private Declare Auto Function WNetGetUniversalName Lib "mpr.dll" _
        (ByVal lpLocalPath As String, ByVal dwInfoLevel As UniversalNameInfoLevel, _
        ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer

    ''' <summary>
    ''' Reports connection flags through lpdwFlags and returns False when it finds no connection.
    ''' </summary>
    Private Declare Function InternetGetConnectedState Lib "wininet.dll" _
    (ByRef lpdwFlags As Integer, _
    ByVal dwReserved As Integer) As Boolean

    ''' <summary>
    ''' Returns False when InternetGetConnectedState returns False. Otherwise it returns True only
    ''' if at least one of the bits 1, 2, 4 or 16 is set in the flags. Flags of 3 pass the first
    ''' test, while flags of 32 alone match none and give False.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function IsOnline() As Boolean

        Dim state As Long
        Dim state32 As Integer
        state = 0

        If Not InternetGetConnectedState(state32, 0&) Then
            Return False
        End If
        state = state32
        If ((state And 2) > 0) Then
            Return True
        ElseIf ((state And 1) > 0) Then
            Return True
        ElseIf ((state And 4) > 0) Then
            Return True
        ElseIf ((state And 16) > 0) Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "SQL database functions"

    ''' <summary>
    ''' Asks the server which database the master connection string actually opens, running "select
    ''' 1" as a probe before "SELECT db_name()". If the connection, the probe or the query fails, or
    ''' the answer is blank, it returns the configured MasterConnectionInfo.MasterDatabase instead.
    ''' Every error is swallowed.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GetMasterDBName() As String
        Dim ret As String
        Dim check As String

        ret = CStr(MasterConnectionInfo.MasterDatabase)
        check = ""
        Try
            Dim cnn As New SqlConnection(GetConnectionString(MasterConnectionInfo))
            cnn.Open()
            Dim testcon As Boolean = False
            Try
                ' The probe must return exactly 1; a result CInt cannot convert throws, and the
                ' inner Catch leaves testcon False.
                testcon = CInt(New SqlCommand("select 1", cnn).ExecuteScalar) = 1
            Catch ex As Exception
            End Try
            If testcon Then
                Try
                    check = CStr(New SqlCommand("SELECT db_name()", cnn).ExecuteScalar)
                Catch ex As Exception
                End Try
            End If
            cnn.Close()
        Catch ex As Exception
        End Try
        If GStr(check).Trim.Length <> 0 Then
            Return check
        Else
            Return ret
        End If

    End Function

    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GetMasterMachineName() As String
        Dim ret As String
        Dim check As String

        ret = CStr(MasterConnectionInfo.MasterDatabase)
        check = ""
        Try
            Dim cnn As New SqlConnection(GetConnectionString(MasterConnectionInfo))
            cnn.Open()
            Dim testcon As Boolean = False
            Try
                testcon = CInt(New SqlCommand("select 1", cnn).ExecuteScalar) = 1
            Catch ex As Exception
            End Try
            If testcon Then
                Try
                    check = CStr(New SqlCommand("select @@servername", cnn).ExecuteScalar)
                Catch ex As Exception
                End Try
            End If
            cnn.Close()
        Catch ex As Exception
        End Try
        If GStr(check).Trim.Length <> 0 Then
            Return check
        Else
            Return ret
        End If

    End Function

    ''' <summary>
    ''' Returns False for a blank name or when MasterConnectionInfo is Nothing. A name equal to the
    ''' master database, ignoring case, is accepted without a query. Any other name is looked up in
    ''' sysdatabases over the master connection, and the query's 0 or 1 becomes the result;
    ''' connection or query failures leave False.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function IsKnownDatabase(ByVal DBName As String) As Boolean
        Dim known As Boolean = False
        If GStr(DBName).Trim.Length > 0 Then
            Try
                If MasterConnectionInfo IsNot Nothing Then
                    If DBName.ToUpper = MasterConnectionInfo.MasterDatabase.ToUpper Then
                        known = True
                    Else
                        Try
                            Dim cnn As New SqlConnection(GetConnectionString(MasterConnectionInfo))
                            cnn.Open()
                            Try
                                ' The name is sent as a parameter in upper case, so the lookup
                                ' relies on the server's collation for case matching.
                                Dim cmd As New SqlCommand("if not exists (select name from [sysdatabases] where name = @DBName) select 0 else select 1", cnn)
                                cmd.Parameters.AddWithValue("@DBName", DBName.ToUpper)
                                known = CBool(cmd.ExecuteScalar)
                            Catch ex As Exception
                                ' Diagnostic entries are written only on a machine named GATEWAY:
                                ' here for query errors, and below for every result.
                                If Environment.MachineName.ToUpper = "GATEWAY" Then
                                    CreateEventLog("BravaVio", "Error checking whether database [" & DBName & "] exists: " & ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Information)
                                End If
                            End Try
                            cnn.Close()
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
        If Environment.MachineName.ToUpper = "GATEWAY" Then
            CreateEventLog("BravaVio", "Database check returned " & known.ToString() & " for database (" & DBName & ")", EventLogEntryType.Information)
        End If
        Return known
    End Function

#End Region

#Region "Event Log functions"
    '
    'This method checks to see if an application has been registered with the event log.
    'If it hasn't, the source is registered, or the Application source is used instead.
    '
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Sub CreateEventLog(ByVal AppName As String, ByVal Message As String, ByVal Type As EventLogEntryType)
        Try
            Dim registered As Boolean = False
            ' Any exception from the source checks or from the write is swallowed by the outer
            ' Try, so a logging failure never reaches the caller.
            If Not System.Diagnostics.EventLog.SourceExists(AppName) Then
                Try
                    System.Diagnostics.EventLog.CreateEventSource( _
                        AppName, "Application")
                    registered = True
                Catch ex As Exception
                End Try
                If registered = False Then
                    AppName = "Application"
                    registered = True
                End If
            Else
                registered = True
            End If
            If registered = True Then
                System.Diagnostics.EventLog.WriteEntry(AppName, Message, Type)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "String conversion"

    ''' <summary>
    ''' Turns any value into a string: DBNull and Nothing give "", a byte array is decoded with the
    ''' default encoding, and anything else goes through ToString, then CStr, then "" if both throw.
    ''' Callers here apply .Trim directly to its result.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GStr(ByVal Input As Object) As String
        Dim ret As String
        If TypeOf Input Is DBNull Then
            ret = ""
        ElseIf Input Is Nothing Then
            ret = ""
        ElseIf TypeOf Input Is Byte() Then
            ret = ByteArrayToString(DirectCast(Input, Byte()))
        Else
            Try
                ret = Input.ToString()
            Catch ex As Exception
                Try
                    ret = CStr(Input)
                Catch ex2 As Exception
                    ret = ""
                End Try
            End Try
        End If
        Return ret
    End Function

#End Region

#Region "MD5"
    ''' <summary>
    ''' Hashes the ASCII bytes of Seed and returns the 16-byte digest as 32 lowercase hex
    ''' characters, two per byte through the "x2" format. Characters outside ASCII are encoded as
    ''' "?" before hashing, so "é" and "ü" give the same hash.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function MD5(ByVal Seed As String) As String
        Dim i As Integer
        Dim seedBytes() As Byte
        Dim hash() As Byte

        seedBytes = Encoding.ASCII.GetBytes(Seed)

        hash = (New System.Security.Cryptography.MD5CryptoServiceProvider).ComputeHash(seedBytes)

        Dim Builder As New System.Text.StringBuilder(hash.Length)
        For i = 0 To hash.Length - 1
            Builder.Append(hash(i).ToString("x2"))
        Next

        Return Builder.ToString()
    End Function

#End Region

#Region "Registry Names"

    ''' <summary>
    ''' Keeps only the characters Char.IsLetterOrDigit accepts, dropping spaces, punctuation and
    ''' backslashes; "My App-2.0" becomes "MyApp20".
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GetRegistryName(ByVal Input As String) As String
        Dim ctr As Integer
        Dim registryName As New StringBuilder()

        For ctr = 0 To Input.Length - 1
            If Char.IsLetterOrDigit(Input(ctr)) Then
                registryName.Append(Input(ctr))
            End If
        Next
        Return registryName.ToString
    End Function

#End Region

#Region "Application functions"

    ''' <summary>
    ''' Finds, by reflection, the first non-public instance field of ACTFM.DataConnection whose
    ''' value is a SqlConnection, and takes its connection string with "Pooling=False" removed, so
    ''' pooling returns to its default. The string is cached and reused while CachedConnectionKey
    ''' equals ACTFM.MasterDatabase. If no such field exists the result is "". Any exception shows a
    ''' message box with the stack trace and also returns "".
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GetConnectionString(ByVal ACTFM As Object) As String
        Try
            Dim field As System.Reflection.FieldInfo
            Dim fields() As System.Reflection.FieldInfo
            Dim ctr As Integer

            If CachedConnectionKey <> ACTFM.MasterDatabase Then
                fields = ACTFM.DataConnection.GetType.GetFields(Reflection.BindingFlags.NonPublic _
                Or Reflection.BindingFlags.Instance)

                ctr = 0
                While ctr < fields.Length
                    field = fields(ctr)

                    ' Option Compare Text lets this upper-case literal equal
                    ' "System.Data.SqlClient.SqlConnection". A field holding Nothing throws on
                    ' GetType and ends in the Catch below.
                    If field.GetValue(ACTFM.DataConnection).GetType.ToString = "SYSTEM.DATA.SQLCLIENT.SQLCONNECTION" Then
                        CachedConnectionString = field.GetValue(ACTFM.DataConnection).ConnectionString.ToString().Replace("Pooling=False", "")
                        Return CachedConnectionString
                    End If
                    ctr += 1
                End While
                Return ""
            Else
                Return CachedConnectionString
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
        End Try

        Return ""
    End Function

#End Region

#Region "Stream functions"

    ''' <summary>
    ''' Rewinds to the start and reads the remaining text with StreamReader's default handling,
    ''' which is UTF-8 unless a byte order mark says otherwise. If setting Position throws, as it
    ''' does on a stream that cannot seek, reading starts from the current position.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function StreamToString(ByVal Input As System.IO.Stream) As String
        Try
            Input.Position = 0
            Return New StreamReader(Input).ReadToEnd()
        Catch ex As Exception
            Return New StreamReader(Input).ReadToEnd()
        End Try
    End Function

    ''' <summary>
    ''' Same rewind-then-read, using a caller-chosen encoding; a byte order mark in the stream can
    ''' still override it.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function StreamToString(ByVal Input As System.IO.Stream, ByVal Encoding As Encoding) As String
        Try
            Input.Position = 0
            Return New StreamReader(Input, Encoding).ReadToEnd()
        Catch ex As Exception
            Return New StreamReader(Input, Encoding).ReadToEnd()
        End Try
    End Function

    ''' <summary>
    ''' Encodes through StringToByteArray, so StreamToString with Encoding.Default returns the same
    ''' text for characters the default code page can represent. The MemoryStream starts at position
    ''' 0.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function StringToStream(ByVal Input As String) As System.IO.Stream
        Dim buffer() As Byte = StringToByteArray(Input)
        Return New System.IO.MemoryStream(buffer)
    End Function

#End Region

#Region "Duration Functions"

    ''' <summary>
    ''' Adds up hours, minutes, seconds, days, weeks, 30-day months and years found in free text,
    ''' each read from digits written directly before a unit marker. For "2HR30MIN", the HR test
    ''' gives 2 and the MIN test gives 30, and no other marker occurs, so the result is 2:30:00.
    ''' Within each group only the first listed marker present is used. A number separated from its
    ''' unit by a space reads as 0.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function ParseDuration(ByVal Input As String) As TimeSpan
        Dim inputequal As String
        Dim ts As TimeSpan
        Dim nnow As Date
        Dim nowTicks As Long
        Dim secondts As TimeSpan

        inputequal = UCase(Input)
        ts = New TimeSpan

        If IsInStr(inputequal, "HR") Then
            ts = ts.Add(TimeSpan.FromHours(GetNumberBefore(inputequal, "HR")))
        ElseIf IsInStr(inputequal, "HOURS") Then
            ts = ts.Add(TimeSpan.FromHours(GetNumberBefore(inputequal, "HOURS")))
        ElseIf IsInStr(inputequal, "HOUR") Then
            ts = ts.Add(TimeSpan.FromHours(GetNumberBefore(inputequal, "HOUR")))
        ElseIf IsInStr(inputequal, "H") Then
            ts = ts.Add(TimeSpan.FromHours(GetNumberBefore(inputequal, "H")))
        End If

        If IsInStr(inputequal, "MIN") Then
            ts = ts.Add(TimeSpan.FromMinutes(GetNumberBefore(inputequal, "MIN")))
        ElseIf IsInStr(inputequal, "MINUTES") Then
            ts = ts.Add(TimeSpan.FromMinutes(GetNumberBefore(inputequal, "MINUTES")))
        ElseIf IsInStr(inputequal.Replace("MONTH", " "), "M") Then
            ts = ts.Add(TimeSpan.FromMinutes(GetNumberBefore(inputequal.Replace("MONTH", " "), "M")))
        ElseIf IsInStr(inputequal, "MINS") Then
            ts = ts.Add(TimeSpan.FromMinutes(GetNumberBefore(inputequal, "MINS")))
        End If

        If IsInStr(inputequal, "SECS") Then
            ' Seconds are read with "S" as the marker; for "5SECS" the regex matches "5S" and
            ' gives 5.
            ts = ts.Add(TimeSpan.FromSeconds(GetNumberBefore(inputequal, "S")))
        ElseIf IsInStr(inputequal, "SEC") Then
            ts = ts.Add(TimeSpan.FromSeconds(GetNumberBefore(inputequal, "SEC")))
        ElseIf IsInStr(inputequal, "SECOND") Then
            ts = ts.Add(TimeSpan.FromSeconds(GetNumberBefore(inputequal, "SECOND")))
        ElseIf IsInStr(inputequal, "SECONDS") Then
            ts = ts.Add(TimeSpan.FromSeconds(GetNumberBefore(inputequal, "SECONDS")))
        End If

        ' Any D, including the one in DAY, selects this branch. "3DAYS" gives 3 days through the
        ' pattern "[0-9]+D".
        If IsInStr(inputequal, "D") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "D")))
        ElseIf IsInStr(inputequal, "DAY") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "DAY")))
        ElseIf IsInStr(inputequal, "DAYS") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "DAYS")))
        End If

        ' Any W selects this branch, and the number is multiplied by 7, so "2W" and "2WEEKS" both
        ' add 14 days.
        If IsInStr(inputequal, "W") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "W") * 7))
        ElseIf IsInStr(inputequal, "WK") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "WK") * 7))
        ElseIf IsInStr(inputequal, "WEEK") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "WEEK") * 7))
        ElseIf IsInStr(inputequal, "WEEKS") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "WEEKS") * 7))
        End If

        ' Each month counts as exactly 30 days, so "2MONTH" adds 60 days.
        If IsInStr(inputequal, "MONTH") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "MONTH") * 30))
        ElseIf IsInStr(inputequal, "MONTHS") Then
            ts = ts.Add(TimeSpan.FromDays(GetNumberBefore(inputequal, "MONTHS") * 30))
        End If

        ' secondts spans from one year ago to now, so it holds 365 or 366 days depending on
        ' whether that span includes 29 February. Each year in the input is multiplied by it.
        nnow = Now
        nowTicks = nnow.Ticks
        nnow = Now.AddYears(-1)
        secondts = TimeSpan.FromTicks(nowTicks - nnow.Ticks)

        If IsInStr(inputequal, "YEAR") Then
            ts = ts.Add(TimeSpan.FromTicks(CLng(GetNumberBefore(inputequal, "YEAR") * secondts.Ticks)))
        ElseIf IsInStr(inputequal, "YEARS") Then
            ts = ts.Add(TimeSpan.FromTicks(CLng(GetNumberBefore(inputequal, "YEARS") * secondts.Ticks)))
        End If

        Return ts

    End Function

#End Region

#Region "Numbers"
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function IsInStr(ByVal Haystack As String, ByVal Needle As String) As Boolean
        Return IsInStr(Haystack, Needle, 1)
    End Function

    ''' <summary>
    ''' With a count above 1, occurrences are counted by how much the string shrinks when every
    ''' Needle is removed. In "a,b,c", removing "," takes the length from 5 to 3, so (5-3)/1 = 2 and
    ''' a count of 2 returns True. That path uses String.Replace, which matches case exactly, while
    ''' the single-occurrence path uses InStr, which is case-insensitive here.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function IsInStr(ByVal Haystack As String, ByVal Needle As String, ByVal NumberOfInstances As Integer) As Boolean
        Dim working As String
        IsInStr = False
        If NumberOfInstances > 1 Then
            working = Haystack.Replace(Needle, "")
            If CInt((Haystack.Length - working.Length) / Needle.Length) < NumberOfInstances Then
                IsInStr = False
            Else
                IsInStr = True
            End If
        Else
            IsInStr = InStr(GStr(Haystack), Needle) <> 0
        End If
    End Function

    ''' <summary>
    ''' Returns the first run of digits directly followed by Needle, or 0 when Needle is absent or
    ''' no digits touch it. Only whole digits count: in "1.5HR" the match is "5HR", so the result is
    ''' 5. The regex is case-sensitive; ParseDuration passes upper-case text and upper-case needles.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GetNumberBefore(ByVal Input As String, ByVal Needle As String) As Double
        If Not IsInStr(Input, Needle) Then Return 0

        Return GVal(New Regex("[0-9]+" & Needle).Match(Input).Groups(0).ToString.Trim)

    End Function

    ''' <summary>
    ''' JustNumbers strips the input to digits, periods and a leading minus, then Val parses it and
    ''' stops at the first character it cannot use. "-12.5kg" gives -12.5 and "1.2.3" gives 1.2.
    ''' Blank input or an exception gives 0.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GVal(ByVal Input As Object) As Double
        Try
            Return Val(JustNumbers(CStr(Input), True, True))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Walks the text once, keeping characters Char.IsNumber accepts (this includes numerals
    ''' outside 0-9). It can also keep periods, a minus while nothing has been kept yet, and the
    ''' operators + * / ( ) ^ % - when AllowMathOperators is set. With periods and negatives
    ''' allowed, "-$1,234.50" becomes "-1234.50".
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function JustNumbers(ByVal Input As Object, Optional ByVal AllowPeriods As Boolean = False, _
                                Optional ByVal AllowNegatives As Boolean = False, _
                                Optional ByVal AllowMathOperators As Boolean = False) As String
        Dim c As Char
        Dim ret As String
        Dim working As String
        Dim ctr As Integer

        ret = ""
        If TypeOf Input Is DBNull Then
            Input = ""
        End If
        working = GStr(Input)
        ctr = 0
        While ctr < working.Length
            c = working(ctr)
            Try
                If Char.IsNumber(c) Then
                    ret = ret & CStr(c)
                End If
            Catch ex As Exception
            End Try
            Try
                If AllowPeriods And c.ToString = "." Then
                    ret = ret & CStr(c)
                End If
            Catch ex As Exception
            End Try
            Try
                ' The length test keeps a minus only before the first kept character, so "5-3"
                ' yields "53" unless AllowMathOperators is set.
                If AllowNegatives And c.ToString = "-" And ret.Trim.Length = 0 Then
                    ret = ret & CStr(c)
                End If
            Catch ex As Exception
            End Try
            Try
                If AllowMathOperators And (c.ToString = "+" Or c.ToString = "*" Or c.ToString = "/" Or _
                                           c.ToString = "(" Or c.ToString = ")" Or c.ToString = "^" Or _
                                           c.ToString = "%" Or c.ToString = "-") Then
                    ret = ret & CStr(c)
                End If
            Catch ex As Exception
            End Try
            ctr += 1
        End While
        Try
            ' A result starting with "." gets a leading "0", so "$.75" becomes "0.75".
            If Mid(ret, 1, 1) = "." Then
                ret = "0" & ret
            End If
        Catch ex As Exception
        End Try
        Return ret
    End Function

#End Region

#Region "PAD functions"
    ''' <summary>
    ''' Reads a PAD file and takes the SetupFile value of its Application element, up to the first
    ''' "Setup", as the server name. When that value is "." or contains the fixed host fragment, the
    ''' name comes from the PAD file's own location instead. The result is upper-cased, any existing
    ''' ".STREAMINGMEDIA" is removed and ".StreamingMedia" is appended. Both "files01" and
    ''' "FILES01.StreamingMedia" become "FILES01.StreamingMedia".
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GetServerFromPad(ByVal PADPath As String) As String
        Dim PADContent As String = File.ReadAllText(PADPath)
        Dim IntIndex As Integer = InStr(PADContent, "<Application SetupFile=")
        ' The start position skips the marker plus one more character, the opening quote. For
        ' SetupFile="ABCSetup.exe", "Setup" is found at 4, giving "ABC". If the remainder has no
        ' "Setup", Mid receives length -1 and throws to the caller.
        Dim SecondString As String = Mid(PADContent, IntIndex + Len("<Application SetupFile=") + 1, Len(PADContent))
        Dim ThirdIndex As Integer = InStr(SecondString, "Setup")
        Dim ServerName As String = Mid(SecondString, 1, ThirdIndex - 1)
        Dim UncRemainder As String
        Dim GUNFound As Boolean
        Dim drivelist As ReadOnlyCollection(Of System.IO.DriveInfo)
        Dim DriveLetter As String
        Dim ThisDrive As Integer
        Dim drive As System.IO.DriveInfo
        Dim UniversalPath As String
        Dim ConnectionName As String
        Dim RemainingPath As String
        Dim UniversalRemainder As String

        ' For a UNC path the server is the first segment after the leading backslashes:
        ' "\\FILES01\apps\x.pad" gives "FILES01".
        If Mid(PADPath, 1, 2) = "\\" And (ServerName = "." Or IsInStr(ServerName, "appserver.example")) Then
            UncRemainder = Mid(PADPath, 3, Len(PADPath))
            ServerName = Mid(UncRemainder, 1, InStr(UncRemainder, "\"))
            ServerName = ServerName.Replace("\", "")
        ElseIf IsInStr(PADPath, ":") And (ServerName = "." Or IsInStr(ServerName, "appserver.example")) Then
            GUNFound = False
            drivelist = My.Computer.FileSystem.Drives
            DriveLetter = Mid(PADPath, 1, InStr(PADPath, ":")).Replace(":", "")

            For ThisDrive = 0 To drivelist.Count - 1
                drive = drivelist(ThisDrive)
                If drive.DriveType <> System.IO.DriveType.Network Then
                    ' drive.Name has the form "D:\", so removing ":\" leaves the bare letter to
                    ' compare with the one cut from the path.
                    If drive.Name.Replace(":\", "").ToUpper = DriveLetter.ToUpper Then
                        GUNFound = True
                        Exit For
                    End If
                End If
            Next

            If GUNFound And (ServerName = "." Or IsInStr(ServerName, "appserver.example")) Then
                ServerName = Environment.MachineName
            End If

            If Not GUNFound Then
                UniversalPath = ""
                ConnectionName = ""
                RemainingPath = ""
                If GetUniversalName(PADPath, UniversalPath, ConnectionName, RemainingPath) Then
                    UniversalRemainder = Mid(UniversalPath, 3, Len(UniversalPath))
                    ServerName = Mid(UniversalRemainder, 1, InStr(UniversalRemainder, "\"))
                    ServerName = ServerName.Replace("\", "")
                End If
            End If
        End If

        ' A name that still contains the host fragment, for example because the UNC lookup
        ' returned False, falls back to this machine's name.
        If IsInStr(ServerName, "appserver.example") Then
            ServerName = Environment.MachineName.ToUpper
        End If

        Return ServerName.ToUpper.Replace(".STREAMINGMEDIA", "") & ".StreamingMedia"
    End Function

    ''' <summary>
    ''' Resolves a path on a redirected drive to its UNC form with WNetGetUniversalName. On success
    ''' it returns True and fills the three ByRef strings; otherwise it returns False and leaves all
    ''' three empty. A result of 234 leads to a new buffer and another call. With retries starting
    ''' at 0 and tested with &lt;= 3, that allows up to four retries, five calls in all.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GetUniversalName(ByVal Path As String, ByRef UniversalName As String, _
                                     ByRef ConnectionName As String, ByRef RemainingPath As String) As Boolean
        Dim bufferSize As Integer
        Dim buffer As IntPtr
        Dim result As Integer
        Dim info As UniversalNameInfo
        Dim success As Boolean
        Dim retries As Integer

        retries = 0
        UniversalName = ""
        ConnectionName = ""
        RemainingPath = ""
        bufferSize = 1024
        buffer = Marshal.AllocHGlobal(bufferSize)
        result = WNetGetUniversalName(Path, UniversalNameInfoLevel.RemoteNameInfoLevel, buffer, bufferSize)

        Do
            If result = 0 Then
                ' The strings are copied out before the buffer is freed, because the structure's
                ' pointers refer into that buffer.
                info = CType(Marshal.PtrToStructure(buffer, GetType(UniversalNameInfo)), UniversalNameInfo)
                UniversalName = info.UniversalName
                ConnectionName = info.ConnectionName
                RemainingPath = info.RemainingPath
                success = True
                Exit Do
            ElseIf result = 234 AndAlso retries <= 3 Then
                retries += 1
                Marshal.FreeHGlobal(buffer)
                ' bufferSize was passed by reference, so this allocation uses whatever size the
                ' previous call wrote back.
                buffer = Marshal.AllocHGlobal(bufferSize)
                result = WNetGetUniversalName(Path, UniversalNameInfoLevel.RemoteNameInfoLevel, buffer, bufferSize)
            Else
                success = False
                Exit Do
            End If
        Loop

        Marshal.FreeHGlobal(buffer)
        Return success
    End Function
#End Region

#Region "Database setup"

    ''' <summary>
    ''' Takes the SetupFile value of the PAD file's Database element up to the first "Setup": for
    ''' &lt;Database SetupFile="SalesSetup.sql" the result is "Sales". The marker already includes
    ''' the opening quote, so no extra character is skipped. A missing "Setup" makes Mid throw.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function GetDatabaseNameFromPad(ByVal PADPath As String) As String
        Dim PADContent As String = File.ReadAllText(PADPath)
        Dim IntIndex As Integer = InStr(PADContent, "<Database SetupFile=""")
        Dim SecondString As String = Mid(PADContent, IntIndex + Len("<Database SetupFile="""), Len(PADContent))
        Dim ThirdIndex As Integer = InStr(SecondString, "Setup")
        Dim DBName As String = Mid(SecondString, 1, ThirdIndex - 1)

        Return DBName

    End Function

#End Region

#Region "Encoding functions"

    ''' <summary>
    ''' Encodes the default-encoding bytes of Input, so "AB" becomes "QUI=".
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function Base64Encode(ByVal Input As String) As String
        Return Convert.ToBase64String(StringToByteArray(Input))
    End Function

    ''' <summary>
    ''' Escapes the five XML special characters and drops the characters the escaping reader treats
    ''' as illegal; "a&lt;b &amp; c" becomes "a&amp;lt;b &amp;amp; c".
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Function XMLEncode(ByVal Input As String) As String
        Return XmlEscapingReader.Encode(Input)
    End Function

    ''' <summary>
    ''' Wraps another TextReader and yields its text with &amp;, &lt;, &gt;, double quotes and
    ''' apostrophes replaced by entities. Source characters are pulled only when the internal queue
    ''' is empty, so Peek and Read both refill first and then look at or remove the queue's head.
    ''' Illegal characters are dropped when filterIllegalChars is True and raise ArgumentException
    ''' when it is False.
    ''' </summary>
    Public Class XmlEscapingReader
        Inherits System.IO.TextReader

        ''' <summary>
        ''' Holds output still pending: the entity text for one source character, a surrogate pair,
        ''' or a single plain character.
        ''' </summary>
        Private ReadOnly _buffer As New Queue(Of Char)()
        Private ReadOnly _filterIllegalChars As Boolean
        Private ReadOnly _source As System.IO.TextReader
        Private Shared ReadOnly EntityMap As New Dictionary(Of Char, String) From {
            {""""c, "&quot;"},
            {"&"c, "&amp;"},
            {"'"c, "&apos;"},
            {"<"c, "&lt;"},
            {">"c, "&gt;"}
        }

        <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
        Public Shared Function Encode(ByVal s As String) As String
            Dim result As String = ""
            Using reader As New StringReader(s)
                Using escaper As New XmlEscapingReader(reader, True)
                    result = escaper.ReadToEnd()
                End Using
            End Using
            Return result
        End Function

        <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
        Public Sub New(ByVal source As System.IO.TextReader, Optional ByVal filterIllegalChars As Boolean = True)
            _source = source
            _filterIllegalChars = filterIllegalChars
        End Sub

        <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
        Public Overrides Function Peek() As Integer
            PopulateBuffer()
            If _buffer.Count = 0 Then
                Return -1
            End If
            Return AscW(_buffer.Peek())
        End Function

        <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
        Public Overrides Function Read() As Integer
            PopulateBuffer()
            If _buffer.Count = 0 Then
                Return -1
            End If
            Return AscW(_buffer.Dequeue())
        End Function

        <System.Runtime.CompilerServices.MethodImpl(MethodImplOptions.NoInlining)> _
        Private Sub PopulateBuffer()
            Dim c As Char
            Dim entity As String

            Do While _buffer.Count = 0 AndAlso _source.Peek() <> -1
                c = ChrW(_source.Read())
                ' One source character can become up to six output characters; for example, '"'
                ' becomes "&quot;".
                If EntityMap.ContainsKey(c) Then
                    entity = EntityMap(c)
                    For Each entityChar As Char In entity
                        _buffer.Enqueue(entityChar)
                    Next
                ElseIf (c >= ChrW(0) AndAlso c <= ChrW(8)) OrElse _
                       New Integer() {11, 12}.Contains(AscW(c)) OrElse _
                       (c >= ChrW(14) AndAlso c <= ChrW(31)) OrElse _
                       (c >= ChrW(127) AndAlso c <= ChrW(132)) OrElse _
                       (c >= ChrW(134) AndAlso c <= ChrW(159)) OrElse _
                       (c >= ChrW(55296) AndAlso c <= ChrW(57343)) OrElse _
                       New Integer() {65534, 65535}.Contains(AscW(c)) Then
                    ' A high surrogate directly followed by a low surrogate forms a valid pair,
                    ' and both halves are queued together. A lone low surrogate or an unpaired
                    ' high one falls through as illegal.
                    If Char.IsHighSurrogate(c) AndAlso _source.Peek() <> -1 AndAlso Char.IsLowSurrogate(ChrW(_source.Peek())) Then
                        _buffer.Enqueue(c)
                        _buffer.Enqueue(ChrW(_source.Read()))
                    ElseIf Not _filterIllegalChars Then
                        ' Reached only with filtering off; with filtering on, the character is
                        ' skipped and the loop reads the next one.
                        Throw New ArgumentException(String.Format("Invalid XML character: {0}", AscW(c)))
                    End If
                Else
                    _buffer.Enqueue(c)
                End If
            Loop
        End Sub
    End Class

#End Region

End Module
End Namespace
