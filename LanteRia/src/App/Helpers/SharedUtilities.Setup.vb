Option Compare Text

Imports System.Security.Cryptography
Imports System.Text

Namespace App.Helpers
Partial Module SharedUtilities

    ''' <summary>
    ''' When True, BravaVio writes its refresh steps to the event log.
    ''' </summary>
    Friend DebugLogOn As Boolean = False

    ''' <summary>
    ''' Sets up the algorithm, key and IV that Encrypt and Decrypt need, once per process, so that
    ''' data encrypted by one instance decrypts in any other.
    ''' </summary>
    Sub New()
        Dim keySource As New Rfc2898DeriveBytes(GetType(SharedUtilities).FullName, Encoding.ASCII.GetBytes("BravaVio"), 1000)
        EncryptionAlgorithm = Rijndael.Create()
        EncryptionKey = keySource.GetBytes(32)
        EncryptionIV = keySource.GetBytes(16)
        InitializationState = 1
    End Sub

    ''' <summary>
    ''' Info levels of WNetGetUniversalName; RemoteNameInfoLevel fills the three-string
    ''' UniversalNameInfo structure.
    ''' </summary>
    Private Enum UniversalNameInfoLevel As Integer
        UniversalNameInfoLevel = 1
        RemoteNameInfoLevel = 2
    End Enum

    ''' <summary>
    ''' HTML-encodes a value stored in the licensing XML; HtmlDecodeValue is its inverse.
    ''' </summary>
    Friend Function HtmlEncodeValue(ByVal Input As String) As String
        Return System.Web.HttpUtility.HtmlEncode(Input)
    End Function

    Friend Function HtmlDecodeValue(ByVal Input As String) As String
        Return System.Web.HttpUtility.HtmlDecode(Input)
    End Function

End Module
End Namespace
