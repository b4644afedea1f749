' Calls a SOAP licensing service over HTTP and exposes each remote operation in three forms: a
' blocking call, two asynchronous overloads and a completion event. Every blocking method passes
' its arguments as an object array to the inherited Invoke and casts the first returned element.
' Every asynchronous overload hands the same array, plus a callback created on first use, to
' InvokeAsync. That callback turns the completion data into an event raised on the instance. The
' constructor takes the endpoint address from application settings, and the Url and
' UseDefaultCredentials properties share one flag that decides whether moving away from a local
' endpoint turns default credentials off.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace LanteRia
    
    ''' <summary>
    ''' Client for the LanteRia SOAP service. Each operation has a blocking method, two asynchronous
    ''' overloads and a private completion handler that raises a matching event. One instance holds
    ''' one address and one credential setting for all of them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="LanteRiaSoap", [Namespace]:="http://licensing.vendor.example/LanteRia/")>  _
    Public Class LanteRia
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each operation has one completion callback. It stays Nothing until the first
        ''' asynchronous call of that operation, then is reused for every later call on this
        ''' instance. Each callback points at the matching private completion handler further down.
        ''' </summary>
        Private LoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsAdminOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsSuperAdminOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLicensingDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLicensingDataForUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateLicensingDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateLicensingData2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateLicenseOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateLicense2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProductListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RefreshTokenOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has chosen the credential setting, or when the constructor starts
        ''' with a non-local address. While it is False, the Url setter may clear
        ''' UseDefaultCredentials when the address moves off the local machine.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url property rather than the base one, so the credential
            ' rule in its setter applies to the settings value. A non-empty address must parse as
            ' an absolute URI, because IsLocalFileSystemWebService builds a Uri from it.
            Me.Url = My.MySettings.Default.BravaVio_LanteRia_LanteRia
            ' An address on localhost at port 8080 counts as local and turns default credentials
            ' on. One at port 80, or on any other host, does not.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the assignment above, because the shadowed UseDefaultCredentials
                ' setter marks the choice as explicit. Resetting the flag here keeps the setting
                ' automatic, so a later non-local Url can undo it.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting address counts as an explicit choice, so later Url changes
                ' never touch UseDefaultCredentials on this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so every address change made through this type passes the credential
        ''' check below. Code that holds the object as the base type assigns the base property
        ''' directly and skips the check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current address is local, the credential
                ' setting is still automatic, and the new address is not local. Trace: current
                ' localhost:8080, flag False, new remote host, so default credentials go off. If
                ' the new address is localhost:9000 instead, nothing changes.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Written to the base property directly so the explicit flag stays False,
                    ' which keeps the setting automatic for any later address change.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored only after the check, because the check reads the old address from
                ' MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so any assignment a caller makes, True or False, is recorded as
        ''' an explicit choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' From here on the Url setter leaves the credential setting alone, whatever
                ' addresses follow.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each event fires when its matching asynchronous call completes and carries the results,
        ''' error, cancellation state and userState. The blocking methods never raise these events.
        ''' </summary>
        Public Event LoginCompleted As LoginCompletedEventHandler
        
        Public Event IsAdminCompleted As IsAdminCompletedEventHandler
        
        Public Event IsSuperAdminCompleted As IsSuperAdminCompletedEventHandler
        
        Public Event GetLicensingDataCompleted As GetLicensingDataCompletedEventHandler
        
        Public Event GetLicensingDataForUserCompleted As GetLicensingDataForUserCompletedEventHandler
        
        Public Event UpdateLicensingDataCompleted As UpdateLicensingDataCompletedEventHandler
        
        Public Event UpdateLicensingData2Completed As UpdateLicensingData2CompletedEventHandler
        
        Public Event CreateLicenseCompleted As CreateLicenseCompletedEventHandler
        
        Public Event CreateLicense2Completed As CreateLicense2CompletedEventHandler
        
        Public Event GetProductListCompleted As GetProductListCompletedEventHandler
        
        Public Event RefreshTokenCompleted As RefreshTokenCompletedEventHandler
        
        ''' <summary>
        ''' The action URI, namespaces, literal use and wrapped style decide how the request and
        ''' response bodies are shaped. They must match the service contract for the call to be
        ''' understood.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/Login", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal ProductToken As String) As String
            ' Invoke finds this method's metadata by the name string, so the string must stay
            ' equal to the method name. Array elements map to parameters by position, and a SOAP
            ' fault from the service comes back as an exception thrown here.
            Dim results() As Object = Me.Invoke("Login", New Object() {ProductToken})
            ' The single return value arrives as element 0 of the results array.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so the completion event carries Nothing in UserState.
        ''' </summary>
        Public Overloads Sub LoginAsync(ByVal ProductToken As String)
            Me.LoginAsync(ProductToken, Nothing)
        End Sub
        
        Public Overloads Sub LoginAsync(ByVal ProductToken As String, ByVal userState As Object)
            ' Created on first use and kept, so repeated calls share one delegate instead of
            ' allocating a new one each time.
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            ' Returns at once. The response later reaches OnLoginOperationCompleted through the
            ' stored callback. userState travels with it to the event and is the key CancelAsync
            ' uses to find this call.
            Me.InvokeAsync("Login", New Object() {ProductToken}, Me.LoginOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            ' LoginCompletedEvent is the hidden backing field of the event. When no handler is
            ' attached, the result is dropped without building event arguments.
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                ' InvokeAsync passes an InvokeCompletedEventArgs as the callback argument, so this
                ' cast holds for calls started through this class.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed unchanged into this
                ' operation's own argument type for the subscriber to read.
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/IsAdmin", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsAdmin(ByVal SecurityToken As String) As String
            ' The answer comes back as a string, not a Boolean, so callers must interpret its text
            ' themselves.
            Dim results() As Object = Me.Invoke("IsAdmin", New Object() {SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub IsAdminAsync(ByVal SecurityToken As String)
            Me.IsAdminAsync(SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub IsAdminAsync(ByVal SecurityToken As String, ByVal userState As Object)
            ' Same lazy setup as Login: the delegate is built once per instance.
            If (Me.IsAdminOperationCompleted Is Nothing) Then
                Me.IsAdminOperationCompleted = AddressOf Me.OnIsAdminOperationCompleted
            End If
            ' The single token is the only payload. The answer arrives through IsAdminCompleted,
            ' not as a return value.
            Me.InvokeAsync("IsAdmin", New Object() {SecurityToken}, Me.IsAdminOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsAdminOperationCompleted(ByVal arg As Object)
            ' No subscribers means the completed result is discarded silently.
            If (Not (Me.IsAdminCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsAdminCompleted(Me, New IsAdminCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/IsSuperAdmin", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsSuperAdmin(ByVal SecurityToken As String) As String
            ' Same shape as IsAdmin: one token goes out, and the first result is cast to String.
            Dim results() As Object = Me.Invoke("IsSuperAdmin", New Object() {SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub IsSuperAdminAsync(ByVal SecurityToken As String)
            Me.IsSuperAdminAsync(SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub IsSuperAdminAsync(ByVal SecurityToken As String, ByVal userState As Object)
            If (Me.IsSuperAdminOperationCompleted Is Nothing) Then
                Me.IsSuperAdminOperationCompleted = AddressOf Me.OnIsSuperAdminOperationCompleted
            End If
            ' Completion is routed to OnIsSuperAdminOperationCompleted through the cached
            ' delegate.
            Me.InvokeAsync("IsSuperAdmin", New Object() {SecurityToken}, Me.IsSuperAdminOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsSuperAdminOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsSuperAdminCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised only when at least one handler is attached to IsSuperAdminCompleted.
                RaiseEvent IsSuperAdminCompleted(Me, New IsSuperAdminCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/GetLicensingData", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLicensingData(ByVal Serial As String, ByVal Product As String, ByVal ResponseType As String, ByVal SecurityToken As String) As String
            ' Arguments go out in the declared order Serial, Product, ResponseType, SecurityToken.
            ' Swapping two of them in the array would send each value under the other's element
            ' name.
            Dim results() As Object = Me.Invoke("GetLicensingData", New Object() {Serial, Product, ResponseType, SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetLicensingDataAsync(ByVal Serial As String, ByVal Product As String, ByVal ResponseType As String, ByVal SecurityToken As String)
            Me.GetLicensingDataAsync(Serial, Product, ResponseType, SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub GetLicensingDataAsync(ByVal Serial As String, ByVal Product As String, ByVal ResponseType As String, ByVal SecurityToken As String, ByVal userState As Object)
            If (Me.GetLicensingDataOperationCompleted Is Nothing) Then
                Me.GetLicensingDataOperationCompleted = AddressOf Me.OnGetLicensingDataOperationCompleted
            End If
            ' The array must match the order in the blocking method above, because both calls feed
            ' the same method metadata.
            Me.InvokeAsync("GetLicensingData", New Object() {Serial, Product, ResponseType, SecurityToken}, Me.GetLicensingDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLicensingDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLicensingDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results arrive as the object array from InvokeAsync. The event's argument type
                ' receives it whole, not just element 0.
                RaiseEvent GetLicensingDataCompleted(Me, New GetLicensingDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/GetLicensingDataForUser", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLicensingDataForUser(ByVal UserID As String, ByVal Database As String, ByVal Product As String, ByVal ResponseType As String, ByVal SecurityToken As String) As String
            ' Five arguments, mapped by position to UserID, Database, Product, ResponseType and
            ' SecurityToken.
            Dim results() As Object = Me.Invoke("GetLicensingDataForUser", New Object() {UserID, Database, Product, ResponseType, SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetLicensingDataForUserAsync(ByVal UserID As String, ByVal Database As String, ByVal Product As String, ByVal ResponseType As String, ByVal SecurityToken As String)
            Me.GetLicensingDataForUserAsync(UserID, Database, Product, ResponseType, SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub GetLicensingDataForUserAsync(ByVal UserID As String, ByVal Database As String, ByVal Product As String, ByVal ResponseType As String, ByVal SecurityToken As String, ByVal userState As Object)
            If (Me.GetLicensingDataForUserOperationCompleted Is Nothing) Then
                Me.GetLicensingDataForUserOperationCompleted = AddressOf Me.OnGetLicensingDataForUserOperationCompleted
            End If
            ' userState is passed last to InvokeAsync and comes back in the event, letting a
            ' caller tell overlapping requests apart.
            Me.InvokeAsync("GetLicensingDataForUser", New Object() {UserID, Database, Product, ResponseType, SecurityToken}, Me.GetLicensingDataForUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLicensingDataForUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLicensingDataForUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised on the thread or context that InvokeAsync posts its callback to, not on
                ' the thread that started the call.
                RaiseEvent GetLicensingDataForUserCompleted(Me, New GetLicensingDataForUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/UpdateLicensingData", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateLicensingData(ByVal LicensingData As String, ByVal ResponseType As String, ByVal SecurityToken As String) As String
            ' The whole licensing payload travels as one string argument; nothing on this side
            ' checks or parses its content.
            Dim results() As Object = Me.Invoke("UpdateLicensingData", New Object() {LicensingData, ResponseType, SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateLicensingDataAsync(ByVal LicensingData As String, ByVal ResponseType As String, ByVal SecurityToken As String)
            Me.UpdateLicensingDataAsync(LicensingData, ResponseType, SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub UpdateLicensingDataAsync(ByVal LicensingData As String, ByVal ResponseType As String, ByVal SecurityToken As String, ByVal userState As Object)
            If (Me.UpdateLicensingDataOperationCompleted Is Nothing) Then
                Me.UpdateLicensingDataOperationCompleted = AddressOf Me.OnUpdateLicensingDataOperationCompleted
            End If
            ' Completion goes to OnUpdateLicensingDataOperationCompleted, which is separate from
            ' the handler for UpdateLicensingData2.
            Me.InvokeAsync("UpdateLicensingData", New Object() {LicensingData, ResponseType, SecurityToken}, Me.UpdateLicensingDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateLicensingDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateLicensingDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateLicensingDataCompleted(Me, New UpdateLicensingDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/UpdateLicensingData2", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateLicensingData2(ByVal LicensingData As String, ByVal ActivatingObject As String, ByVal ResponseType As String, ByVal SecurityToken As String) As String
            ' Differs from UpdateLicensingData only by the extra ActivatingObject argument in
            ' second position, so the two calls are not interchangeable.
            Dim results() As Object = Me.Invoke("UpdateLicensingData2", New Object() {LicensingData, ActivatingObject, ResponseType, SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateLicensingData2Async(ByVal LicensingData As String, ByVal ActivatingObject As String, ByVal ResponseType As String, ByVal SecurityToken As String)
            Me.UpdateLicensingData2Async(LicensingData, ActivatingObject, ResponseType, SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub UpdateLicensingData2Async(ByVal LicensingData As String, ByVal ActivatingObject As String, ByVal ResponseType As String, ByVal SecurityToken As String, ByVal userState As Object)
            If (Me.UpdateLicensingData2OperationCompleted Is Nothing) Then
                Me.UpdateLicensingData2OperationCompleted = AddressOf Me.OnUpdateLicensingData2OperationCompleted
            End If
            ' Uses its own callback field, so the two update operations never share a delegate.
            Me.InvokeAsync("UpdateLicensingData2", New Object() {LicensingData, ActivatingObject, ResponseType, SecurityToken}, Me.UpdateLicensingData2OperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateLicensingData2OperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateLicensingData2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateLicensingData2Completed(Me, New UpdateLicensingData2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/CreateLicense", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateLicense(ByVal Product As String, ByVal NumberOfLicenses As String, ByVal Type As String, ByVal Reseller As String, ByVal ResponseType As String, ByVal SecurityToken As String) As String
            ' NumberOfLicenses is sent as a string, and no numeric check is done on this side
            ' before the request leaves.
            Dim results() As Object = Me.Invoke("CreateLicense", New Object() {Product, NumberOfLicenses, Type, Reseller, ResponseType, SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CreateLicenseAsync(ByVal Product As String, ByVal NumberOfLicenses As String, ByVal Type As String, ByVal Reseller As String, ByVal ResponseType As String, ByVal SecurityToken As String)
            Me.CreateLicenseAsync(Product, NumberOfLicenses, Type, Reseller, ResponseType, SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub CreateLicenseAsync(ByVal Product As String, ByVal NumberOfLicenses As String, ByVal Type As String, ByVal Reseller As String, ByVal ResponseType As String, ByVal SecurityToken As String, ByVal userState As Object)
            If (Me.CreateLicenseOperationCompleted Is Nothing) Then
                Me.CreateLicenseOperationCompleted = AddressOf Me.OnCreateLicenseOperationCompleted
            End If
            ' Six arguments in the same order as the blocking CreateLicense.
            Me.InvokeAsync("CreateLicense", New Object() {Product, NumberOfLicenses, Type, Reseller, ResponseType, SecurityToken}, Me.CreateLicenseOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateLicenseOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateLicenseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateLicenseCompleted(Me, New CreateLicenseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/CreateLicense2", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateLicense2(ByVal Product As String, ByVal NumberOfLicenses As String, ByVal Type As String, ByVal Reseller As String, ByVal DurationOverride As String, ByVal ExpirationOverride As String, ByVal ResponseType As String, ByVal SecurityToken As String) As String
            ' Eight arguments. DurationOverride and ExpirationOverride sit between Reseller and
            ' ResponseType, which is where CreateLicense2 differs from CreateLicense.
            Dim results() As Object = Me.Invoke("CreateLicense2", New Object() {Product, NumberOfLicenses, Type, Reseller, DurationOverride, ExpirationOverride, ResponseType, SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CreateLicense2Async(ByVal Product As String, ByVal NumberOfLicenses As String, ByVal Type As String, ByVal Reseller As String, ByVal DurationOverride As String, ByVal ExpirationOverride As String, ByVal ResponseType As String, ByVal SecurityToken As String)
            Me.CreateLicense2Async(Product, NumberOfLicenses, Type, Reseller, DurationOverride, ExpirationOverride, ResponseType, SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub CreateLicense2Async(ByVal Product As String, ByVal NumberOfLicenses As String, ByVal Type As String, ByVal Reseller As String, ByVal DurationOverride As String, ByVal ExpirationOverride As String, ByVal ResponseType As String, ByVal SecurityToken As String, ByVal userState As Object)
            If (Me.CreateLicense2OperationCompleted Is Nothing) Then
                Me.CreateLicense2OperationCompleted = AddressOf Me.OnCreateLicense2OperationCompleted
            End If
            ' The argument order here must stay in step with the blocking CreateLicense2 above.
            Me.InvokeAsync("CreateLicense2", New Object() {Product, NumberOfLicenses, Type, Reseller, DurationOverride, ExpirationOverride, ResponseType, SecurityToken}, Me.CreateLicense2OperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateLicense2OperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateLicense2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateLicense2Completed(Me, New CreateLicense2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/GetProductList", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductList(ByVal ResponseType As String, ByVal SecurityToken As String) As String
            ' Only the response format and token are sent, and the list comes back as one string.
            Dim results() As Object = Me.Invoke("GetProductList", New Object() {ResponseType, SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetProductListAsync(ByVal ResponseType As String, ByVal SecurityToken As String)
            Me.GetProductListAsync(ResponseType, SecurityToken, Nothing)
        End Sub
        
        Public Overloads Sub GetProductListAsync(ByVal ResponseType As String, ByVal SecurityToken As String, ByVal userState As Object)
            If (Me.GetProductListOperationCompleted Is Nothing) Then
                Me.GetProductListOperationCompleted = AddressOf Me.OnGetProductListOperationCompleted
            End If
            ' Completion is delivered through GetProductListCompleted and its handler below.
            Me.InvokeAsync("GetProductList", New Object() {ResponseType, SecurityToken}, Me.GetProductListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetProductListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetProductListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetProductListCompleted(Me, New GetProductListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licensing.vendor.example/LanteRia/RefreshToken", RequestNamespace:="http://licensing.vendor.example/LanteRia/", ResponseNamespace:="http://licensing.vendor.example/LanteRia/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RefreshToken(ByVal Token As String) As Boolean
            ' The only operation whose result is not a string.
            Dim results() As Object = Me.Invoke("RefreshToken", New Object() {Token})
            ' The element is cast to Boolean, and CType turns a Nothing element into False.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub RefreshTokenAsync(ByVal Token As String)
            Me.RefreshTokenAsync(Token, Nothing)
        End Sub
        
        Public Overloads Sub RefreshTokenAsync(ByVal Token As String, ByVal userState As Object)
            If (Me.RefreshTokenOperationCompleted Is Nothing) Then
                Me.RefreshTokenOperationCompleted = AddressOf Me.OnRefreshTokenOperationCompleted
            End If
            ' Like the other asynchronous calls, this returns before the service answers. The
            ' Boolean arrives in the RefreshTokenCompleted event arguments.
            Me.InvokeAsync("RefreshToken", New Object() {Token}, Me.RefreshTokenOperationCompleted, userState)
        End Sub
        
        Private Sub OnRefreshTokenOperationCompleted(ByVal arg As Object)
            ' As with every handler here, no subscriber means the outcome is never observed.
            If (Not (Me.RefreshTokenCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RefreshTokenCompleted(Me, New RefreshTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which matches the pending call by the userState object given
        ''' to the asynchronous overload. Shadows only hides the base member when the object is used
        ''' as this type.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an address as local only when its host is localhost, compared without regard to
        ''' case, and its port is 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing, or the String.Empty instance, yields False before any parsing happens.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address throws UriFormatException here, and the exception
            ' reaches the constructor or Url setter that called this method.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri.Port holds the scheme default when no port is written, so an http address on
            ' localhost without a port reads as 80 and fails, while port 8080 passes. The loopback
            ' address written as digits fails the host test.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
