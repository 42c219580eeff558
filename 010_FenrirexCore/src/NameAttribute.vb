''' <summary>
''' Attribute giving a single field a Name and a DisplayName.
''' </summary>
<AttributeUsage(AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)>
Public Class NameAttribute

    Inherits Attribute

    Public Property Name As String

    Public Property DisplayName As String

End Class
