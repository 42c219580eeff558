' Tracks licence use for one product against its licensed quantity and derives the number
' available and a grace-exceeded flag. The constructor takes the product and quantity from
' LicenceDetails and calculates with no usage yet, so used is 0 and available equals the quantity.
' UpdateLicencesUsed asks the shared directory connection for the product's user count, and
' UpdateLicenceQuantity replaces the quantity; both end by recalculating. While _IsCalculating is
' set, a new query is skipped.
Namespace Licensing
    Public Class LicenceUsage
        Private _LicenceProduct As LicenceProducts

        Private _HasUsage As Boolean

        Private _IsCalculating As Boolean

		Private _LicenceQuantity As Integer

		Private _LicencesUsed As Integer

		Private _LicencesAvailable As Integer

        Private _UsedGraceExeeded As Boolean

        Public ReadOnly Property LicenceProduct As LicenceProducts
            Get
                Return _LicenceProduct
            End Get
        End Property

		Public ReadOnly Property HasUsage As Boolean
			Get
				Return _HasUsage
			End Get
		End Property

		Public ReadOnly Property IsCalculating As Boolean
            Get
                Return _IsCalculating
            End Get
        End Property

        Public ReadOnly Property LicenceQuantity As Integer
            Get
                Return _LicenceQuantity
            End Get
        End Property

        Public ReadOnly Property LicencesUsed As Integer
            Get
                Return _LicencesUsed
            End Get
        End Property

        Public ReadOnly Property LicencesAvailable As Integer
            Get
                Return _LicencesAvailable
            End Get
        End Property

        Public ReadOnly Property UsedGraceExeeded As Boolean
            Get
                Return _UsedGraceExeeded
            End Get
		End Property

		Public Sub New(details As LicenceDetails)

            ' Any failure registering the event source is ignored so construction still completes.
            Try
                If (EventLog.SourceExists(EventLogs.FenrirexCore) = False) Then
                    EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
                End If
            Catch ex As Exception

            End Try

            _LicenceProduct = details.LicenceProduct
            _LicenceQuantity = details.Quantity

            CalculateAvailablity()
        End Sub
        Public Sub UpdateLicenceQuantity(quantity As Integer)
            _LicenceQuantity = quantity

            CalculateAvailablity()
        End Sub

        Public Sub UpdateLicencesUsed()
            Try
                Dim connection As ActiveDirectoryConnection = Singleton.Instance().Connection

                If IsCalculating = False Then
                    _IsCalculating = True

                    Select Case LicenceProduct
                        Case LicenceProducts.Psm
                            _LicencesUsed = connection.GetNumberOfPsmUsers()

                        Case LicenceProducts.Mfa
                            _LicencesUsed = connection.GetNumberOfMfaUsers()

					End Select
					_HasUsage = True
                End If

            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Error loading used Authentication licences: {0}", ex.Message), EventLogEntryType.Error, 3751)
                _HasUsage = False
                ' With HasUsage False, CalculateAvailablity then resets used to 0, so a failed
                ' query leaves the full quantity available.
                _LicencesUsed = LicenceQuantity

            End Try

            _IsCalculating = False

            CalculateAvailablity()

        End Sub

        Private Sub CalculateAvailablity()
            If _HasUsage Then
                ' Grace is exceeded once usage passes the lower of 5% over or 500 over the
                ' quantity: for 1000 the limit is 1050, for 20000 it is 20500.
                _UsedGraceExeeded = ((LicencesUsed > (LicenceQuantity * 1.05)) OrElse (LicencesUsed > LicenceQuantity + 500))
			Else
				_LicencesUsed = 0
				_UsedGraceExeeded = False
            End If

            ' This goes negative when more licences are used than the quantity allows.
            _LicencesAvailable = LicenceQuantity - LicencesUsed

        End Sub

    End Class
End Namespace
