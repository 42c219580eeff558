Imports System.Xml
Imports System.IO

''' <summary>
''' Holds the per-user values that arrive encrypted. There is no change flag here, and the setters
''' only store values that differ.
''' </summary>
Public Class XMLBlobCoreUserProtected

    Private _badLogins() As DateTime

    Public Property BadLogins() As DateTime()
        Get
            ' The getter returns the stored array itself, so changing its elements from outside
            ' alters this object without passing through the setter's comparison.
            Return _badLogins
        End Get
        Set(ByVal Value As DateTime())
            ' When IsArraySame reports a difference, assigning Nothing stores an empty array
            ' instead.
            If Not Core.Common.IsArraySame(Value, _badLogins) Then

                If Value Is Nothing Then
                    Dim arL As New List(Of DateTime)
                    _badLogins = arL.ToArray
                Else
                    _badLogins = Value
                End If


            End If

        End Set

    End Property


    Private _mobileNumber As String
    Public Property MobileNumber() As String
        Get
            Return _mobileNumber
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and "" as equal. Assigning "" while the field is
            ' Nothing therefore keeps Nothing.
            If Value <> _mobileNumber Then
                _mobileNumber = Value
            End If


        End Set
    End Property

    Private _tokenIDs() As String
    Public Property TokenIDs() As String()
        Get
            ' As with BadLogins, callers receive the stored array itself rather than a copy.
            Return _tokenIDs
        End Get
        Set(ByVal Value As String())
            ' Unlike BadLogins, a Nothing value that passes the IsArraySame check is stored as
            ' Nothing, so TokenIDs can read back Nothing after being set, whereas BadLogins
            ' replaces Nothing with an empty array.
            If Not Core.Common.IsArraySame(Value, _tokenIDs) Then
                _tokenIDs = Value
            End If

        End Set
    End Property

    Private _userSeed As String
    Public Property UserSeed() As String
        Get
            Return _userSeed
        End Get
        Set(ByVal Value As String)
            ' The same String comparison applies as for MobileNumber, so Nothing and "" count as
            ' equal and neither replaces the other.
            If Value <> _userSeed Then
                _userSeed = Value
            End If


        End Set
    End Property

    ''' <summary>
    ''' Stays False when the EnableRemoteSeed element is absent or its text cannot convert.
    ''' </summary>
    Private _enableRemoteSeed As Boolean
    Public Property EnableRemoteSeed() As Boolean
        Get
            Return _enableRemoteSeed
        End Get
        Set(ByVal Value As Boolean)
            ' For value types the comparison only skips a redundant assignment; storing an equal
            ' value would leave the same state.
            If Value <> _enableRemoteSeed Then
                _enableRemoteSeed = Value
            End If

        End Set
    End Property

    ''' <summary>
    ''' The property that exposes this field is named OnlineVaultAdPassword, so a search by either
    ''' name alone finds only half of its uses.
    ''' </summary>
    Private _encryptedADpassword As String
    ''' <summary>
    ''' This is read from the EncryptedADpassword element and kept exactly as read, with no
    ''' decryption at this level.
    ''' </summary>
    Public Property OnlineVaultAdPassword() As String
        Get
            Return _encryptedADpassword
        End Get
        Set(ByVal Value As String)
            If Value <> _encryptedADpassword Then
                _encryptedADpassword = Value
            End If

        End Set
    End Property

    Private _emergencyOverrideEnabled As Boolean
    Public Property EmergencyOverrideEnabled() As Boolean
        Get
            Return _emergencyOverrideEnabled
        End Get

        Set(ByVal Value As Boolean)
            If Value <> _emergencyOverrideEnabled Then
                _emergencyOverrideEnabled = Value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Stays 0 when the element is absent or its text is not numeric.
    ''' </summary>
    Private _emergencyOverrideExpiryMethod As Integer
    Public Property EmergencyOverrideExpiryMethod() As Integer
        Get
            Return _emergencyOverrideExpiryMethod
        End Get

        Set(ByVal Value As Integer)
            If Value <> _emergencyOverrideExpiryMethod Then
                _emergencyOverrideExpiryMethod = Value
            End If

        End Set
    End Property


    Private _emergencyOverrideUseADpassword As Boolean
    Public Property EmergencyOverrideUseADpassword() As Boolean
        Get
            Return _emergencyOverrideUseADpassword
        End Get

        Set(ByVal Value As Boolean)
            If Value <> _emergencyOverrideUseADpassword Then
                _emergencyOverrideUseADpassword = Value
            End If

        End Set
    End Property

    Private _emergencyOverrideCode As String
    Public Property EmergencyOverrideCode() As String
        Get
            Return _emergencyOverrideCode
        End Get
        Set(ByVal Value As String)
            If Value <> _emergencyOverrideCode Then
                _emergencyOverrideCode = Value
            End If

        End Set
    End Property

    Private _emergencyOverrideSet As DateTime
    Public Property EmergencyOverrideSet() As DateTime
        Get
            Return _emergencyOverrideSet
        End Get

        Set(ByVal Value As DateTime)
            If Value <> _emergencyOverrideSet Then
                _emergencyOverrideSet = Value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Stays 0 when the element is absent or its text is not numeric, so 0 cannot be told apart
    ''' from a missing value.
    ''' </summary>
    Private _emergencyOverrideUses As Integer
    Public Property EmergencyOverrideUses() As Integer
        Get
            Return _emergencyOverrideUses
        End Get
        Set(ByVal Value As Integer)

            If Value <> _emergencyOverrideUses Then
                _emergencyOverrideUses = Value
            End If

        End Set
    End Property

    ''' <summary>
    ''' XMLdata must not be Nothing. An empty string leaves every field at its default, so the
    ''' strings and arrays stay Nothing. Otherwise the text is decrypted with keys before parsing.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String, ByRef keys As List(Of String))

        Dim EncryptionMethod As Integer

        If XMLdata.Length > 0 Then
            ' The decrypted text must be well-formed XML, or ConvertXMLtoProperties throws an
            ' ApplicationException out of this constructor.
            Dim clearTextblob As String = Core.XmlCommon.DecryptXML(XMLdata, keys, EncryptionMethod)


            ConvertXMLtoProperties(clearTextblob)
        End If

    End Sub


    ''' <summary>
    ''' Copies each element straight into its backing field and bypasses the property setters and
    ''' their comparisons. Only a load failure escapes; every per-field failure is swallowed and
    ''' leaves that field as it was.
    ''' </summary>
    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)
        Dim txtr As TextReader
        Dim xmlDoc As XmlDocument

        Try

            txtr = New StringReader(XMLString)
            xmlDoc = New XmlDocument()
            xmlDoc.Load(txtr)

        Catch ex As Exception
            ' The caller receives an ApplicationException whose text is this prefix followed by
            ' the parser's own message.
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        ' This point is reached only after Load succeeded, so xmlDoc is set here. Each field below
        ' sits in its own Try, so a bad element affects only that field and parsing continues with
        ' the next.
        If Not xmlDoc Is Nothing Then

            Dim SelectedNodes As XmlNodeList

            Try
                ' One date that GetDateFromString cannot read throws out of the loop. _badLogins
                ' then keeps its previous value rather than receiving a partial list.
                SelectedNodes = xmlDoc.SelectNodes("//BadLogins/BadLogins")
                ' The path matches BadLogins elements nested inside a BadLogins element, so a
                ' BadLogins element with two BadLogins children holding dates a and b yields a
                ' two-entry array in document order.
                Dim arL As New List(Of DateTime)
                ' With no matching nodes the list stays empty, so the field becomes an empty array
                ' rather than Nothing.
                If SelectedNodes.Count > 0 Then
                    For Each node As XmlNode In SelectedNodes
                        arL.Add(Core.Common.GetDateFromString(node.InnerText))
                    Next
                End If
                _badLogins = arL.ToArray
            Catch ex As Exception
            End Try

            Dim selectedNode As XmlNode
            Try
                ' The string fields fall back to String.Empty when the node is absent or reading
                ' fails, so after parsing they are never Nothing.
                selectedNode = xmlDoc.SelectSingleNode("//MobileNumber/node()")
                ' node() picks the element's first child node; for a text child its Value is the
                ' text, while an empty element has no child and gives String.Empty.
                If Not selectedNode Is Nothing Then
                    _mobileNumber = selectedNode.Value
                Else
                    _mobileNumber = String.Empty
                End If

            Catch ex As Exception
                _mobileNumber = String.Empty
            End Try

            Try
                ' Uses the same nested path pattern as BadLogins. InnerText returns the full text
                ' of each entry, and no matches give an empty array.
                SelectedNodes = xmlDoc.SelectNodes("//TokenIDs/TokenIDs")
                Dim arL As New List(Of String)
                If SelectedNodes.Count > 0 Then
                    For Each node As XmlNode In SelectedNodes
                        arL.Add(node.InnerText)
                    Next
                End If
                _tokenIDs = arL.ToArray
            Catch ex As Exception
            End Try

            Try
                selectedNode = xmlDoc.SelectSingleNode("//UserSeed/node()")
                If Not selectedNode Is Nothing Then
                    _userSeed = selectedNode.Value
                Else
                    _userSeed = String.Empty
                End If

            Catch ex As Exception
                _userSeed = String.Empty
            End Try

            Try
                ' There is no Nothing check here, so an absent element raises on .Value and the
                ' catch leaves the field unchanged, which is False on a new object. Text such as
                ' "True" converts implicitly; text that is not a Boolean also throws and is
                ' caught.
                _enableRemoteSeed = xmlDoc.SelectSingleNode("//EnableRemoteSeed/node()").Value
            Catch ex As Exception
            End Try

            Try
                selectedNode = xmlDoc.SelectSingleNode("//EncryptedADpassword/node()")
                If Not selectedNode Is Nothing Then
                    ' The value is stored exactly as read, with no decryption at this level.
                    _encryptedADpassword = selectedNode.Value
                Else
                    _encryptedADpassword = String.Empty
                End If
            Catch ex As Exception
                _encryptedADpassword = String.Empty

            End Try

            Try
                ' The Nothing check avoids the exception when the node is absent. Text that cannot
                ' convert still throws and is caught, leaving the default.
                selectedNode = xmlDoc.SelectSingleNode("//EmergencyOverrideEnabled/node()")
                If Not selectedNode Is Nothing Then
                    ' The String converts implicitly to Boolean, so "True" gives True and "False"
                    ' gives False.
                    _emergencyOverrideEnabled = selectedNode.Value
                End If
            Catch ex As Exception
            End Try

            Try
                selectedNode = xmlDoc.SelectSingleNode("//EmergencyOverrideExpiryMethod/node()")
                If Not selectedNode Is Nothing Then
                    ' The text converts implicitly, so "2" gives 2.
                    _emergencyOverrideExpiryMethod = selectedNode.Value
                End If
            Catch ex As Exception
            End Try

            Try
                selectedNode = xmlDoc.SelectSingleNode("//EmergencyOverrideUseADpassword/node()")
                If Not selectedNode Is Nothing Then
                    ' Converts like EmergencyOverrideEnabled, so an absent node or text that is
                    ' not a Boolean leaves False.
                    _emergencyOverrideUseADpassword = selectedNode.Value
                End If
            Catch ex As Exception
            End Try

            Try
                selectedNode = xmlDoc.SelectSingleNode("//EmergencyOverrideCode/node()")
                If Not selectedNode Is Nothing Then
                    ' An empty element has no child node, so it gives String.Empty, the same as an
                    ' absent one.
                    _emergencyOverrideCode = selectedNode.Value
                Else
                    _emergencyOverrideCode = String.Empty
                End If
            Catch ex As Exception
                _emergencyOverrideCode = String.Empty
            End Try


            Try
                ' When this node is absent the value stays DateTime.MinValue.
                selectedNode = xmlDoc.SelectSingleNode("//EmergencyOverrideSet/node()")
                If Not selectedNode Is Nothing Then
                    ' If GetDateFromString throws, the catch leaves the previous value, which on a
                    ' new object is DateTime.MinValue.
                    _emergencyOverrideSet = Core.Common.GetDateFromString(selectedNode.Value)
                End If
            Catch ex As Exception
            End Try

            Try
                selectedNode = xmlDoc.SelectSingleNode("//EmergencyOverrideUses/node()")
                If Not selectedNode Is Nothing Then
                    ' The text converts implicitly, so "3" gives 3. Non-numeric text throws and
                    ' leaves 0.
                    _emergencyOverrideUses = selectedNode.Value
                End If
            Catch ex As Exception
            End Try

        End If

    End Sub

End Class
