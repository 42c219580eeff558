' Builds the HTML letter for a PIN grid user. After the base render it picks a user-pattern block
' by MatrixSize, labels the grid cells listed in MIP with their order and blanks the rest. It then
' fills the common account, name and delivery markers and settles the remote seed and SSP login
' blocks before setting the subject. The grid steps read MIP and MatrixSize, so both are set
' before rendering.
Namespace Messages
    Public Class HtmlPinGridLetter

        Inherits AbstractHtmlMessage

#Region " Private Members "

        Private _matrix(,) As String
        Private _matrixSizeH As Integer
        Private _matrixSizeV As Integer

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Comma-separated cell numbers; the order of the list gives each cell its position label.
        ''' </summary>
        Public Property MIP As String

        ''' <summary>Whether the letter gives the user's remote seed (RemoteSeed) for the token devices.</summary>
        Public Property EnableRemoteSeed As Boolean

        Public Property RemoteSeed As String

        ''' <summary>
        ''' Setting it sets both the horizontal and the vertical size, so the grid is square; the
        ''' getter returns the horizontal one.
        ''' </summary>
        Public Property MatrixSize As Integer

            Get
                Return _matrixSizeH
            End Get

            Set(value As Integer)
                _matrixSizeH = value
                _matrixSizeV = value
            End Set

        End Property

#End Region

#Region " Public Functions "

        Public Overrides Function RenderHtmlFromTemplate() As String

            MyBase.RenderHtmlFromTemplate()

            If Me.HtmlBody.Length > 0 Then

                Dim mipArray() As String = _MIP.Split(",")

                ' A size of exactly 8 keeps the 8x8 pattern block and removes the other; any other
                ' size keeps the general one.
                If MatrixSize = 8 Then
                    RemoveBetweenComments("<!-- UserPatternStart -->", "<!-- UserPatternEnd -->")
                Else
                    RemoveBetweenComments("<!-- UserPattern8x8Start -->", "<!-- UserPattern8x8End -->")
                End If

                ' Each listed cell gets its 1-based order. For example, MIP "5,12,3" passes
                ' "<!--MIP5-->" with "1ST", "<!--MIP12-->" with "2ND" and "<!--MIP3-->" with
                ' "3RD". These markers have no spaces, unlike the others.
                For i As Integer = 1 To mipArray.Length
                    SetCommentToValue([String].Format("<!--MIP{0}-->", mipArray(i - 1)), GetPositionText(i))
                Next

                ' Runs after the labelling pass and covers every cell from 1 to MatrixSize
                ' squared, for example 64 cells for size 8, passing "&nbsp;" for each.
                For i As Integer = 1 To (Me.MatrixSize * Me.MatrixSize)
                    SetCommentToValue([String].Format("<!--MIP{0}-->", i), "&nbsp;")
                Next

                SetCommentToValue("<!-- AccountName -->", Me.AccountName)

                SetCommentToValue("<!-- Realm -->", Me.Realm)

                SetCommentToValue("<!-- UPN -->", Me.UPN)

                SetCommentToValue("<!-- Date -->", Date.Now.ToString("dd MMMM yyyy"))

                If String.IsNullOrEmpty(Me.FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", Me.AccountName)
                Else
                    SetCommentToValue("<!-- FirstName -->", Me.FirstName)
                End If

                SetCommentToValue("<!-- LastName -->", Me.LastName)
                SetCommentToValue("<!-- EmailAddress -->", Me.EmailAddressTo)

                Select Case Me.DeliveryMethod
                    Case DeliveryMethods.Email
                        SetCommentToValue("<!-- DeliveryMethod -->", [String].Format("via email to {0}.", Me.EmailAddressTo))

                    Case DeliveryMethods.SMS
                        SetCommentToValue("<!-- DeliveryMethod -->", [String].Format("via SMS/TEXT to {0}.", Me.MobileNumber))

                    Case DeliveryMethods.None
                        SetCommentToValue("<!-- DeliveryMethod -->", "via an app on your mobile device.")

                End Select

                If Me.EnableRemoteSeed Then
                    SetCommentToValue("<!-- RemoteSeed -->", Me.RemoteSeed)
                Else
                    RemoveBetweenComments("<!-- ShowRemoteSeedStart -->", "<!-- ShowRemoteSeedEnd -->")
                End If

                If String.IsNullOrEmpty(Me.SSPURL) Then
                    RemoveBetweenComments("<!-- ShowSSPLoginStart -->", "<!-- ShowSSPLoginEnd -->")
                Else
                    SetCommentToValue("<!-- SSPURL -->", Me.SSPURL)
                End If

            End If

            Me.SetEmailSubjectFromTitle()

            Return Me.HtmlBody

        End Function

#End Region

#Region " Private Functions "

        ''' <summary>
        ''' Returns an order label. Only 1, 2 and 3 get special suffixes, so 11 gives "11TH" and 22
        ''' gives "22TH", while 0 gives "".
        ''' </summary>
        Private Function GetPositionText(pos As Integer) As String

            Select Case pos

                Case 0
                    Return ""

                Case 1
                    Return "1ST"

                Case 2
                    Return "2ND"

                Case 3
                    Return "3RD"

                Case Else
                    Return pos.ToString() + "TH"
            End Select

        End Function

#End Region

    End Class
End Namespace
