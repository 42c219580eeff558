
' Reads password-expiry policy settings from a fixed registry key under the machine policy hive
' into nullable integer properties, and logs each value as either found or not set. The
' constructor needs a log and sizes both zone arrays to five slots. The properties and flags
' reflect the registry only after Load has run. DefaultExpiryEnabled is raised only by a positive
' default maximum age. DynamicExpiryEnabled is raised by any positive zone length, zone maximum
' age or never-expires length.
Namespace PasswordSecurity
Public Class DynamicPasswordExpiry

#Region "Variables"

    ''' <summary>
    ''' Five slots, indexes 0 to 4, filled from registry values PasswordExpiryLengthZone1 to
    ''' PasswordExpiryLengthZone5. A slot stays Nothing when its value is not positive.
    ''' </summary>
    Public Property PasswordExpiryLengthZone As Integer?()
    ''' <summary>
    ''' Same layout as the length zones: slot i holds registry value
    ''' PasswordExpiryMaximumAgeZone(i+1), or Nothing when that value is not positive.
    ''' </summary>
    Public Property PasswordExpiryMaximumAgeZone As Integer?()
    Public Property PasswordExpiryMaximumAgeDefault As Integer?
    Public Property PasswordExpiryNeverExpiresLength As Integer?
    ''' <summary>
    ''' Only Load sets this and DynamicExpiryEnabled, and it only ever sets them to True, never back
    ''' to False.
    ''' </summary>
    Public Property DefaultExpiryEnabled As Boolean
    Public Property DynamicExpiryEnabled As Boolean

    ''' <summary>
    ''' True once Load has found the policy key, even if every value under it was not set.
    ''' </summary>
    Public Loaded As Boolean = False

#End Region

#Region "Variables - Private"

    Private _log As Logfile

#End Region

#Region "Constructors"
    Public Sub New(log As Logfile)

        ' The log is used by Load for every step, so it is required up front rather than checked
        ' later.
        If log Is Nothing Then Throw New ArgumentNullException(NameOf(log))
        _log = log

        ' ReDim with upper bound 4 gives five elements, each starting as Nothing, which Load
        ' relies on to mean not set.
        ReDim PasswordExpiryLengthZone(4)
        ReDim PasswordExpiryMaximumAgeZone(4)

    End Sub
#End Region

#Region "Methods"

    Public Sub Load()

        _log.AddHeader1("DynamicPasswordExpiry Load")

        Dim reg As New Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Fenrirex\Password Policy")

        ' When the key is missing, nothing is read, Loaded stays False and only the header and
        ' completion lines are logged.
        If reg.KeyPathExists = True Then


            ' The read value is converted with CInt, and any result of 0 or below is treated as
            ' not set.
            Dim Value As Integer = CInt(reg.GetValue("PasswordExpiryMaximumAgeDefault", Microsoft.Win32.RegistryValueKind.DWord, Nothing))

            ' Example: a value of 90 stores 90 and turns on default expiry, while 0 leaves the
            ' property Nothing and the flag untouched.
            If Value > 0 Then
                Me.PasswordExpiryMaximumAgeDefault = Value
                Me.DefaultExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryMaximumAgeDefault: {0}", Me.PasswordExpiryMaximumAgeDefault), True)
            Else
                _log.AddText("Policy                 PasswordExpiryMaximumAgeDefault: Not Set.", True)
            End If

            ' Value is reused for every setting and overwritten before each test, so no block sees
            ' an earlier reading.
            Value = CInt(reg.GetValue("PasswordExpiryLengthZone1", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            If Value > 0 Then
                ' Registry zone number n always lands in array index n-1, here Zone1 in index 0.
                Me.PasswordExpiryLengthZone(0) = Value
                ' A single configured zone is enough to turn on dynamic expiry, even when the
                ' other zones are unset.
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryLengthZone1: {0}", Me.PasswordExpiryLengthZone(0)), True)
            Else

                _log.AddText("Policy                 PasswordExpiryLengthZone1: Not Set.", True)
            End If

            Value = CInt(reg.GetValue("PasswordExpiryLengthZone2", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            If Value > 0 Then
                Me.PasswordExpiryLengthZone(1) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryLengthZone2: {0}", Me.PasswordExpiryLengthZone(1)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryLengthZone2: Not Set.", True)

            End If

            Value = CInt(reg.GetValue("PasswordExpiryLengthZone3", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            If Value > 0 Then
                Me.PasswordExpiryLengthZone(2) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryLengthZone3: {0}", Me.PasswordExpiryLengthZone(2)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryLengthZone3: Not Set.", True)

            End If

            Value = CInt(reg.GetValue("PasswordExpiryLengthZone4", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            If Value > 0 Then
                Me.PasswordExpiryLengthZone(3) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryLengthZone4: {0}", Me.PasswordExpiryLengthZone(3)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryLengthZone4: Not Set.", True)

            End If

            Value = CInt(reg.GetValue("PasswordExpiryLengthZone5", Microsoft.Win32.RegistryValueKind.DWord, Nothing))

            If Value > 0 Then
                Me.PasswordExpiryLengthZone(4) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryLengthZone5: {0}", Me.PasswordExpiryLengthZone(4)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryLengthZone5: Not Set.", True)

            End If

            ' The maximum-age zones follow the same pattern as the length zones and also turn on
            ' dynamic rather than default expiry.
            Value = CInt(reg.GetValue("PasswordExpiryMaximumAgeZone1", Microsoft.Win32.RegistryValueKind.DWord, Nothing))

            If Value > 0 Then
                Me.PasswordExpiryMaximumAgeZone(0) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryMaximumAgeZone1: {0}", Me.PasswordExpiryMaximumAgeZone(0)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryMaximumAgeZone1: Not Set.", True)
            End If

            Value = CInt(reg.GetValue("PasswordExpiryMaximumAgeZone2", Microsoft.Win32.RegistryValueKind.DWord, Nothing))

            If Value > 0 Then
                Me.PasswordExpiryMaximumAgeZone(1) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryMaximumAgeZone2: {0}", Me.PasswordExpiryMaximumAgeZone(1)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryMaximumAgeZone2: Not Set.", True)
            End If

            Value = CInt(reg.GetValue("PasswordExpiryMaximumAgeZone3", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            If Value > 0 Then
                Me.PasswordExpiryMaximumAgeZone(2) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryMaximumAgeZone3: {0}", Me.PasswordExpiryMaximumAgeZone(2)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryMaximumAgeZone3: Not Set.", True)
            End If

            Value = CInt(reg.GetValue("PasswordExpiryMaximumAgeZone4", Microsoft.Win32.RegistryValueKind.DWord, Nothing))

            If Value > 0 Then
                Me.PasswordExpiryMaximumAgeZone(3) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryMaximumAgeZone4: {0}", Me.PasswordExpiryMaximumAgeZone(3)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryMaximumAgeZone4: Not Set.", True)
            End If

            Value = CInt(reg.GetValue("PasswordExpiryMaximumAgeZone5", Microsoft.Win32.RegistryValueKind.DWord, Nothing))

            If Value > 0 Then
                Me.PasswordExpiryMaximumAgeZone(4) = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryMaximumAgeZone5: {0}", Me.PasswordExpiryMaximumAgeZone(4)), True)
            Else
                _log.AddText("Policy                 PasswordExpiryMaximumAgeZone5: Not Set.", True)
            End If

            ' This value also feeds DynamicExpiryEnabled, not DefaultExpiryEnabled.
            Value = CInt(reg.GetValue("PasswordExpiryNeverExpiresLength", Microsoft.Win32.RegistryValueKind.DWord, Nothing))

            If Value > 0 Then
                Me.PasswordExpiryNeverExpiresLength = Value
                Me.DynamicExpiryEnabled = True
                _log.AddText(String.Format("Policy                 PasswordExpiryNeverExpiresLength: {0}", Me.PasswordExpiryNeverExpiresLength), True)
            Else
                _log.AddText("Policy                 PasswordExpiryNeverExpiresLength: Not Set.", True)
            End If
            ' Set inside the key-exists branch, after all eleven reads, so a failure during
            ' reading leaves Loaded False.
            Me.Loaded = True

        End If

        ' These closing log lines are written whether or not the policy key existed.
        _log.AddText("DynamicPasswordExpiry Load Complete.", True)
        _log.AddLineBlank()

    End Sub

#End Region

End Class
End Namespace
