Imports Fenrirex.Core.Licensing

Namespace Licensing
	''' <summary>
	''' Stores the current settings associated with an Authentication Server Licence.
	''' </summary>
	''' <remarks>
	''' Authentication Server supports the ability to use multiple activation codes,
	''' with each activation code maping to a different product with different settings.
	''' To avoid having multiple sets of settings and the ability for different activation
	''' codes being loaded for the same product but with different settings for each activation
	''' code (which would result in the <see cref="Singleton.LicenceSettings"/> being
	''' constantly changing) there needs to be a way of storing each Authentication Server
	''' settings and using them so that the one set of settings and therefore
	''' <see cref="Singleton.LicenceSettings"/> is present for Authentication Server at any time.
	''' </remarks>
	Public Class LicenceSettings

        ''' <summary>
        ''' Gets or sets the raw XML data that represents the licence
        ''' </summary>
        Public LicenceXML As String

		''' <summary>
		''' Gets or sets the Directory Id that the <see cref="LicenceXML"/> licences belongs to.
		''' </summary>
		Public DirectoryId As String

		''' <summary>
		''' Gets or sets the Authentication Server activation code used to load in this licence.
		''' </summary>
		Public ActivationCode As String

		''' <summary>
		''' Gets or sets the Authentication Server product this licence belongs to.
		''' </summary>
		Public LicenceProduct As LicenceProducts

		Private _globalSettings As GlobalSettings

        ''' <summary>
        ''' Instantiates a new instance of the <see cref="LicenceSettings"></see> class with the given XML data.
        ''' </summary>
        ''' <param name="xml">XML data representing the licence</param>
        Public Sub New(settings As GlobalSettings, xml As String)
            ' The product is read from the licence XML, not supplied by the caller. If it is
            ' neither Psm nor Mfa, the Select below matches nothing and ActivationCode stays
            ' Nothing.
            Dim details As New LicenceDetails(xml)

            _globalSettings = settings
            LicenceXML = xml
			' DirectoryId always comes from the global settings, never from the licence XML.
			DirectoryId = _globalSettings.DirectoryID
			LicenceProduct = details.LicenceProduct
			Select Case details.LicenceProduct
				Case LicenceProducts.Psm
					ActivationCode = _globalSettings.PsmActivationCode
				Case LicenceProducts.Mfa
					ActivationCode = _globalSettings.MfaActivationCode
			End Select
		End Sub

		''' <summary>
		''' Instantiates a new instance of the <see cref="LicenceSettings"></see> class with the given <see cref="LicenceProducts"></see>.
		''' </summary>
		''' <param name="product">Authentication Server licence product</param>
		Public Sub New(product As LicenceProducts, settings As GlobalSettings)
			' The settings object is kept so that Save writes back into this same instance.
			_globalSettings = settings

			' A product other than Psm or Mfa leaves LicenceXML and ActivationCode as Nothing, so
			' HasLicence then returns False.
			Select Case product
				Case LicenceProducts.Psm
					LicenceXML = _globalSettings.PsmLicenceXML
					ActivationCode = _globalSettings.PsmActivationCode
				Case LicenceProducts.Mfa
					LicenceXML = _globalSettings.MfaLicenceXML
					ActivationCode = _globalSettings.MfaActivationCode
			End Select
			DirectoryId = _globalSettings.DirectoryID
			LicenceProduct = product
		End Sub

		''' <summary>
		''' Checks if the given LicenceSettings has been populated with the relevant licence data.
		''' </summary>
		Public Function HasLicence() As Boolean
			' Nothing and an empty string both count as no licence.
			Return Not String.IsNullOrEmpty(LicenceXML)
		End Function

        ''' <summary>
        ''' Saves the instance to the corresponding settings
        ''' </summary>
        Public Sub Save()
			' Only the slot for LicenceProduct is overwritten, so the other product's XML and
			' activation code are kept. Any other product writes nothing here but still persists
			' the settings.
			Select Case LicenceProduct
				Case LicenceProducts.Psm
					_globalSettings.PsmLicenceXML = LicenceXML
					_globalSettings.PsmActivationCode = ActivationCode
				Case LicenceProducts.Mfa
					_globalSettings.MfaLicenceXML = LicenceXML
					_globalSettings.MfaActivationCode = ActivationCode
			End Select
            _globalSettings.Save()
        End Sub
    End Class

End Namespace
