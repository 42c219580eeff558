' The types generated beside the proxy in Reference.vb: the operations' completed-event handlers and
' their argument classes, and the enumerations of the service's WSDL (020's WSAPI).
Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Handler for the PasswordHashExists completion: the raising object arrives as sender and the
''' outcome as e. Every subscriber must match this signature exactly, so changing the type of e
''' breaks each handler written against it.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PasswordHashExistsCompletedEventHandler(ByVal sender As Object, ByVal e As PasswordHashExistsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PasswordHashExistsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' The array passed to the constructor is kept by reference, not copied, so a later change to
    ''' its elements changes what Result returns.
    ''' </summary>
    Private results() As Object

    ''' <summary>
    ''' Being Friend, the constructor can only be called from this assembly. The base constructor
    ''' keeps the exception, the cancelled flag and the caller's userState, and userState is what
    ''' lets a caller tell apart several calls still in flight.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Boolean
        Get
            ' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error when the
            ' call failed, and an InvalidOperationException when it was cancelled. Result
            ' therefore never yields a value for a failed or cancelled call; check e.Error and
            ' e.Cancelled first to avoid the throw.
            Me.RaiseExceptionIfNecessary()
            ' By the web-service proxy convention, index 0 holds the operation's return value.
            ' CType from Object to Boolean goes through the Visual Basic conversion helpers, so a
            ' string such as "True" converts rather than failing, while Nothing reads as False.
            Return CType(Me.results(0), Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Same shape as the PasswordHashExists handler. Only the type of e differs, and a handler written
''' for one cannot be attached to the other's event.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub AddUserPasswordHashCompletedEventHandler(ByVal sender As Object, ByVal e As AddUserPasswordHashCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class AddUserPasswordHashCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' The base AsyncCompletedEventArgs exposes the stored exception, cancellation and userState as
    ''' Error, Cancelled and UserState; only results is kept here.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Boolean
        Get
            Me.RaiseExceptionIfNecessary()
            ' Boolean again, from index 0. Because Nothing converts to False, an empty slot cannot
            ' be told apart from a False answer at this point.
            Return CType(Me.results(0), Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Handler for the GetServerVersion completion, the first here whose Result is a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GetServerVersionCompletedEventHandler(ByVal sender As Object, ByVal e As GetServerVersionCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GetServerVersionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' A String result passes through CType unchanged. A Nothing element comes back as Nothing, not
    ''' as an empty string, so callers that measure or compare it must allow for that.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for AuthenticateUser, the first here with an Integer result; what each number means is
''' decided by the service, not by this class.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub AuthenticateUserCompletedEventHandler(ByVal sender As Object, ByVal e As AuthenticateUserCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class AuthenticateUserCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary()
            ' CType from Object to Integer unboxes an Integer and converts other numeric types or
            ' numeric strings through the runtime helpers. Nothing reads as 0, and text that is
            ' not a number raises InvalidCastException.
            Return CType(Me.results(0), Integer)
        End Get
    End Property
End Class

''' <summary>
''' AuthenticateRadiusUser shares AuthenticateUser's Integer result but has its own delegate type,
''' so each operation's Completed event accepts only its own handlers.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub AuthenticateRadiusUserCompletedEventHandler(ByVal sender As Object, ByVal e As AuthenticateRadiusUserCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class AuthenticateRadiusUserCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary()
            ' Each read of Result repeats the exception check and the conversion; nothing is
            ' cached between reads.
            Return CType(Me.results(0), Integer)
        End Get
    End Property
End Class

''' <summary>
''' Handler for the passwordless authentication completion; unlike the other two authenticate
''' operations, its Result is a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub AuthenticateUserAdPasswordlessCompletedEventHandler(ByVal sender As Object, ByVal e As AuthenticateUserAdPasswordlessCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class AuthenticateUserAdPasswordlessCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' Index 0 read as String. When the operation failed, the getter throws before this
            ' line runs, so a Nothing here comes from the service's answer itself.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for VerifyTransaction, whose outcome arrives as an Integer.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub VerifyTransactionCompletedEventHandler(ByVal sender As Object, ByVal e As VerifyTransactionCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class VerifyTransactionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary()
            ' Integer from index 0. An empty results array would make this line throw
            ' IndexOutOfRangeException, since there is no bounds check.
            Return CType(Me.results(0), Integer)
        End Get
    End Property
End Class

''' <summary>
''' Handler for WebPortalVerifyOTP, again with an Integer result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub WebPortalVerifyOTPCompletedEventHandler(ByVal sender As Object, ByVal e As WebPortalVerifyOTPCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class WebPortalVerifyOTPCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' RaiseExceptionIfNecessary runs before the cast, so a failure reaches the caller as the
    ''' wrapped server or transport exception rather than as a cast error on missing data.
    ''' </summary>
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), Integer)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SendRealTimeToken; its Result is an Integer whose values are the service's.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SendRealTimeTokenCompletedEventHandler(ByVal sender As Object, ByVal e As SendRealTimeTokenCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SendRealTimeTokenCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' Integer read from the first slot of the results array.
    ''' </summary>
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), Integer)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SendRealTimeTokenbyProduct, a distinct operation from SendRealTimeToken with its own
''' handler and argument types.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SendRealTimeTokenbyProductCompletedEventHandler(ByVal sender As Object, ByVal e As SendRealTimeTokenbyProductCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SendRealTimeTokenbyProductCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' Same Integer conversion as SendRealTimeToken: Nothing becomes 0, and a numeric string is
    ''' parsed.
    ''' </summary>
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), Integer)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SendPresendToken, the one operation here whose arguments carry more than a return
''' value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SendPresendTokenCompletedEventHandler(ByVal sender As Object, ByVal e As SendPresendTokenCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SendPresendTokenCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' For this operation the array holds three slots: the return value at 0, followed by the
    ''' values of the operation's two ByRef parameters at 1 and 2.
    ''' </summary>
    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' Index 0 is cast to String(), which is a reference cast rather than a conversion: an Object()
    ''' holding strings or any other array type raises InvalidCastException, and Nothing stays
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Result() As String()
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String())
        End Get
    End Property

    ''' <summary>
    ''' tokenBuffer is the value the service returned for the ByRef parameter of that name, read
    ''' from index 1. Each getter runs the exception check on its own, so this one throws for a
    ''' failed call as well.
    ''' </summary>
    Public ReadOnly Property tokenBuffer() As String()
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(1), String())
        End Get
    End Property

    ''' <summary>
    ''' SMSRetryQueue comes from index 2 as a Date() array. An array shorter than three elements
    ''' makes this getter throw IndexOutOfRangeException, even when Result itself reads fine.
    ''' </summary>
    Public ReadOnly Property SMSRetryQueue() As Date()
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(2), Date())
        End Get
    End Property
End Class

''' <summary>
''' Handler for GetUserStatus, whose Result is a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GetUserStatusCompletedEventHandler(ByVal sender As Object, ByVal e As GetUserStatusCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GetUserStatusCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' Every handler attached to the event receives this same object, so they all read the same
    ''' Result.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinPhraseAddQuestion; the add, edit and remove question operations each return a
''' String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinPhraseAddQuestionCompletedEventHandler(ByVal sender As Object, ByVal e As PinPhraseAddQuestionCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinPhraseAddQuestionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' String from index 0, returned as the service sent it.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinPhraseEditQuestion, shaped like the add handler but with its own argument type.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinPhraseEditQuestionCompletedEventHandler(ByVal sender As Object, ByVal e As PinPhraseEditQuestionCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinPhraseEditQuestionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' Result for the edit operation, converted from index 0 by the Visual Basic String helper,
    ''' which also turns a boxed number into its text.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinPhraseRemoveQuestion.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinPhraseRemoveQuestionCompletedEventHandler(ByVal sender As Object, ByVal e As PinPhraseRemoveQuestionCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinPhraseRemoveQuestionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' Reading Result on a cancelled call throws InvalidOperationException, not
    ''' TargetInvocationException.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for TokenHardwareAdd; the hardware token add, remove and enabled operations each return
''' a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub TokenHardwareAddCompletedEventHandler(ByVal sender As Object, ByVal e As TokenHardwareAddCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class TokenHardwareAddCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' String from index 0.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for TokenHardwareRemove.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub TokenHardwareRemoveCompletedEventHandler(ByVal sender As Object, ByVal e As TokenHardwareRemoveCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class TokenHardwareRemoveCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    ''' <summary>
    ''' Like every Result here, this one is read-only and has no setter, so a handler cannot replace
    ''' the outcome for the handlers after it.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for TokenHardwareEnabled. Its Result is a String, not a Boolean, so callers compare or
''' parse the text themselves.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub TokenHardwareEnabledCompletedEventHandler(ByVal sender As Object, ByVal e As TokenHardwareEnabledCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class TokenHardwareEnabledCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' Index 0 as String; a value of "True" stays text here and is not converted.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinGridChangeMIP, with a String result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinGridChangeMIPCompletedEventHandler(ByVal sender As Object, ByVal e As PinGridChangeMIPCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinGridChangeMIPCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from the first slot, after the failure and cancellation check.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinGridProvision. The grid, phrase and pass provisioning operations are separate,
''' each with its own handler type.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinGridProvisionCompletedEventHandler(ByVal sender As Object, ByVal e As PinGridProvisionCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinGridProvisionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' Provisioning result as a String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinPhraseProvision.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinPhraseProvisionCompletedEventHandler(ByVal sender As Object, ByVal e As PinPhraseProvisionCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinPhraseProvisionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0; Nothing stays Nothing.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinPassProvision.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinPassProvisionCompletedEventHandler(ByVal sender As Object, ByVal e As PinPassProvisionCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinPassProvisionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SetOnlineVaultAdPassword, whose Result is a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SetOnlineVaultAdPasswordCompletedEventHandler(ByVal sender As Object, ByVal e As SetOnlineVaultAdPasswordCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SetOnlineVaultAdPasswordCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    ''' <summary>
    ''' userState, passed on to the base, returns whatever object the caller supplied when starting
    ''' the call. That is how one handler serving several calls finds out which call finished.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SetADpassword, a separate operation from SetOnlineVaultAdPassword with its own
''' types.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SetADpasswordCompletedEventHandler(ByVal sender As Object, ByVal e As SetADpasswordCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SetADpasswordCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SendToken, a separate operation from SendRealTimeToken and SendPresendToken; unlike
''' both, it returns a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SendTokenCompletedEventHandler(ByVal sender As Object, ByVal e As SendTokenCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SendTokenCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' SendToken's Result is text, where SendRealTimeToken's is an Integer, so code that
            ' switches between them must change how it reads the outcome.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SendHTMLPinGridLetter; each of the three letter operations has its own types.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SendHTMLPinGridLetterCompletedEventHandler(ByVal sender As Object, ByVal e As SendHTMLPinGridLetterCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SendHTMLPinGridLetterCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SendHTMLPinPhraseLetter.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SendHTMLPinPhraseLetterCompletedEventHandler(ByVal sender As Object, ByVal e As SendHTMLPinPhraseLetterCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SendHTMLPinPhraseLetterCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SendHTMLPinPassLetter.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SendHTMLPinPassLetterCompletedEventHandler(ByVal sender As Object, ByVal e As SendHTMLPinPassLetterCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SendHTMLPinPassLetterCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinGridGenerateMIP, with a String result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinGridGenerateMIPCompletedEventHandler(ByVal sender As Object, ByVal e As PinGridGenerateMIPCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinGridGenerateMIPCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0, read only after the exception check passes.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinPhraseGenerateCodeword.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinPhraseGenerateCodewordCompletedEventHandler(ByVal sender As Object, ByVal e As PinPhraseGenerateCodewordCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinPhraseGenerateCodewordCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for PinPassGeneratePIN.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub PinPassGeneratePINCompletedEventHandler(ByVal sender As Object, ByVal e As PinPassGeneratePINCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class PinPassGeneratePINCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for EnablePinGrid. Enable and disable come as separate operations for each of grid,
''' phrase and pass, six in all, each returning a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub EnablePinGridCompletedEventHandler(ByVal sender As Object, ByVal e As EnablePinGridCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class EnablePinGridCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for EnablePinPhrase.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub EnablePinPhraseCompletedEventHandler(ByVal sender As Object, ByVal e As EnablePinPhraseCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class EnablePinPhraseCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for EnablePinPass.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub EnablePinPassCompletedEventHandler(ByVal sender As Object, ByVal e As EnablePinPassCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class EnablePinPassCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for DisablePinGrid, the counterpart of EnablePinGrid.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub DisablePinGridCompletedEventHandler(ByVal sender As Object, ByVal e As DisablePinGridCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class DisablePinGridCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for DisablePinPhrase.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub DisablePinPhraseCompletedEventHandler(ByVal sender As Object, ByVal e As DisablePinPhraseCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class DisablePinPhraseCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for DisablePinPass.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub DisablePinPassCompletedEventHandler(ByVal sender As Object, ByVal e As DisablePinPassCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class DisablePinPassCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for GenerateNewUserSeed, with a String result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GenerateNewUserSeedCompletedEventHandler(ByVal sender As Object, ByVal e As GenerateNewUserSeedCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GenerateNewUserSeedCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for EnableEmergencyOverride; enabling and disabling are separate operations, each
''' returning a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub EnableEmergencyOverrideCompletedEventHandler(ByVal sender As Object, ByVal e As EnableEmergencyOverrideCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class EnableEmergencyOverrideCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for DisableEmergencyOverride.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub DisableEmergencyOverrideCompletedEventHandler(ByVal sender As Object, ByVal e As DisableEmergencyOverrideCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class DisableEmergencyOverrideCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for DeleteUser, with a String result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub DeleteUserCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteUserCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class DeleteUserCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for GetRealms, the second operation here whose Result is a String array.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GetRealmsCompletedEventHandler(ByVal sender As Object, ByVal e As GetRealmsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GetRealmsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String()
        Get
            Me.RaiseExceptionIfNecessary()
            ' A reference cast to String(): the caller gets the array held in results itself, so
            ' changing its elements changes what later handlers of this event read.
            Return CType(Me.results(0), String())
        End Get
    End Property
End Class

''' <summary>
''' Handler for RealmExists, which returns a Boolean like PasswordHashExists.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub RealmExistsCompletedEventHandler(ByVal sender As Object, ByVal e As RealmExistsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class RealmExistsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As Boolean
        Get
            Me.RaiseExceptionIfNecessary()
            ' Boolean through the runtime conversion helper: a string "False" or a number 0 reads
            ' as False, and Nothing also reads as False.
            Return CType(Me.results(0), Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Handler for CreateUser; CreateUserEx is a separate operation with its own handler and argument
''' types.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub CreateUserCompletedEventHandler(ByVal sender As Object, ByVal e As CreateUserCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class CreateUserCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for CreateUserEx.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub CreateUserExCompletedEventHandler(ByVal sender As Object, ByVal e As CreateUserExCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class CreateUserExCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for GetSettingsProperty; the get and set settings property operations both return a
''' String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GetSettingsPropertyCompletedEventHandler(ByVal sender As Object, ByVal e As GetSettingsPropertyCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GetSettingsPropertyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for GetGlobalSettings, with a String result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GetGlobalSettingsCompletedEventHandler(ByVal sender As Object, ByVal e As GetGlobalSettingsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GetGlobalSettingsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for GetUser; GetUserProperty is a separate operation.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GetUserCompletedEventHandler(ByVal sender As Object, ByVal e As GetUserCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GetUserCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for GetUserProperty.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GetUserPropertyCompletedEventHandler(ByVal sender As Object, ByVal e As GetUserPropertyCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GetUserPropertyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SetSettingsProperty.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SetSettingsPropertyCompletedEventHandler(ByVal sender As Object, ByVal e As SetSettingsPropertyCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SetSettingsPropertyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for SetUserProperty.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub SetUserPropertyCompletedEventHandler(ByVal sender As Object, ByVal e As SetUserPropertyCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class SetUserPropertyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for GetPasswordPolicySettings, with a String result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub GetPasswordPolicySettingsCompletedEventHandler(ByVal sender As Object, ByVal e As GetPasswordPolicySettingsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class GetPasswordPolicySettingsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' String from index 0.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' Handler for CheckPasswordAgainstPolicy, the last operation; its outcome is a String, not a
''' Boolean.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
Public Delegate Sub CheckPasswordAgainstPolicyCompletedEventHandler(ByVal sender As Object, ByVal e As CheckPasswordAgainstPolicyCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")>
Partial Public Class CheckPasswordAgainstPolicyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary()
            ' The pass or fail outcome arrives as text from index 0, so callers compare the string
            ' themselves.
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class

''' <summary>
''' XmlSerializer writes these values under the namespace the attribute gives, and a value travels
''' as its member name. Renaming a member therefore breaks the exchange with the service, while
''' reordering changes only the numbers seen in code. An incoming name not listed here makes
''' deserialization throw InvalidOperationException.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>
Public Enum ApplicationProviderLibraries

    ''' <summary>
    ''' None is 0, the value any unassigned field of this type holds.
    ''' </summary>
    [None]

    PinGrid

    PinPhrase

    PinPass

    ''' <summary>
    ''' Members count up from 0 in order, so YubiKeyOtp is 4.
    ''' </summary>
    YubiKeyOtp

    Push

    Fido

    ''' <summary>
    ''' All is 7. It is an ordinary member rather than a combination of the others, since the
    ''' enumeration has no Flags attribute.
    ''' </summary>
    All

    ''' <summary>
    ''' PinGridLib is 8, PinPassLib 9 and PinPhraseLib 10; these are members distinct from PinGrid
    ''' 1, PinPhrase 2 and PinPass 3.
    ''' </summary>
    PinGridLib

    PinPassLib

    PinPhraseLib

    Phrase

    APPROVEME_PUSH

    ''' <summary>
    ''' OATH is 13, the last member, so adding a member after it leaves every earlier number
    ''' unchanged.
    ''' </summary>
    OATH
End Enum

''' <summary>
''' TokenTypes runs from Unspecified at 0 to YubiKey at 8, and it is serialized by name in the same
''' way as ApplicationProviderLibraries.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>
Public Enum TokenTypes

    Unspecified

    ''' <summary>
    ''' WindowsDesktop is 1; the three Windows members, 1 to 3, come before Android at 4.
    ''' </summary>
    WindowsDesktop

    WindowsStore

    WindowsPhone

    Android

    AppleiOS

    AppleMacOS

    BlackBerry

    ''' <summary>
    ''' YubiKey is 8, the last member.
    ''' </summary>
    YubiKey
End Enum

''' <summary>
''' Three members numbered 0 to 2, with nLoginsOrTimePeriod at 0 as the default value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>
Public Enum EmergencyOverrideExpiryMethods

    nLoginsOrTimePeriod

    nLogins

    ''' <summary>
    ''' TimePeriod is 2.
    ''' </summary>
    TimePeriod
End Enum

''' <summary>
''' PasswordCheckMode runs from None at 0 to ChangingPassword at 8.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>
Public Enum PasswordCheckMode

    [None]

    Local

    StringBased

    ''' <summary>
    ''' The brackets let the member be named after the Visual Basic keyword Shared; the name
    ''' serialized is still Shared, and its value is 3.
    ''' </summary>
    [Shared]

    HashDatabase

    Remote

    BreachAndBlacklist

    PasswordOrPassphrase

    ''' <summary>
    ''' ChangingPassword is 8.
    ''' </summary>
    ChangingPassword
End Enum

''' <summary>
''' DeliveryMethods holds three members: None 0, SMS 1 and Email 2.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>
Public Enum DeliveryMethods

    [None]

    SMS

    ''' <summary>
    ''' Email is 2, the last member.
    ''' </summary>
    Email
End Enum
