''' <summary>
''' Delivery channel: None at zero as the default, then SMS, then Email.
''' </summary>
Public Enum DeliveryMethods
    None
    SMS
    Email
End Enum
