Imports System.Web
Imports Fenrirex.Common
Imports Fenrirex.PinGrid
Imports Newtonsoft.Json.Linq

''' <summary>
''' Shared request handlers for the grid, phrase and passcode challenges. Each one reads the account
''' name from the query string, loads the global settings and the user, and then writes a challenge
''' or a fixed notice to the response. When the user's queue type is RealTime, a token can also be
''' pushed through SendRealTimeToken. Progress is written to the supplied Logfile, and errors also
''' go to the Windows event log.
''' </summary>
Public Class ProcessToken
    ''' <summary>
    ''' Shared prefix for phrase challenges. It is placed before both the pushed challenge text and
    ''' the on-screen challenge text, and the challenge text is appended directly after it.
    ''' </summary>
    Const StandardPinPhraseMessagePrefix As String = "PINphrase: Please enter the"
    ''' <summary>
    ''' Written to the caller for passcode requests once a user load has been attempted, whether or
    ''' not a token was actually pushed. A request with no account name gets a single space instead,
    ''' and a request whose settings did not load gets no body at all.
    ''' </summary>
    Const DefaultResponse As String = "Please use the PINpass token sent to your mobile device."
    ''' <summary>
    ''' Ends in a newline, so in a pushed passcode message the one-time code always starts on a line
    ''' of its own.
    ''' </summary>
    Const StandardPinPassMessagePrefix As String = "PINpass:" & vbNewLine
    ''' <summary>
    ''' Serves the grid challenge as an image, or as text when Format=TXT. It first reads the
    ''' Resolution, Format, Background and q1 to q4 options and clears the response, then loads the
    ''' settings, and stops with an empty body if that fails. Without an account name it renders a
    ''' grid that is not derived from any user. With one, it renders a grid seeded by the user's
    ''' seed, or by the account name when the user is not provisioned, and may also push a separate
    ''' delivery grid.
    ''' </summary>
    Public Shared Sub GetPinGridToken(ByVal context As HttpContext, ByVal log As Logfile)
        Dim tmpUser As User = Nothing
        Dim tmpCoreSetting As GlobalSettings = Nothing
        Dim tmpCap As String
        Dim message As String
        Dim grph_Grid As GridGraphics
        Dim bitmap_Out As Drawing.Bitmap = Nothing
        Dim externalUser As String
        Dim gridFormat As String
        Dim resolution As String
        Dim userBgColor As Drawing.Color
        Dim userBgColorProvided As Boolean = False
        log.AddHeader1("GetPinGridToken")
        ' A missing Resolution becomes an empty string, so DetermineGridResolution falls back to
        ' the clamped global DPI setting.
        If context.Request.QueryString("Resolution") Is Nothing Then
            resolution = String.Empty
        Else
            resolution = context.Request.QueryString("Resolution")
        End If
        ' A missing Format becomes empty, which matches no named case in the format Select blocks
        ' and therefore produces PNG output.
        If context.Request.QueryString("Format") Is Nothing Then
            gridFormat = String.Empty
        Else
            gridFormat = context.Request.QueryString("Format")
        End If
        Dim q1Color As Integer
        Dim q2Color As Integer
        Dim q3Color As Integer
        Dim q4Color As Integer
        ' Background handling works as follows: absent means white and the flag stays False; the
        ' literal "transparent" gives Transparent; anything else goes through FromHtml, for
        ' example "#FF0000" or "Red". If FromHtml throws, the Catch resets the colour to white,
        ' and because the flag is only set after a successful parse, the grid keeps its own
        ' background.
        Try
            If context.Request.QueryString("Background") Is Nothing Then
                userBgColor = Drawing.Color.White
            Else
                If context.Request.QueryString("Background") = "transparent" Then
                    userBgColor = Drawing.Color.Transparent
                Else
                    userBgColor = Drawing.ColorTranslator.FromHtml(context.Request.QueryString("Background"))
                End If
                userBgColorProvided = True
            End If
        Catch ex As Exception
            userBgColor = Drawing.Color.White
        End Try
        log.AddText($"backColour: {userBgColor}", True)
        'Context Response Setup
        context.Response.AddHeader("Pragma", "no-cache")
        context.Response.Clear()
        log.AddText($"Cleared context response.", True)
        ' Username is consulted only when accountName is missing from the query altogether. A
        ' request carrying "accountName=" with an empty value keeps the empty string and therefore
        ' takes the no-user branch.
        externalUser = context.Request.QueryString("accountName")
        If externalUser Is Nothing Then
            log.AddText($"accountName not found, reverting to Username", True)
            externalUser = context.Request.QueryString("Username")
            If externalUser Is Nothing Then
                log.AddText($"Username not found, proceeding with no user", True)
            Else
                log.AddText($"accountName: {externalUser}", True)
            End If
        Else
            log.AddText($"accountName: {externalUser}", True)
        End If
        ' Unlike the phrase and passcode handlers, the settings are loaded before the account name
        ' is examined. Both branches below therefore depend on them. A failure here exits with the
        ' response already cleared, so the caller receives an empty body.
        Try
            log.AddText($"Creating coreSettings.", True)
            tmpCoreSetting = Singleton.Instance.GetGlobalSettings
            log.AddText($"coreSettings created.", True)
        Catch excSet As Exception
            log.AddText($"Event log: Error Loading GlobalSettings.{vbNewLine}{excSet}{vbNewLine}ID: 4116", True)
            System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Loading GlobalSettings{vbNewLine}{excSet.Message}", EventLogEntryType.Error, 4116)
            Exit Sub
        End Try
        ' Quadrant colours start from the settings and are then overridden by q1 to q4. Each
        ' override is assigned only after FromHtml succeeds. A bad value jumps to the Catch and
        ' skips the remaining checks: with a valid q1 and an invalid q2, for example, q1 keeps the
        ' caller's colour while q2, q3 and q4 stay at their settings values.
        q1Color = tmpCoreSetting.PinGridMatrixColourQ1
        q2Color = tmpCoreSetting.PinGridMatrixColourQ2
        q3Color = tmpCoreSetting.PinGridMatrixColourQ3
        q4Color = tmpCoreSetting.PinGridMatrixColourQ4
        Try
            If context.Request.QueryString("q1") IsNot Nothing Then
                q1Color = Drawing.ColorTranslator.FromHtml(context.Request.QueryString("q1")).ToArgb
            End If
            If context.Request.QueryString("q2") IsNot Nothing Then
                q2Color = Drawing.ColorTranslator.FromHtml(context.Request.QueryString("q2")).ToArgb
            End If
            If context.Request.QueryString("q3") IsNot Nothing Then
                q3Color = Drawing.ColorTranslator.FromHtml(context.Request.QueryString("q3")).ToArgb
            End If
            If context.Request.QueryString("q4") IsNot Nothing Then
                q4Color = Drawing.ColorTranslator.FromHtml(context.Request.QueryString("q4")).ToArgb
            End If
        Catch
            'Do nothing, just default to GlobalSetting values.
        End Try
        ' No-user branch. Only this path falls back to LoadDefaultSettings when the settings did
        ' not load; the user branch instead logs a warning and writes nothing.
        If String.IsNullOrEmpty(externalUser) Then
            log.AddText($"accountName IsNullOrEmpty: True", True)
            log.AddText($"coreSettings.Loaded: {tmpCoreSetting.LoadedProtected}", True)
            If Not tmpCoreSetting.LoadedProtected Then tmpCoreSetting.LoadDefaultSettings()
            Try
                'Although the user may not exist or not be a PinGrid user, we continue with a default token.
                grph_Grid = New GridGraphics(GetMatrixTheme(tmpCoreSetting.PinGridMatrixTheme), DetermineGridResolution(resolution, tmpCoreSetting.PinGridMatrixBitmapSizeDPI), q1Color, q2Color, q3Color, q4Color)
                If userBgColorProvided Then
                    grph_Grid.BackgroundColour = userBgColor.ToArgb
                End If
                ' The integer overload receives only the minimum square count from the settings.
                ' It is given no user seed or time message, so this image does not depend on any
                ' account.
                bitmap_Out = grph_Grid.GenerateMatrix(tmpCoreSetting.PinGridMatrixMinNumberOfSquares)
                If bitmap_Out IsNot Nothing Then
                    log.AddText($"grph_Matrix IsNot Nothing.", True)
                    log.AddText($"gridFormat: {gridFormat.ToUpper}", True)
                    ' Format matching is case-insensitive through ToUpper. Only BMP, GIF, JPG and
                    ' TXT are named, so a value such as "jpeg" or "png" falls to the PNG default.
                    ' In this branch TXT writes a single space rather than any grid text.
                    Select Case gridFormat.ToUpper
                        Case "BMP"
                            context.Response.ContentType = "image/bmp"
                            bitmap_Out.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Bmp)
                        Case "GIF"
                            context.Response.ContentType = "image/gif"
                            bitmap_Out.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Gif)
                        Case "JPG"
                            context.Response.ContentType = "image/jpeg"
                            bitmap_Out.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
                        Case "TXT"
                            context.Response.ContentType = "text/plain" 'image/png is default
                            context.Response.Write(" ")
                            context.Response.Flush()
                        Case Else
                            log.AddText($"Using gridFormat: PNG", True)
                            context.Response.ContentType = "image/png"
                            bitmap_Out.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Png)
                    End Select
                End If
            Catch exInner As Exception
                ' The failure is reported in the body as plain text, after being recorded in both
                ' the Logfile and the event log.
                log.AddText($"Event log: Error Processing Default Grid.{vbNewLine}{exInner}{vbNewLine}ID: 4118", True)
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Processing Default Grid.{vbNewLine}{exInner.Message}", EventLogEntryType.Error, 4118)
                context.Response.Write($"WebResponse error generated. {exInner.Message}")
            Finally
                ' The Finally block disposes the bitmap whether saving succeeded or threw, which
                ' releases its GDI resources for each request.
                If bitmap_Out IsNot Nothing Then
                    bitmap_Out.Dispose()
                End If
            End Try
            ' This warning is logged after the default grid has already been written, so it
            ' accompanies a normal-looking response.
            log.AddText($"Event log: Unable to generate challenge as no accountName was specified. ID: 2537", True)
            System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, "Unable to generate challenge as no accountName was specified.", EventLogEntryType.Warning, 2537)
        Else
            ' The whole user path sits inside one Try. An exception from constructing or loading
            ' the user is logged and leaves the body empty. Errors raised while building the grid
            ' are handled by the inner Try instead, which writes an error text.
            log.AddText($"accountName IsNullOrEmpty: False", True)
            'Load the user object
            Try
                log.AddText($"Creating user.", True)
                tmpUser = New User(externalUser)
                log.AddText($"User created.", True)
                tmpUser.LoadProtected()
                log.AddText($"User loaded.", True)
                ' If the settings were not loaded, this branch neither loads defaults nor writes a
                ' body; it only logs a warning.
                If tmpCoreSetting IsNot Nothing AndAlso tmpCoreSetting.LoadedProtected Then
                    log.AddText($"coreSettings.Loaded: True", True)
                    Try
                        log.AddText($"User.Exists: {tmpUser.Exists}", True)
                        ' For provisioned users the challenge string is built from three inputs:
                        ' the user's square count, a message derived from the current time and the
                        ' last logins, and the user's seed. The same string drives the displayed
                        ' image and, for TXT, the text output.
                        If tmpUser.PinGridProvisioned Then
                            log.AddText($"User.PinGridProvisioned: True", True)
                            tmpCap = Engine.GenerateCap(tmpUser.PinGridMatrixNumberOfSquares, Engine.GetMessage(Now, tmpUser.PinGridLastLogins), tmpUser.UserSeed)
                            log.AddText($"strCAP: {tmpCap}", True)
                            grph_Grid = New GridGraphics(GetMatrixTheme(tmpCoreSetting.PinGridMatrixTheme), DetermineGridResolution(resolution, tmpCoreSetting.PinGridMatrixBitmapSizeDPI), q1Color, q2Color, q3Color, q4Color)
                            If userBgColorProvided Then
                                grph_Grid.BackgroundColour = userBgColor.ToArgb
                            End If
                            bitmap_Out = grph_Grid.GenerateMatrix(tmpCap)
                            log.AddText($"User.PinGridQueueType: {tmpUser.PinGridQueueType}", True)
                            log.AddText($"User.PinGridEnable2FA: {tmpUser.PinGridEnable2FA}", True)
                            ' A push happens only when the queue type is RealTime and 2FA is
                            ' enabled. Delivery None, and any delivery value not listed, sends
                            ' nothing. The displayed grid is produced either way.
                            If tmpUser.PinGridQueueType = QueueOptions.RealTime And tmpUser.PinGridEnable2FA Then 'Queue For Realtime Delivery
                                log.AddText($"User.PinGridDelivery: {tmpUser.PinGridDelivery}", True)
                                Select Case tmpUser.PinGridDelivery
                                    Case DeliveryMethods.None
                                    Case DeliveryMethods.Email
                                        message = Engine.GetMessage(Now, tmpUser.PinGridLastLogins)
                                        log.AddText($"message: {message}", True)
                                        ' The delivery grid uses the email delivery seed in place
                                        ' of the user seed, so the pushed grid is generated
                                        ' independently of the displayed one. The HTML setting
                                        ' chooses between an HTML matrix built with a size
                                        ' argument of 35 and a text matrix.
                                        Dim deliveryCap As String = Engine.GenerateCAP(tmpUser.PinGridMatrixNumberOfSquares, message, tmpUser.GetDeliverySeed(DeliveryMethods.Email))
                                        log.AddText($"deliveryCap generated.", True)
                                        Dim matrix As String
                                        log.AddText($"coreSettings.PinGridMatrixHTMLEmail: {tmpCoreSetting.PinGridMatrixHTMLEmail}", True)
                                        If tmpCoreSetting.PinGridMatrixHTMLEmail Then
                                            matrix = GridGraphics.GetHTMLMatrix(deliveryCap, 35)
                                        Else
                                            matrix = GridGraphics.GenerateTextBasedMatrix(deliveryCap)
                                        End If
                                        log.AddText($"textMatrix generated.", True)
                                        log.AddHeader2("SendRealTimeToken")
                                        ' The delivery call receives the time message with "-0"
                                        ' appended; a message "M" becomes "M-0". It also receives
                                        ' the matrix text built just above.
                                        SendRealTimeToken(tmpUser, tmpCoreSetting, ApplicationProviderLibraries.PinGrid, tmpUser.PinGridDelivery, $"{message}-0", matrix, log)
                                        log.AddText($"SendRealTimeToken completed.", True)
                                        log.AddLineBlank()
                                    Case DeliveryMethods.SMS
                                        message = Engine.GetMessage(Now, tmpUser.PinGridLastLogins)
                                        log.AddText($"message: {message}", True)
                                        ' SMS uses the SMS delivery seed and always sends the
                                        ' text-based matrix; the HTML email setting has no effect
                                        ' here.
                                        Dim deliveryCap As String = Engine.GenerateCAP(tmpUser.PinGridMatrixNumberOfSquares, message, tmpUser.GetDeliverySeed(DeliveryMethods.SMS))
                                        log.AddText($"deliveryCap generated.", True)
                                        Dim matrix As String = GridGraphics.GenerateTextBasedMatrix(deliveryCap)
                                        log.AddText($"textMatrix generated.", True)
                                        log.AddHeader2("SendRealTimeToken")
                                        SendRealTimeToken(tmpUser, tmpCoreSetting, ApplicationProviderLibraries.PinGrid, tmpUser.PinGridDelivery, $"{message}-0", matrix, log)
                                        log.AddText($"SendRealTimeToken completed.", True)
                                        log.AddLineBlank()
                                    Case Else
                                End Select
                            End If
                        Else
                            ' An unknown or unprovisioned account still receives a grid. It is
                            ' built from the settings' minimum square count and seeded with the
                            ' UTF-8 bytes of the account name, so the same name and time message
                            ' always give the same grid.
                            log.AddText($"User.PinGridProvisioned: False", True)
                            Dim UTF8 As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
                            tmpCap = Engine.GenerateCAP(tmpCoreSetting.PinGridMatrixMinNumberOfSquares, Engine.GetMessage(Now, tmpUser.PinGridLastLogins), UTF8.GetBytes(externalUser))
                            log.AddText($"strCAP: {tmpCap}", True)
                            grph_Grid = New GridGraphics(GetMatrixTheme(tmpCoreSetting.PinGridMatrixTheme), DetermineGridResolution(resolution, tmpCoreSetting.PinGridMatrixBitmapSizeDPI), q1Color, q2Color, q3Color, q4Color)
                            If userBgColorProvided Then
                                grph_Grid.BackgroundColour = userBgColor.ToArgb
                            End If
                            bitmap_Out = grph_Grid.GenerateMatrix(tmpCap)
                        End If
                        ' This is the same format switch as in the no-user branch, except that TXT
                        ' writes the generated challenge string instead of a space.
                        If bitmap_Out IsNot Nothing Then
                            log.AddText($"grph_Matrix IsNot Nothing.", True)
                            log.AddText($"gridFormat: {gridFormat.ToUpper}", True)
                            Select Case gridFormat.ToUpper
                                Case "BMP"
                                    context.Response.ContentType = "image/bmp"
                                    bitmap_Out.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Bmp)
                                Case "GIF"
                                    context.Response.ContentType = "image/gif"
                                    bitmap_Out.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Gif)
                                Case "JPG"
                                    context.Response.ContentType = "image/jpeg"
                                    bitmap_Out.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
                                Case "TXT"
                                    context.Response.ContentType = "text/plain"
                                    context.Response.Write(tmpCap)
                                    context.Response.Flush()
                                Case Else
                                    log.AddText($"Using gridFormat: PNG", True)
                                    context.Response.ContentType = "image/png"
                                    bitmap_Out.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Png)
                            End Select
                        End If
                    Catch exInner As Exception
                        ' On failure the exception message is written into the body, whatever
                        ' content type had already been set.
                        log.AddText($"Event log: Error Processing Grid.{vbNewLine}{exInner}{vbNewLine}ID: 4117", True)
                        System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Processing Grid{vbNewLine}{exInner.Message}", EventLogEntryType.Error, 4117)
                        log.AddText($"Writing error response.", True)
                        context.Response.Write($"GetPinGridToken error generated. {exInner.Message}")
                        log.AddText($"Response written.", True)
                    Finally
                        If bitmap_Out IsNot Nothing Then
                            bitmap_Out.Dispose()
                        End If
                    End Try
                Else
                    log.AddText($"coreSettings.Loaded: False", True)
                    log.AddText($"Event log: Error Processing Grid. Settings were not loaded. ID: 2539", True)
                    System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, "Error Processing Grid. Settings were not loaded. Response was closed.", EventLogEntryType.Warning, 2539)
                End If
            Catch exInner As Exception
                log.AddText($"Event log: Error Loading User.{vbNewLine}{exInner}{vbNewLine}ID: 4115", True)
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Loading User{vbNewLine}{exInner.Message}", EventLogEntryType.Error, 4115)
            End Try
        End If
        log.AddText($"Request complete.", True)
        log.AddLineBlank()
    End Sub
    ''' <summary>
    ''' Serves the phrase challenge as plain text. An empty account name yields a single space. A
    ''' failed user load yields an empty body and ends the handler early. With loaded settings, a
    ''' provisioned user may have a challenge pushed, and then always receives an on-screen
    ''' challenge seeded with the user seed, or a substitute built from the account name when no
    ''' valid one results. An unprovisioned user receives an empty body.
    ''' </summary>
    Public Shared Sub GetPinPhraseToken(ByVal context As HttpContext, ByVal log As Logfile)
        Dim tmpUser As User = Nothing
        Dim tmpCoreSetting As GlobalSettings = Nothing
        Dim returnMessage As String
        Dim message As String
        log.AddHeader1("GetPinPhraseToken")
        'Context Response Setup
        context.Response.ContentType = "text/plain"
        context.Response.AddHeader("Pragma", "no-cache")
        context.Response.Clear()
        log.AddText($"Cleared context response.", True)
        'Retrieve the username to process.
        Dim externalUser As String
        externalUser = context.Request.QueryString("accountName")
        If externalUser Is Nothing Then
            log.AddText($"accountName not found, reverting to Username", True)
            externalUser = context.Request.QueryString("Username")
            If externalUser Is Nothing Then
                log.AddText($"Username not found, proceeding with no user", True)
            Else
                log.AddText($"accountName: {externalUser}", True)
            End If
        Else
            log.AddText($"accountName: {externalUser}", True)
        End If
        ' No settings or user lookup happens on this path; the caller simply receives a single
        ' space.
        If String.IsNullOrEmpty(externalUser) Then
            log.AddText($"Writing out a space.", True)
            context.Response.Write(" ")
            context.Response.Flush()
            log.AddText($"Event log: Unable to generate challenge as no username was specified. ID: 2537", True)
            System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to generate challenge as no username was specified.", EventLogEntryType.Warning, 2537)
        Else
            'Load the Core Settings.
            Try
                log.AddText($"Creating coreSettings.", True)
                tmpCoreSetting = Singleton.Instance.GetGlobalSettings
                log.AddText($"coreSettings created.", True)
            Catch excSet As Exception
                log.AddText($"Event log: Error Loading GlobalSettings.{vbNewLine}{excSet}{vbNewLine}ID: 4123", True)
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Loading GlobalSettings.{vbNewLine}{excSet.Message}", EventLogEntryType.Error, 4123)
            End Try
            Try
                'Load the User
                log.AddText($"Creating User.", True)
                tmpUser = New User(externalUser)
                log.AddText($"User created.", True)
                tmpUser.LoadProtected()
                log.AddText($"User loaded.", True)
            Catch excUSR As Exception
                log.AddText($"Event log: Error Loading User.{vbNewLine}{excUSR}{vbNewLine}ID: 4122", True)
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Loading User{vbNewLine}{excUSR.Message}", EventLogEntryType.Error, 4122)
                ' An empty body is written and the handler exits, which also skips the closing
                ' "Request complete" log entries.
                context.Response.Write("")
                context.Response.Flush()
                Exit Sub
            End Try
            If tmpCoreSetting IsNot Nothing AndAlso tmpCoreSetting.LoadedProtected Then
                log.AddText($"coreSettings.Loaded: True", True)
                Try
                    log.AddText($"User.Exists: {tmpUser.Exists}", True)
                    If tmpUser.PinPhraseProvisioned Then
                        log.AddText($"User.PinPhraseProvisioned: True", True)
                        log.AddText($"User.PinPhraseQueueType: {tmpUser.PinPhraseQueueType}", True)
                        log.AddText($"User.PinPhraseEnable2FA: {tmpUser.PinPhraseEnable2FA}", True)
                        log.AddText($"User.PinPhraseCodeLength: {tmpUser.PinPhraseCodeLength}", True)
                        ' The push is gated by RealTime and PinPhraseEnable2FA, as for the grid.
                        ' None and unlisted delivery methods send nothing.
                        If tmpUser.PinPhraseQueueType = QueueOptions.RealTime And tmpUser.PinPhraseEnable2FA Then
                            log.AddText($"User.PinPhraseDelivery: {tmpUser.PinPhraseDelivery}", True)
                            Select Case tmpUser.PinPhraseDelivery
                                Case DeliveryMethods.None
                                Case DeliveryMethods.Email
                                    message = Fenrirex.PinPhrase.Engine.GetMessage(Now, tmpUser.PinPhraseLastLogins)
                                    log.AddText($"message: {message}", True)
                                    ' The challenge is generated from six inputs: the user's code
                                    ' length, the time message, the email delivery seed, the
                                    ' settings questions, the user's answers and the
                                    ' multiple-questions flag. Formatting then prepends the
                                    ' settings prefix, a newline and the standard prefix. With a
                                    ' settings prefix "P", the text becomes "P", then a newline,
                                    ' then the standard prefix followed directly by the challenge.
                                    returnMessage = Fenrirex.PinPhrase.Engine.GenerateChallengeMessage(tmpUser.PinPhraseCodeLength, message, tmpUser.GetDeliverySeed(DeliveryMethods.Email), tmpCoreSetting.PinPhraseQuestions, tmpUser.PinPhraseAnswers, tmpCoreSetting.PinPhraseUseMultipleQuestionsPerLogin)
                                    log.AddText($"returnMessage generated.", True)
                                    log.AddText($"Email Delivery: Calling FormatPinPhraseChallengeMessage", True)
                                    returnMessage = Fenrirex.PinPhrase.Engine.FormatPinPhraseChallengeMessage(tmpUser.PinPhraseCodeLength, $"{tmpCoreSetting.PinPhraseMessagePrefix}{vbNewLine}{StandardPinPhraseMessagePrefix}{returnMessage}")
                                    log.AddText($"returnMessage formatted.", True)
                                    log.AddHeader2("SendRealTimeToken")
                                    SendRealTimeToken(tmpUser, tmpCoreSetting, ApplicationProviderLibraries.PinPhrase, tmpUser.PinPhraseDelivery, $"{message}-0", returnMessage, log)
                                    log.AddText($"SendRealTimeToken completed.", True)
                                    log.AddLineBlank()
                                Case DeliveryMethods.SMS
                                    message = Fenrirex.PinPhrase.Engine.GetMessage(Now, tmpUser.PinPhraseLastLogins)
                                    log.AddText($"message: {message}", True)
                                    ' The SMS challenge matches the email one except for the SMS
                                    ' delivery seed. Both therefore carry the settings prefix as
                                    ' their first line.
                                    returnMessage = Fenrirex.PinPhrase.Engine.GenerateChallengeMessage(tmpUser.PinPhraseCodeLength, message, tmpUser.GetDeliverySeed(DeliveryMethods.SMS), tmpCoreSetting.PinPhraseQuestions, tmpUser.PinPhraseAnswers, tmpCoreSetting.PinPhraseUseMultipleQuestionsPerLogin)
                                    log.AddText($"returnMessage generated.", True)
                                    log.AddText($"SMS Delivery: Calling FormatPinPhraseChallengeMessage", True)
                                    returnMessage = Fenrirex.PinPhrase.Engine.FormatPinPhraseChallengeMessage(tmpUser.PinPhraseCodeLength, $"{tmpCoreSetting.PinPhraseMessagePrefix}{vbNewLine}{StandardPinPhraseMessagePrefix}{returnMessage}")
                                    log.AddText($"returnMessage formatted.", True)
                                    log.AddHeader2("SendRealTimeToken")
                                    SendRealTimeToken(tmpUser, tmpCoreSetting, ApplicationProviderLibraries.PinPhrase, tmpUser.PinPhraseDelivery, $"{message}-0", returnMessage, log)
                                    log.AddText($"SendRealTimeToken completed.", True)
                                    log.AddLineBlank()
                                Case Else
                            End Select
                        End If
                        log.AddText($"User.PinPhraseAnswers.Length: {tmpUser.PinPhraseAnswers.Length}", True)
                        ' The on-screen challenge always uses the user seed and is produced even
                        ' after a push. It therefore does not repeat the text that was delivered.
                        returnMessage = Fenrirex.PinPhrase.Engine.GenerateChallengeMessage(tmpUser.PinPhraseCodeLength, Fenrirex.PinPhrase.Engine.GetMessage(Now, tmpUser.PinPhraseLastLogins), tmpUser.UserSeed, tmpCoreSetting.PinPhraseQuestions, tmpUser.PinPhraseAnswers, tmpCoreSetting.PinPhraseUseMultipleQuestionsPerLogin)
                        ' An empty result means no usable challenge could be built from the user's
                        ' answers, so a substitute is produced. The substitute has the same shape
                        ' and is seeded by the account name.
                        If String.IsNullOrEmpty(returnMessage) Then
                            'The user does not have valid answers for the posed questions so produce a dummy question.
                            log.AddText($"The user does not have valid answers for the posed questions so produce a dummy question.", True)
                            ' Both counters start at zero, and the loop computes CInt(name length
                            ' / 3 + count) until the result reaches 3. For a name of length 6 it
                            ' yields 2 and then 3. For length 12 it yields 4 immediately. For
                            ' length 1 it climbs 0, 1, 2, 3. The result is therefore 3 or
                            ' round(length / 3), whichever is larger.
                            Dim intCount As Integer
                            Dim intCorrectAnswers As Integer
                            While intCorrectAnswers < 3
                                intCorrectAnswers = CInt(externalUser.Length / 3 + intCount)
                                intCount += 1
                            End While
                            ' The counter is reused as the index into the substitute answers, so
                            ' it must be reset to zero first.
                            intCount = 0
                            ' There is one substitute answer per configured question. Each keeps
                            ' the text before the first "<->" and appends a fixed answer, so
                            ' "A<->B" becomes "A<->1234567890Abcd". With zero questions the array
                            ' is empty.
                            Dim answers(tmpCoreSetting.PinPhraseQuestions.Length - 1) As String
                            For Each question As String In tmpCoreSetting.PinPhraseQuestions
                                answers(intCount) = Split(question, "<->")(0) & "<->1234567890Abcd"
                                intCount += 1
                            Next
                            ' The substitute uses the computed length from the loop above, the
                            ' account name string as its seed and the substitute answers. It keeps
                            ' the same time message and multiple-questions flag as the real
                            ' challenge.
                            returnMessage = Fenrirex.PinPhrase.Engine.GenerateChallengeMessage(intCorrectAnswers, Fenrirex.PinPhrase.Engine.GetMessage(Now, tmpUser.PinPhraseLastLogins), externalUser, tmpCoreSetting.PinPhraseQuestions, answers, tmpCoreSetting.PinPhraseUseMultipleQuestionsPerLogin)
                        End If
                        log.AddText($"returnMessage: {returnMessage}", True)
                        log.AddText($"Deviceless Delivery: Calling FormatPinPhraseChallengeMessage", True)
                        ' The on-screen text carries only the standard prefix and a trailing full
                        ' stop, without the settings prefix used for pushes. It is formatted with
                        ' the user's code length even when the substitute was used.
                        returnMessage = Fenrirex.PinPhrase.Engine.FormatPinPhraseChallengeMessage(tmpUser.PinPhraseCodeLength, $"{StandardPinPhraseMessagePrefix}{returnMessage}.")
                        log.AddText($"returnMessage: {returnMessage}", True)
                        log.AddText($"Writing response.", True)
                        context.Response.Write(returnMessage)
                        log.AddText($"Flushing response.", True)
                        context.Response.Flush()
                        log.AddText($"Response flushed.", True)
                    Else
                        ' An unprovisioned or unknown user receives an empty body.
                        log.AddText($"User.PinPhraseProvisioned: False", True)
                        log.AddText($"User doesnt exist or is not a PINphrase user so return blank response.", True)
                        returnMessage = "" 'Return a blank response.
                        log.AddText($"Writing response.", True)
                        context.Response.Write(returnMessage)
                        log.AddText($"Flushing response.", True)
                        context.Response.Flush()
                        log.AddText($"Response flushed.", True)
                    End If
                Catch exInner As Exception
                    log.AddText($"Event log: Error Processing Phrase.{vbNewLine}{exInner}{vbNewLine}ID: 4124", True)
                    System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Processing Phrase.{vbNewLine}{exInner.Message}", EventLogEntryType.Error, 4124)
                    log.AddText($"Writing error response.", True)
                    ' The exception message is written as the body, after being logged to the
                    ' Logfile and the event log.
                    context.Response.Write($"GetPINPhraseToken error generated. {exInner.Message}")
                End Try
            Else
                ' If settings are missing or not loaded, the handler only logs a warning and
                ' leaves the response body empty.
                log.AddText($"coreSettings.Loaded: False", True)
                log.AddText($"Event log: Error Processing Phrase. Settings were not loaded. ID: 2539", True)
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Processing Phrase. Settings were not loaded.", EventLogEntryType.Warning, 2539)
            End If
        End If
        log.AddText($"Request complete.", True)
        log.AddLineBlank()
    End Sub
    ''' <summary>
    ''' Handles a passcode request. The one-time code is never written to the response; it reaches
    ''' the user only through SendRealTimeToken, when the queue type is RealTime and the delivery
    ''' method is Email or SMS. The caller receives DefaultResponse in most outcomes, a space when
    ''' no account name is given, an error text on a processing failure, or nothing when settings
    ''' did not load.
    ''' </summary>
    Public Shared Sub GetPinPassToken(ByVal context As HttpContext, ByVal log As Logfile)
        Dim tmpUser As User = Nothing
        Dim tmpCoreSetting As GlobalSettings = Nothing
        Dim returnMessage As String
        Dim message As String
        log.AddHeader1("GetPinPassToken")
        ' The event source is created in the Application log before any other work, so it exists
        ' for later entries under that source name.
        If EventLog.SourceExists(EventLogs.FenrirexWebServiceAPI) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexWebServiceAPI, "Application")
            log.AddText($"Created Fenrirex Web Service API event source.", True)
        End If
        'Context Response Setup
        context.Response.ContentType = "text/plain"
        context.Response.AddHeader("Pragma", "no-cache")
        context.Response.Clear()
        log.AddText($"Cleared context response.", True)
        'Retrieve the username to process.
        Dim externalUser As String
        externalUser = context.Request.QueryString("accountName")
        If externalUser Is Nothing Then
            log.AddText($"accountName not found, reverting to Username", True)
            externalUser = context.Request.QueryString("Username")
            If externalUser Is Nothing Then
                log.AddText($"Username not found, proceeding with no user", True)
            Else
                log.AddText($"accountName: {externalUser}", True)
            End If
        Else
            log.AddText($"accountName: {externalUser}", True)
        End If
        ' With no account name, the caller receives a single space, and the settings and user are
        ' never loaded.
        If String.IsNullOrEmpty(externalUser) Then
            log.AddText($"Writing out a space.", True)
            context.Response.Write(" ")
            context.Response.Flush()
            log.AddText($"Event log: Unable to generate challenge as no accountName was specified. ID: 2537", True)
            System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to generate challenge as no accountName was specified.", EventLogEntryType.Warning, 2537)
        Else
            'Load the Core Settings.
            Try
                log.AddText($"Creating coreSettings.", True)
                tmpCoreSetting = Singleton.Instance.GetGlobalSettings
                log.AddText($"coreSettings created.", True)
            Catch excSet As Exception
                log.AddText($"Event log: Error Loading GlobalSettings.{vbNewLine}{excSet}{vbNewLine}ID: 4120", True)
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Loading GlobalSettings{vbNewLine}{excSet.Message}", EventLogEntryType.Error, 4120)
            End Try
            'Load the User
            Try
                log.AddText($"Creating User.", True)
                tmpUser = New User(externalUser)
                log.AddText($"User created.", True)
                tmpUser.LoadProtected()
                log.AddText($"User loaded.", True)
            Catch excUSR As Exception
                log.AddText($"Event log: Error Loading User.{vbNewLine}{excUSR}{vbNewLine}ID: 4119", True)
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Loading User{vbNewLine}{excUSR.Message}", EventLogEntryType.Error, 4119)
                ' A failed user load still answers with DefaultResponse, so the caller sees the
                ' same text as in a normal outcome.
                context.Response.Write(DefaultResponse)
                context.Response.Flush()
                Exit Sub
            End Try
            If tmpCoreSetting IsNot Nothing AndAlso tmpCoreSetting.LoadedProtected Then
                log.AddText($"coreSettings.Loaded: True", True)
                Try
                    log.AddText($"User.Exists: {tmpUser.Exists}", True)
                    If tmpUser.PinPassProvisioned Then
                        log.AddText($"User.PinPassProvisioned: True", True)
                        log.AddText($"User.PinPassQueueType: {tmpUser.PinPassQueueType}", True)
                        ' Only RealTime queues push anything. Unlike the grid and phrase handlers,
                        ' no 2FA flag is checked here.
                        Select Case tmpUser.PinPassQueueType
                            Case QueueOptions.RealTime
                                log.AddText($"User.PinPassQueueType: {tmpUser.PinPassQueueType}", True)
                                Dim pinPassMsg As String = String.Empty
                                Select Case tmpUser.PinPassDelivery
                                    Case DeliveryMethods.None
                                    Case DeliveryMethods.Email
                                        ' The message comes from the engine's default time step
                                        ' and the last logins. The TOTP token is derived from the
                                        ' email delivery seed, that message and the user's OTP
                                        ' length, with the final argument passed as False.
                                        message = Fenrirex.PinPass.Engine.GetMessage(Fenrirex.PinPass.Engine.DefaultTimeStep, tmpUser.PinPassLastLogins)
                                        log.AddText($"message: {message}", True)
                                        returnMessage = Fenrirex.PinPass.Engine.GetTOTPToken(tmpUser.GetDeliverySeed(DeliveryMethods.Email), message, tmpUser.PinPassOTPLength, False)
                                        log.AddText($"returnMessage generated.", True)
                                        ' The settings prefix, a newline and the standard prefix,
                                        ' which itself ends in a newline, come before the code.
                                        ' With prefix "P" and code "123456" the message is three
                                        ' lines: "P", the standard prefix, then "123456".
                                        returnMessage = $"{tmpCoreSetting.PinPassMessagePrefix}{vbNewLine}{StandardPinPassMessagePrefix}{returnMessage}"
                                        log.AddText($"returnMessage formatted.", True)
                                        log.AddHeader2("SendRealTimeToken")
                                        SendRealTimeToken(tmpUser, tmpCoreSetting, ApplicationProviderLibraries.PinPass, tmpUser.PinPassDelivery, $"{message}-0", returnMessage, log)
                                        log.AddText(pinPassMsg, True)
                                        log.AddText($"SendRealTimeToken completed.", True)
                                        log.AddLineBlank()
                                    Case DeliveryMethods.SMS
                                        message = Fenrirex.PinPass.Engine.GetMessage(Fenrirex.PinPass.Engine.DefaultTimeStep, tmpUser.PinPassLastLogins)
                                        log.AddText($"message: {message}", True)
                                        ' SMS differs from email only in using the SMS delivery
                                        ' seed.
                                        returnMessage = Fenrirex.PinPass.Engine.GetTOTPToken(tmpUser.GetDeliverySeed(DeliveryMethods.SMS), message, tmpUser.PinPassOTPLength, False)
                                        log.AddText($"returnMessage generated.", True)
                                        returnMessage = $"{tmpCoreSetting.PinPassMessagePrefix}{vbNewLine}{StandardPinPassMessagePrefix}{returnMessage}"
                                        log.AddText($"returnMessage formatted.", True)
                                        log.AddHeader2("SendRealTimeToken")
                                        SendRealTimeToken(tmpUser, tmpCoreSetting, ApplicationProviderLibraries.PinPass, tmpUser.PinPassDelivery, $"{message}-0", returnMessage, log)
                                        log.AddText(pinPassMsg, True)
                                        log.AddText($"SendRealTimeToken completed.", True)
                                        log.AddLineBlank()
                                    Case Else
                                End Select
                            Case Else
                                'Do nothing.
                        End Select
                    Else
                        log.AddText($"User.PinPassProvisioned: False", True)
                    End If
                    ' The same notice is written whether the user is provisioned or not, and
                    ' whether or not a push happened.
                    log.AddText($"Writing response: {DefaultResponse}", True)
                    context.Response.Write(DefaultResponse)
                    log.AddText($"Flushing response.", True)
                    context.Response.Flush()
                    log.AddText($"Response flushed.", True)
                Catch exInner As Exception
                    log.AddText($"Event log: Error Processing Passcode.{vbNewLine}{exInner}{vbNewLine}ID: 4121", True)
                    System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, $"Error Processing Passcode.{vbNewLine}{exInner.Message}", EventLogEntryType.Error, 4121)
                    log.AddText($"Writing error response.", True)
                    ' On failure the exception message replaces the notice and is flushed
                    ' immediately.
                    context.Response.Write($"GetPINPassToken error generated. {exInner.Message}")
                    log.AddText($"Flushing response.", True)
                    context.Response.Flush()
                    log.AddText($"Response flushed.", True)
                End Try
            Else
                ' If settings did not load, only a warning is logged and no body is written.
                log.AddText($"coreSettings.Loaded: False", True)
                log.AddText($"Event log: Error Processing token. Settings were not loaded. ID: 2539", True)
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexCore, "Error Processing Passcode. Settings were not loaded. Response was closed.", EventLogEntryType.Warning, 2539)
            End If
        End If
        log.AddText($"Request complete.", True)
        log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' The conversion works by underlying integer value. Both theme enums must therefore keep
    ''' matching numeric values for each theme.
    ''' </summary>
    Private Shared Function GetMatrixTheme(theme As MatrixThemes) As GridGraphics.MatrixThemes
        Return CType(theme, PinGrid.GridGraphics.MatrixThemes)
    End Function
    ''' <summary>
    ''' The global value is first clamped to the range 50 to 2500. A numeric request value in that
    ''' range is used as is. A value below 50 falls back to the clamped global value, and a value
    ''' above 2500 becomes 2500. With global 30: an empty or "abc" value gives 50, "10" gives 50,
    ''' "300" gives 300, and "3000" gives 2500. A value such as "12.7" passes IsNumeric, and CInt
    ''' rounds it to 13.
    ''' </summary>
    Private Shared Function DetermineGridResolution(resolution As String, globalRes As Integer) As Integer
        If globalRes < 50 Then globalRes = 50
        If globalRes > 2500 Then globalRes = 2500
        If String.IsNullOrEmpty(resolution) Then
            Return globalRes
        Else
            If Not IsNumeric(resolution) Then
                Return globalRes
            Else
                Dim intResolution As Integer = CInt(resolution)
                Select Case intResolution
                    Case Is < 50
                        Return globalRes
                    Case Is > 2500
                        Return 2500
                    Case Else
                        Return intResolution
                End Select
            End If
        End If
    End Function
End Class
