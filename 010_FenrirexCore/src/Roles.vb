' Roles numbered from None at zero, so reordering them changes their values.
Imports System.Xml.Serialization

Public Enum Roles
    None
    Administrators
    Operators
    RADIUS
    ADpassThrough
    PSM
    EnterpriseDomainControllers
    PSMExclusion
End Enum
