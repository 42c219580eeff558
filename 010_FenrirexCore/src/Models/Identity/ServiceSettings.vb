Namespace Models.Identity

    ''' <summary>
    ''' Provides option for connecting to the Fenrirex Managed Identity service
    ''' </summary>
    Public MustInherit Class ServiceSettings

        Private _type As ServiceType

        ''' <summary>
        ''' Gets the type of this settings object
        ''' </summary>
        Public Property Type() As ServiceType
            Get
                Return _type
            End Get
            Private Set(ByVal Value As ServiceType)
                _type = Value
            End Set
        End Property

        ''' <summary>
        ''' Initiates a new instance of the appropriate <see cref="ServiceSettings"/> derived class
        ''' </summary>
        ''' <param name="type">Type of settings class to instantiate</param>
        Public Sub New(type As ServiceType)
            ' This is the only place the type is set, because the setter is private. Each derived
            ' constructor must pass its own ServiceType, and the value cannot change afterwards.
            Me.Type = type
        End Sub

    End Class

End Namespace
