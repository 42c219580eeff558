' Leaf node for a single role, with no standard verbs enabled.
Imports Microsoft.ManagementConsole
Public Class FenrirexRoleScopeNode
    Inherits ScopeNode

    Public Sub New()
        Me.EnabledStandardVerbs = StandardVerbs.None
        Me.ImageIndex = 0

    End Sub
End Class
