' Carries the outcome of an asynchronous token-refresh call, holding the returned values with any
' error, cancellation flag and caller state; the delegate is the handler signature that receives
' them.
Namespace LanteRia

    ''' <remarks/>
    <System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.7.3056.0"), _
     System.Diagnostics.DebuggerStepThrough(), _
     System.ComponentModel.DesignerCategory("code")> _
    Public Class RefreshTokenCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
#Region " Shadowed "
        ''' <summary>
        ''' Raw return values of the call; only the first element is read.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws if the call failed or was cancelled, so a result is never read from an
                ' unsuccessful call.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
#End Region
    End Class

    ''' <remarks/>
    <System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.7.3056.0")> _
    Public Delegate Sub RefreshTokenCompletedEventHandler(ByVal sender As Object, ByVal e As RefreshTokenCompletedEventArgs)
End Namespace
