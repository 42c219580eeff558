''' <summary>
''' This enumeration gives the ability to define to the self service password reset function if a reset link is meant to be send by email or by SMS.
''' </summary>
''' <remarks></remarks>
Public Enum PasswordResetTypes
    ''' <summary>
    ''' SMS is 0 and Email is 1 by order.
    ''' </summary>
    SMS
    Email
    ''' <summary>Sent to the alternate e-mail address.</summary>
    NotifyEmailSingleUse
    NotifyEmailMultiUse = Email
    ' The desktop agent's logon screen (004) names the reset to the alternate e-mail address so.
    AlternateEmail = NotifyEmailSingleUse
End Enum
