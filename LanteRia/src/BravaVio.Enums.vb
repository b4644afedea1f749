' Defines the licensing enums nested in BravaVio, covering how a licence is bound and timed and
' what kind of object it is issued to.
Imports System.Web.HttpUtility
Imports System.Runtime.CompilerServices
Partial Public Class BravaVio
#Region "PrimaryEnums"
    Public Enum LicensingMode
        ''' <summary>
        ''' Unknown is 0, the default of an unassigned LicensingMode.
        ''' </summary>
        Unknown
        PerpetualMachineSerial
        PerpetualWindowsUserSerial
        TimedMachineLicense
        TimedWindowsUserLicense
        TimedDBLicense
        TimedACTUserLicense
        PerpetualACTUserLicense
        ''' <summary>
        ''' Renewal is set to 999, apart from the sequential values 0 to 7.
        ''' </summary>
        Renewal = 999
    End Enum
    Public Enum LicensedObjectType
        Machine
        WindowsUser
        Database
        ACTUser
        CustomerLicenceNum
        DiskLicenceNum
        ''' <summary>
        ''' User aliases ACTUser's value 3, so the two compare equal.
        ''' </summary>
        User = ACTUser
    End Enum

#End Region

#Region "Class definitions"
    Partial Public Class SingleSerialException
        Inherits Exception
    End Class
#End Region

End Class
