''' <summary>
''' Adds a Boolean extension that renders True as "1" and False as "0".
''' </summary>
Public Module Extensions

  <System.Runtime.CompilerServices.Extension()>
  Public Function ToOneOrZeroString(value As Boolean) As String
    If Not value Then
      Return "0"
    Else
      Return "1"
    End If
  End Function


End Module
