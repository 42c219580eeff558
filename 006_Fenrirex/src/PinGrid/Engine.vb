Imports System.Text
Imports System.Security.Cryptography
Imports System.Collections.ObjectModel

Namespace PinGrid
''' <summary>
''' The main engine that performs server side calculations
''' </summary>
'''
Public Class Engine
	Inherits AbstractEngine
#Region "Generate CAP"

	''' <summary>
	''' Generates a verification code and verifies the row pattern corresponding
	''' to a calculated time period.  A time offset is used to either go backwards or
	''' forwards the time period.
	''' </summary>
	''' <param name="row">The row of the matrix to generate</param>
	''' <param name="matrixSize">The size of the matrix used</param>
	''' <param name="timeOffSet">The time offset in minutes</param>
	''' <param name="tokentype">The token type</param>
	''' <param name="deviceID">The identifier used to generate the device seed</param>
	''' <param name="remoteSeed">The remote seed to use in the device seed generation</param>
	''' <param name="log">The log file</param>
	''' <returns>The row values of the generated grid pattern</returns>
	Public Shared Function GenerateVerificationCode(ByVal row As Integer, ByVal matrixSize As Integer,
   ByVal timeOffSet As Integer, ByVal tokentype As DeviceTypes, ByVal deviceID As String, ByVal remoteSeed As String, ByVal log As Logfile) As String
		log.AddHeader1("GenerateVerificationCode")
		Dim deviceSeed As Byte()
		Select Case tokentype
			Case DeviceTypes.Android
				deviceSeed = GetDeviceSeed("177196e6-4488-44ae-ae78-39f6eb54a1c23a3f86da-5959-44f9-9a3c-a3a987d3e68b", deviceID, remoteSeed)
			Case DeviceTypes.AppleiOS
				deviceSeed = GetDeviceSeed("e3061f0b-7a7d-49cf-857d-641d3f58069610aeb739-5ada-442d-80a5-0f556e53c738", deviceID, remoteSeed)
			Case DeviceTypes.AppleMacOS
				deviceSeed = GetDeviceSeed("f3f55214-b7d2-45b5-a893-3b61c8e157f6ddbedafd-26ea-4465-8188-79835872ae99", deviceID, remoteSeed)
			Case DeviceTypes.BlackBerry
				deviceSeed = GetDeviceSeed("d528869c-71c7-454d-9632-4af2aae808621fec5eae-42a9-4f50-b0a6-e65960a4afa3", deviceID, remoteSeed)
			Case DeviceTypes.WindowsDesktop
				deviceSeed = GetDeviceSeed("dab35163-9f4d-4928-b37f-42b51a4fe92f456df29d-8013-4406-ae9e-e2adc62bf7e5", deviceID, remoteSeed)
			Case DeviceTypes.WindowsPhone
				deviceSeed = GetDeviceSeed("656b60f1-a44c-41a3-a55a-f1956ae34305069224f1-157c-4c33-accc-5d263d60a2e9", deviceID, remoteSeed)
			Case DeviceTypes.WindowsStore
				deviceSeed = GetDeviceSeed("85ED3E52-34B6-46F4-8C23-35BBFBFE50096FA5C327-8C3C-4472-888C-650F469E5212", deviceID, remoteSeed)
			Case Else
				deviceSeed = Nothing
				Throw New ApplicationException("An invalid Token type was specified.")
		End Select

		Return GenerateVerificationCode(row, matrixSize, timeOffSet, deviceSeed, log)

	End Function

	''' <summary>
	''' Generates a verification code and verifies the row pattern corresponding
	''' to a calculated time period.  A time offset is used to either go backwards or
	''' forwards the time period.
	''' </summary>
	''' <param name="row">The row of the matrix to generate</param>
	''' <param name="matrixSize">The size of the matrix used</param>
	''' <param name="timeOffSet">The time offset in minutes</param>
	''' <param name="deviceSeed">The seed used to generate the verification code</param>
	''' <param name="log">The log file</param>
	''' <returns>The row values of the generated grid pattern</returns>
	Public Shared Function GenerateVerificationCode(ByVal row As Integer, ByVal matrixSize As Integer, ByVal timeOffSet As Integer, ByVal deviceSeed As Byte(), ByVal log As Logfile) As String
		log.AddHeader1("GenerateVerificationCode")

		log.AddText("Received values : row                  = " & row.ToString(), True, "GenerateVerificationCode")
		log.AddText("                : matrixSize           = " & matrixSize, True, "GenerateVerificationCode")
		log.AddText("                : timeOffSet           = " & timeOffSet, True, "GenerateVerificationCode")
		log.AddText("                : deviceSeed           = " & deviceSeed.ToString(), True, "GenerateVerificationCode")

		Dim strMessage As String = GetMessage(DateAdd(DateInterval.Minute, timeOffSet, System.DateTime.UtcNow), Nothing, log)

		Dim generatedCAP As String = GenerateCAP(matrixSize, strMessage, deviceSeed, log)
		Dim verificationCode As String

		Try
			verificationCode = String.Format("{0},{1}", row, generatedCAP.Substring((row - 1) * matrixSize, matrixSize))
		Catch ex As Exception
			log.AddText(String.Format("An unexpected issue was encountered returning Verification Row. {0}", ex), True, "GenerateVerificationCode")
			verificationCode = row.ToString + ","
		End Try

		Return verificationCode

	End Function

	''' <summary>
	''' Creates a CAP (Challenge Authentication Pattern) from the given parameters
	''' </summary>
	''' <param name="matrixSize">The size of the size of the matrix used</param>
	''' <param name="message">The message to use in the formation of the CAP</param>
	''' <param name="seed">The 256Bit byte array seed used in the formation of the CAP</param>
	''' <param name="log">the log file to write to</param>
	''' <returns>an encoded string containing the CAP</returns>
	'''<remarks>
	'''</remarks>
	Public Shared Function GenerateCAP(ByVal matrixSize As Integer, ByVal message As String, ByVal seed As Byte()) As String
		Return GenerateCAP(matrixSize, message, seed, New Logfile)
	End Function

	Public Shared Function GenerateCAP(ByVal matrixSize As Integer, ByVal message As String, ByVal seed As String) As String
		Return GenerateCAP(matrixSize, message, seed, New Logfile)
	End Function

	Public Shared Function GenerateCAP(ByVal matrixSize As Integer, ByVal message As String, ByVal seed As Byte(), ByVal log As Logfile) As String

		log.AddHeader1("GenerateCAP")

		log.AddText("Received values : matrixSize           = " & matrixSize.ToString(), True, "GenerateCAP")
		log.AddText("                : message              = " & message, True, "GenerateCAP")
		log.AddText("                : matrixSize           = " & matrixSize.ToString(), True, "GenerateCAP")

		Dim codeString As String = GenerateCodeString(message, seed)
		log.AddText(String.Format("Code String: {0}", codeString), True, "GenerateCAP")
		Dim CAP As String = ParseCodeString(matrixSize, codeString)
		log.AddText(String.Format("Returning {0}", CAP), True, "GenerateCAP")
		Return CAP

	End Function

	''' <summary>
	''' Creates a CAP (Challenge Authentication Pattern) from the given parameters
	''' </summary>
	''' <param name="matrixSize">The size of the size of the matrix used</param>
	''' <param name="message">The message to use in the formation of the CAP</param>
	''' <param name="Seed">The seed used in the formation of the CAP</param>
	''' <param name="log">the log file to write to</param>
	''' <returns>an encoded string containing the CAP</returns>
	'''<remarks>
	'''</remarks>
	Public Shared Function GenerateCAP(ByVal matrixSize As Integer, ByVal message As String,
  ByVal Seed As String, ByVal log As Logfile) As String

		Return GenerateCAP(matrixSize, message, SeedStringToByteArray(Seed, log), log)

	End Function

#End Region

#Region "OTP validation functions - Pattern"

	''' <summary>
	''' Gets the device seed given the hardware information
	''' </summary>
	''' <param name="deviceTypeSeed">The security seed for the device type</param>
	''' <param name="hardwareInfo">The hardware information used to generate the hardware seed</param>
	'''<remarks>
	'''</remarks>
	Public Shared Function GetDeviceSeed(ByVal deviceTypeSeed As String, ByVal hardwareInfo As String) As Byte()

		Return GetDeviceSeed(deviceTypeSeed, hardwareInfo, "")

	End Function

	Public Shared Function GetDeviceSeed(ByVal deviceTypeSeed As String, ByVal hardwareInfo As String, ByVal remoteSeed As String) As Byte()

		Dim asciiCoding As New System.Text.UTF8Encoding()
		Dim typeSeed1 As New Guid(deviceTypeSeed.Substring(0, 36))
		Dim typeSeed2 As New Guid(deviceTypeSeed.Substring(36, 36))

		Dim listTokenSeed As New List(Of Byte)
		Dim listDeviceSeed As List(Of Byte)
		listTokenSeed.AddRange(typeSeed1.ToByteArray())
		listTokenSeed.AddRange(typeSeed2.ToByteArray)

		Dim deviceIdentifierByteArray As Byte()
		Dim remoteSeedByteArray As Byte()
		listDeviceSeed = New List(Of Byte)

		deviceIdentifierByteArray = asciiCoding.GetBytes(hardwareInfo)
		If String.IsNullOrEmpty(remoteSeed) Then
			remoteSeed = ""
		End If
		remoteSeedByteArray = asciiCoding.GetBytes(remoteSeed)

		listDeviceSeed.AddRange(deviceIdentifierByteArray)
		listDeviceSeed.AddRange(remoteSeedByteArray)

		Return AbstractEngine.GetXOR(listTokenSeed.ToArray, listDeviceSeed.ToArray, True)

	End Function

	''' <summary>
	''' Validates the passcode against the given seed with tolerance for message drift
	''' </summary>
	''' <param name="gridSize">The matrix size used in generating the CAP</param>
	''' <param name="MIP">The MIP hash to evaluate the passcode against</param>
	''' <param name="passcode">The passcode to validate</param>
	''' <param name="lastLogins">The last log entries used to create the salt</param>
	''' <param name="toleranceLevel">Tolerance Limit The number of failed log attempts during the tolerance period</param>
	''' <param name="tolerancePeriod">Tolerance Period The period an account is temporarily disabled when the tolerance limit is reached</param>
	''' <param name="token">The Device token type to evaluate for</param>
	''' <param name="tokenIdentifier">The device identifier used to generate the device seed</param>
	''' <param name="remoteSeed">The remote server seed used in the generation of the device seed</param>
	''' <param name="salt">The salt used in the generation of the MIP</param>
	''' <param name="splitPositions">The number of positions to split the MIP into</param>
	''' <param name="validTimeOffSet">The corresponding time move validated for the passcode</param>
	''' <param name="validTokenPosition">The corresponding token position validated for the passcode</param>
	''' <param name="log">The log file</param>
	'''<remarks>Checks the precalculated periods to see if the passcode is in any of the evaluated periods.</remarks>
	'''<remarks>Other periods can be added the same way.</remarks>
	'''<remarks>The number of periods evaluated will affect the performance of the algorithm</remarks>
	Public Shared Function ValidatePasscode(ByVal gridSize As Integer, ByVal MIP As String,
  ByVal passcode As String, ByRef lastLogins As String(), toleranceLevel As Integer,
  tolerancePeriod As Integer, ByVal token As DeviceTypes, ByVal tokenIdentifier As String,
  ByVal remoteSeed As String, ByVal salt As String, ByVal splitPositions As Integer, ByRef validTimeOffSet As Integer,
  ByRef validTokenPosition As Integer, log As Logfile) As Boolean

		log.AddHeader1("ValidatePasscode")
		log.AddText("Received values : matrixSize   = " & gridSize, True, "ValidatePasscode")
		log.AddText("                  MIP   = (not logged)", True, "ValidatePasscode")
		log.AddText("                  Passcode = (not logged)", True, "ValidatePasscode")
		log.AddText("                  lastLogins   = " & If(lastLogins Is Nothing, 0, lastLogins.Count), True, "ValidatePasscode")
		log.AddText("                  Token = " & token.ToString(), True, "ValidatePasscode")
		log.AddText("                  remoteSeed = (not logged)", True, "ValidatePasscode")
		log.AddText("                  toleranceLevel = " & toleranceLevel, True, "ValidatePasscode")
		log.AddText("                  tolerancePeriod = " & tolerancePeriod, True, "ValidatePasscode")
		log.AddText("                  salt = (not logged)", True, "ValidatePasscode")
		log.AddText("                  splitPositions = " & splitPositions, True, "ValidatePasscode")

		Dim listSeeds As New List(Of Byte())

		listSeeds.Add(GetSeed(token, tokenIdentifier, remoteSeed))

		Return ValidatePasscode(gridSize,
   MIP,
   passcode,
   lastLogins,
   toleranceLevel,
   tolerancePeriod,
   listSeeds.ToArray, salt, splitPositions, Nothing, 0, validTimeOffSet, validTokenPosition, log)

	End Function

	''' <summary>
	''' Validates the passcode against the given seed with tolerance for message drift
	''' </summary>
	''' <param name="gridSize">The matrix size used in generating the CAP</param>
	''' <param name="MIP">The MIP hash to evaluate the passcode against</param>
	''' <param name="passcode">The passcode to validate</param>
	''' <param name="lastLogins">The last accepted login attempts</param>
	''' <param name="toleranceLevel">The number of failed login within the tolerance period/></param>
	''' <param name="tolerancePeriod">The time for failed logins</param>
	''' <param name="seed">The seed used to generate the verification code</param>
	''' <param name="salt">The salt generated for the user</param>
	''' <param name="validTimeOffSet">The time offset that has been used to successfully validate the
	''' verification code</param>
	''' <param name="validTokenPosition">The token that has been used to successfully validate the verification
	''' code</param>
	''' <param name="log">The log file</param>
	'''<remarks>Checks the precalculated periods to see if the passcode is in any of the evaluated periods.</remarks>
	'''<remarks>Other periods can be added the same way.</remarks>
	'''<remarks>The number of periods evaluated will affect the performance of the algorithm</remarks>
	Public Shared Function ValidatePasscode(ByVal gridSize As Integer, ByVal MIP As String,
  ByVal passcode As String, ByRef lastLogins As String(), toleranceLevel As Integer,
  tolerancePeriod As Integer, ByVal seed As String, ByVal salt As String, ByVal splitPositions As Integer, ByRef validTimeOffSet As Integer,
  ByRef validTokenPosition As Integer, log As Logfile) As Boolean

		log.AddHeader1("ValidatePasscode")
		log.AddText("Received values : gridSize   = " & gridSize, True, "ValidatePasscode")
		log.AddText("                  MIP   = (not logged)", True, "ValidatePasscode")
		log.AddText("                  passcode = (not logged)", True, "ValidatePasscode")
		log.AddText("                  lastLogins   = " & If(lastLogins Is Nothing, 0, lastLogins.Count), True, "ValidatePasscode")
		log.AddText("                  seed = (not logged)", True, "ValidatePasscode")
		log.AddText("                  toleranceLevel = " & toleranceLevel, True, "ValidatePasscode")
		log.AddText("                  tolerancePeriod = " & tolerancePeriod, True, "ValidatePasscode")
		log.AddText("                  salt = (not logged)", True, "ValidatePasscode")
		log.AddText("                  splitPositions = " & splitPositions, True, "ValidatePasscode")

		If seed IsNot Nothing AndAlso seed.Length > 0 Then
			Dim listSeeds As New List(Of Byte())
			listSeeds.Add(SeedStringToByteArray(seed, log))

			Return ValidatePasscode(gridSize,
	  MIP,
	  passcode,
	  lastLogins,
	  toleranceLevel,
	  tolerancePeriod,
	  listSeeds.ToArray, salt, splitPositions, Nothing, 0, validTimeOffSet, validTokenPosition, log)

		Else
			log.AddText("Seed is nothing or empty.", True, "ValidatePasscode")
			log.AddText("Returning false from ValidatePasscode", True, "ValidatePasscode")
			Return False
		End If

	End Function

	''' <summary>
	''' Validates the passcode against the given seed with tolerance for message drift
	''' </summary>
	''' <param name="gridSize">The matrix size used in generating the CAP</param>
	''' <param name="MIP">The MIP hash to evaluate the passcode against</param>
	''' <param name="passcode">The passcode to validate</param>
	''' <param name="lastLogins">The last accepted login attempts</param>
	''' <param name="toleranceLevel">The number of failed login within the tolerance period/></param>
	''' <param name="tolerancePeriod">The time for failed logins</param>
	''' <param name="tokenSeeds">The seeds used to generate the verification code</param>
	''' <param name="salt">The salt generated for the user</param>
	''' <param name="splitPositions">The number of input fields to split the passcode into</param>
	''' <param name="preSendToken">The presend token to use for</param>
	''' <param name="tokenLifeSpan">The life span a live token has</param>
	''' <param name="validTimeOffSet">The time offset that has been used to successfully validate the
	''' verification code</param>
	''' <param name="validTokenPosition">The token that has been used to successfully validate the verification
	''' code</param>
	''' <param name="log">The log file</param>
	'''<remarks>Checks the precalculated periods to see if the passcode is in any of the evaluated periods.</remarks>
	'''<remarks>Other periods can be added the same way.</remarks>
	'''<remarks>The number of periods evaluated will affect the performance of the algorithm</remarks>
	Public Shared Function ValidatePasscode(ByVal gridSize As Integer, ByVal MIP As String,
  ByVal passcode As String, ByRef lastLogins As String(), ByVal MIPToleranceLevel As Integer,
  ByVal TolerancePeriod As Integer, ByVal tokenSeeds As Byte()(), ByVal salt As String,
  ByVal splitPositions As Integer, ByRef preSendToken As String, ByVal tokenLifeSpan As Integer, ByRef validTimeOffSet As Integer, ByRef validTokenPosition As Integer, log As Logfile) As Boolean

		log.AddHeader1("ValidatePasscode")
		log.AddText("Received values : gridSize   = " & gridSize, True, "ValidatePasscode")
		log.AddText("                  MIP   = (not logged)", True, "ValidatePasscode")
		log.AddText("                  passcode = (not logged)", True, "ValidatePasscode")
		log.AddText("                  lastLogins   = " & If(lastLogins Is Nothing, 0, lastLogins.Count), True, "ValidatePasscode")
		log.AddText("                  tokenSeeds = " & If(tokenSeeds Is Nothing, 0, tokenSeeds.Length), True, "ValidatePasscode")
		log.AddText("                  toleranceLevel = " & MIPToleranceLevel, True, "ValidatePasscode")
		log.AddText("                  tolerancePeriod = " & TolerancePeriod, True, "ValidatePasscode")
		log.AddText("                  salt = (not logged)", True, "ValidatePasscode")
		log.AddText("                  splitPositions = " & splitPositions, True, "ValidatePasscode")

		If (String.IsNullOrEmpty(passcode)) Then
			log.AddText("Passcode received is empty. Return False", True, "ValidatePasscode")
			Return False
		End If

		If IsNumericOnly(passcode) = False Then
			log.AddText("Passcode received is not numeric only. Return False", True, "ValidatePasscode")
			Return False
		End If

		If (tokenSeeds Is Nothing OrElse tokenSeeds.Length = 0) Then
			log.AddText("tokenSeeds received are empty. Return False", True, "ValidatePasscode")
			Return False
		End If

		If preSendToken IsNot Nothing AndAlso preSendToken.Contains("-") Then

			Dim message As String
			log.AddText("Potential pre-sent token passcode to evaluate.", True, "ValidatePasscode")

			Try

				If preSendToken.Split("-"c)(1).ToString() = "0" Then
					message = preSendToken.Split("-"c)(0).ToString()

					If DateDiff(DateInterval.Minute, System.DateTime.UtcNow, GetDateTimefromMessage(message, log), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= -tokenLifeSpan Then
						log.AddText("Pre-sent token has a valid message. Performing validation. Message=" & message, True, "ValidatePasscode")

						For Each seed As Byte() In tokenSeeds
							Try
								If ValidateOTP(gridSize, MIP, passcode, seed, MIPToleranceLevel, TolerancePeriod, lastLogins, salt, splitPositions, message, log) Then
									'Set the presend key as used.
									preSendToken = SetPresendKeyAsUsed(message, preSendToken)
									validTimeOffSet = 0
									validTokenPosition = 0
									log.AddText("Pre-sent token is valid. Returning True", True, "ValidatePasscode")
									Return True

								End If

							Catch e As Exception
								log.AddText("An unexpected error occurred validating a seed. " & e.ToString(), True, "ValidatePasscode")
							End Try
						Next
					Else
						'Message expired
						log.AddText("Live token has expired return false. Message=" & message, True, "ValidatePasscode")
						validTokenPosition = 0
						validTimeOffSet = 0
						Return False
					End If
				End If

			Catch ex As Exception

			End Try

		End If

		log.AddText("Performing Passcode testing.", True, "ValidatePasscode")

		For Each seed As Byte() In tokenSeeds
			Try

				If ValidateOTP(gridSize, MIP, passcode, seed, MIPToleranceLevel, TolerancePeriod, lastLogins, salt, splitPositions, Nothing, validTimeOffSet, log) Then
					Return True
				End If

			Catch e As Exception
				log.AddText("An unexpected error occurred validating a seed. " & e.ToString(), True, "ValidatePasscode")

			End Try

			validTokenPosition = validTokenPosition + 1
		Next

		validTokenPosition = 0
		validTimeOffSet = 0
		log.AddText("ValidatePasscode returning false", True, "ValidatePasscode")

		Return False

	End Function

	''' <summary>
	''' Validates a presend server token against the passcode.  If the token used is found to be valid then
	''' the token is marked as used
	''' </summary>
	''' <param name="gridSize">The matrix size used in generating the CAP</param>
	''' <param name="MIP">The MIP hash to evaluate the passcode against</param>
	''' <param name="passcode">The passcode to validate</param>
	''' <param name="lastLogins">The last accepted login attempts</param>
	''' <param name="tokenSeed">The seeds used to generate the verification code</param>
	''' <param name="salt">The salt generated for the user</param>
	''' <param name="splitPositions">The number of input fields to split the passcode into</param>
	''' <param name="message">The message to validate against</param>
	''' <param name="log">The log file</param>
	'''<remarks>Use GetDateTimefromMessage to evaluate whether it's a live server generated token</remarks>
	Public Shared Function ValidatePasscode(ByVal gridSize As Integer, ByVal MIP As String, ByVal passcode As String, ByRef lastLogins As String(), tokenSeed As Byte(), salt As String, ByVal splitPositions As Integer, ByRef message As String, log As Logfile) As Boolean

		log.AddHeader1("ValidatePasscode")
		log.AddText("Received values : Passcode = (not logged)", True, "ValidatePasscode")
		If (String.IsNullOrEmpty(passcode)) Then
			log.AddText("Passcode received is empty. Return False", True, "ValidatePasscode")
			Return False
		End If

		If IsNumericOnly(passcode) = False Then
			log.AddText("Passcode received is not numeric only. Return False", True, "ValidatePasscode")
			Return False
		End If

		If (tokenSeed Is Nothing OrElse tokenSeed.Length = 0) Then
			log.AddText("tokenSeed received are empty. Return False", True, "ValidatePasscode")
			Return False
		End If

		log.AddText("Performing validation. Message=" & message, True, "ValidatePasscode")

		Try

			If ValidateOTP(gridSize, MIP, passcode, tokenSeed, 1, 1, lastLogins, salt, splitPositions, message, log) Then
				log.AddText("Token is valid. Returning True", True, "ValidatePasscode")
				Return True
			End If

		Catch ex As Exception

		End Try

		Return False

	End Function

	''' <summary>
	''' Validates a given passcode against submitted parameters with the ability to set a period of tolerance
	''' for timing issues between the client and the server.  It evaluates prior, current and future periods and is based
	''' upon the precision required and the number of periods being evaluated.
	''' </summary>
	''' <param name="gridSize">The matrix size used in generating the CAP</param>
	''' <param name="MIP">The MIP hash to evaluate the passcode against</param>
	''' <param name="OTP">The passcode to validate</param>
	''' <param name="seed">The seed value used to generate the verification code offline</param>
	''' <param name="toleranceLevel">Tolerance Limit The number of failed log attempts during the tolerance period</param>
	''' <param name="tolerancePeriod">Tolerance Period The period an account is temporarily disabled when the tolerance limit is reached</param>
	''' <param name="lastLogins">The last accepted login attempts</param>
	''' <param name="salt">The salt generated for the user</param>
	''' <param name="splitPositions">The number of input fields to split the passcode into</param>
	''' <param name="message">The presend server side message to use for generation the server token</param>
	''' <param name="log">The log file</param>
	'''<remarks>Checks the precalculated periods to see if the passcode is in any of the evaluated periods.</remarks>
	'''<remarks>Other periods can be added the same way.</remarks>
	'''<remarks>The number of periods evaluated will affect the performance of the algorithm</remarks>
	Private Shared Function ValidateOTP(ByVal gridSize As Integer, ByVal MIP As String, ByVal OTP As String, ByVal seed As Byte(), ByVal toleranceLevel As Integer, ByVal tolerancePeriod As Integer, ByRef lastLogins As String(), ByVal salt As String, ByVal splitPositions As Integer, ByVal message As String, log As Logfile) As Boolean
		Dim temp As Integer
		Return ValidateOTP(gridSize, MIP, OTP, seed, toleranceLevel, tolerancePeriod, lastLogins, salt, splitPositions, message, temp, log)
	End Function

	''' <summary>
	''' Validates a given passcode against submitted parameters with the ability to set a period of tolerance
	''' for timing issues between the client and the server.  It evaluates prior, current and future periods and is based
	''' upon the precision required and the number of periods being evaluated.
	''' </summary>
	''' <param name="gridSize">The matrix size used in generating the CAP</param>
	''' <param name="MIP">The MIP hash to evaluate the passcode against</param>
	''' <param name="OTP">The passcode to validate</param>
	''' <param name="seed">The seed value used to generate the verification code offline</param>
	''' <param name="toleranceLevel">Tolerance Limit The number of failed log attempts during the tolerance period</param>
	''' <param name="tolerancePeriod">Tolerance Period The period an account is temporarily disabled when the tolerance limit is reached</param>
	''' <param name="lastLogins">The last accepted login attempts</param>
	''' <param name="salt">The salt generated for the user</param>
	''' <param name="splitPositions">The number of input fields to split the passcode into</param>
	''' <param name="message">The presend server side message to use for generation the server token</param>
	''' <param name="validTimeOffset">Used to verify the status of the current time period that is valid</param>
	''' <param name="log">The log file</param>
	'''<remarks>Checks the precalculated periods to see if the passcode is in any of the evaluated periods.</remarks>
	'''<remarks>Other periods can be added the same way.</remarks>
	'''<remarks>The number of periods evaluated will affect the performance of the algorithm</remarks>
	Private Shared Function ValidateOTP(ByVal gridSize As Integer, ByVal MIP As String, ByVal OTP As String, ByVal seed As Byte(), ByVal toleranceLevel As Integer, ByVal tolerancePeriod As Integer, ByRef lastLogins As String(), ByVal salt As String, ByVal splitPositions As Integer, ByVal message As String, ByRef validTimeOffset As Integer, log As Logfile) As Boolean

		log.AddHeader2("ValidateOTP")

		Dim dtmTransaction As DateTime = DateTime.UtcNow
		Dim strCAP As String

		'Check if there is a presend message.  If there is, then evaluate it with DateTimePosition set to 1
		'to indicate the current period.

		If Not String.IsNullOrEmpty(message) Then

			strCAP = GenerateCAP(gridSize, message, seed, log)
			log.AddText("Evaluating Live/present token CAP : " & strCAP, True, "ValidateOTP")

			'Validate the passcode against the User's pattern
			If ValidateUserPattern(MIP, OTP, strCAP, message, lastLogins, toleranceLevel, tolerancePeriod, salt, splitPositions, log) Then
				validTimeOffset = 0
				Return True
			Else
				log.AddText("Evaluating Live/present CAP : " & strCAP & " failed", True, "ValidateOTP")
			End If

		Else

			'Use current time period and start with matching the current period.
			message = GetMessage(DateTime.UtcNow, lastLogins, log)
			strCAP = GenerateCAP(gridSize, message, seed, log)

			log.AddText("Evaluating CAP : " & strCAP, True, "ValidateOTP")

			'Validate the passcode against the User's pattern
			If ValidateUserPattern(MIP, OTP, strCAP, message, lastLogins, toleranceLevel, tolerancePeriod, salt, splitPositions, log) Then
				validTimeOffset = 0
				Return True
			Else
				log.AddText("Evaluating CAP : " & strCAP & " failed", True, "ValidateOTP")
				'Loop the tolerance period through both sides of the current time period to find a match
				For i As Integer = 1 To tolerancePeriod + 1

					'Get the message for the time period
					message = GetMessage(DateAdd(DateInterval.Minute, -i, dtmTransaction), lastLogins, log)

					'Generate a new CAP using new time period and verify the OTP against the CAP
					strCAP = GenerateCAP(gridSize, message, seed, log)

					log.AddText("Evaluating CAP previous period: " & strCAP, True, "ValidateOTP")

					If ValidateUserPattern(MIP, OTP, strCAP, message, lastLogins, toleranceLevel, tolerancePeriod, salt, splitPositions, log) Then
						validTimeOffset = -i
						log.AddText("Validation correct for period : " & -i, True, "ValidateOTP")
						Return True
					Else
						log.AddText("Evaluating CAP : " & strCAP & " failed", True, "ValidateOTP")
					End If


					log.AddText("Evaluating CAP next period: " & strCAP, True, "ValidateOTP")
					message = GetMessage(DateAdd(DateInterval.Minute, i, dtmTransaction), lastLogins, log)

					'Generate a new CAP using new time period and verify the OTP against the CAP
					strCAP = GenerateCAP(gridSize, message, seed, log)

					If ValidateUserPattern(MIP, OTP, strCAP, message, lastLogins, toleranceLevel, tolerancePeriod, salt, splitPositions, log) Then
						validTimeOffset = i
						log.AddText("Validation correct for period : " & i, True, "ValidateOTP")
						Return True
					Else
						log.AddText("Evaluating CAP : " & strCAP & " failed", True, "ValidateOTP")
					End If

				Next
			End If

		End If

		Return False

	End Function

#End Region

#Region "Pattern Complexity and Grid Size"

	''' <summary>
	''' Evaluates a specific complexity rule against the given Pattern
	''' </summary>
	''' <param name="MIP">The unencodeed pattern to evaluate</param>
	''' <param name="matrixSize">The size of the grid being used to generate the grid</param>
	''' <param name="complexityCheck">The complexity rule to evaluate</param>
	''' <param name="log">The log file</param>
	''' <returns>Returns True if the pattern breaches the rule specified, else returns False</returns>
	Public Shared Function CheckPatternComplexity(ByVal MIP As String,
		ByVal matrixSize As Integer,
		ByVal complexityCheck As MIPComplexity.ComplexityChecks,
		ByVal log As Logfile) As Boolean

		Return CheckPatternComplexity(MIP, matrixSize, complexityCheck, 0, log)

	End Function

	''' <summary>
	''' Evaluates a specific complexity rule against the given Pattern
	''' </summary>
	''' <param name="MIP">The unencodeed pattern to evaluate</param>
	''' <param name="matrixSize">The size of the grid being used to generate the grid</param>
	''' <param name="complexityCheck">The complexity rule to evaluate</param>
	''' <param name="value">The value to evaluate against the rule requested where applicable</param>
	''' <param name="log">The log file</param>
	''' <returns>Returns True if the pattern breaches the rule specified, else returns False</returns>
	Public Shared Function CheckPatternComplexity(ByVal MIP As String,
		ByVal matrixSize As Integer,
		ByVal complexityCheck As MIPComplexity.ComplexityChecks, ByVal value As Integer,
		ByVal log As Logfile) As Boolean

		log.AddHeader1("CheckPatternComplexity")

		log.AddText("Received values : MIP                   = (not logged)", True, "CheckPatternComplexity")
		log.AddText("                : matrixSize           = " & matrixSize, True, "CheckPatternComplexity")
		log.AddText("                : complexityCheck         = " & complexityCheck.ToString(), True, "CheckPatternComplexity")
		log.AddText("                : value                 = " & value, True, "CheckPatternComplexity")

		If complexityCheck = 0 Then
			Return True
		End If

		If MIP.Length = 0 Then
			Return False

		End If
		If matrixSize = 0 Then
			Return False
		End If

		Try

			Dim objComplexity As New MIPComplexity(matrixSize, MIP)


			'Determine whether the pattern is acceptable.
			Select Case complexityCheck
				Case MIPComplexity.ComplexityChecks.RestrictCellUsageInstances

					log.AddText("Evaluating pattern  " & complexityCheck.ToString(), True, "CheckPatternComplexity")
					Return Not CBool(objComplexity.CellRepeatsExceeded(value))

				Case MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies
					log.AddText("Evaluating pattern  " & complexityCheck.ToString(), True, "CheckPatternComplexity")
					Return Not CBool(objComplexity.SequencialLinearAdjancenciesExceeded(value))

				Case MIPComplexity.ComplexityChecks.BlockSequentialStraightLines
					log.AddText("Evaluating pattern  " & complexityCheck.ToString(), True, "CheckPatternComplexity")
					Return Not CBool(objComplexity.SequencialLinearExceeded())

				Case MIPComplexity.ComplexityChecks.BlockSinglePlane
					log.AddText("Evaluating pattern  " & complexityCheck.ToString(), True, "CheckPatternComplexity")
					Return Not CBool(objComplexity.IsSinglePlane(False))

				Case MIPComplexity.ComplexityChecks.RestrictQuadrantUsage
					log.AddText("Evaluating pattern  " & complexityCheck.ToString(), True, "CheckPatternComplexity")
					Return Not CBool(objComplexity.QuadrantUsageInsufficient(value))

			End Select

		Catch ex As Exception
			log.AddText("An unexpected issue was encountered checking MIP complexity. " & ex.Message, True, "CheckPatternComplexity")
		End Try

		Return False

	End Function

#End Region

#Region "Random MIP Generation"

	Private Enum Direction
		None
		Horizontal
		Vertical
		Diagonal
	End Enum

	Private Enum KeyProcessMethods
		None = 0
		Seed = 1
		IMEINumberOnly = 2
		IMEINumberAndSeed = 4
		GUIDOnly = 8
		GUIDandSeed = 16
		Name = 32
	End Enum

	Private Structure UserOTPPosition
		Public Username As String
		Public Count As Integer
	End Structure

	''' <summary>
	''' Generates a random pattern based on the required complexity
	''' </summary>
	''' <param name="gridSize">The size of the grid being used to generate the MIP</param>
	''' <param name="MIPLength">The length of the pattern</param>
	''' <param name="complexPattern">Whether the pattern is to be a complex pattern</param>
	''' <param name="log">The log file</param>
	''' <returns>The comma separated random un-encoded pattern</returns>
	Public Shared Function GenerateRandomMIP(ByVal gridSize As Integer,
	  ByVal MIPLength As Integer, ByVal complexPattern As Boolean, ByVal log As Logfile) As String

		log.AddHeader1("GenerateRandomMIP")
		log.AddText("Received values : gridSize             = " & gridSize, True, "GenerateRandomMIP")
		log.AddText("                : MIPLength            = " & MIPLength, True, "GenerateRandomMIP")
		log.AddText("                : complexPattern       = " & complexPattern.ToString, True, "GenerateRandomMIP")

		Dim i As Integer
		Dim mipCell As String
		Dim delimiter As String = ","
		Dim strMIP As String = ""
		Dim lineSegment As Integer
		Dim segmentLength As Integer = 3 ' Message length / 3 = Number of line segments

		Dim cnt As Integer

		Dim lineStarts As Collection(Of String)
		Dim segment As Collection(Of String)
		Dim validMIP As Boolean
		Dim Start As Integer

		Dim cellCnt As Integer = 0

		If complexPattern = True Then
			Return GenerateRandomMIP(gridSize, MIPLength, log)
		End If

		' Keep going until we have an acceptable random pattern
		Do While validMIP = False

			' Determine the number of segments
			lineSegment = CInt(MIPLength / segmentLength)

			lineStarts = New Collection(Of String)

			Do While lineStarts.Count < MIPLength

				lineStarts.Clear()

				For cnt = 0 To lineSegment

					segment = New Collection(Of String)
					mipCell = SymmetricCrypto.NextRandom(1, gridSize * gridSize).ToString()

					'Get the Line Direction H=1, V=2, D=3
					Select Case DetermineMIPDirection()
						Case Direction.Horizontal
							Start = HorizontalStart(gridSize, CInt(mipCell), segmentLength)
							For i = 0 To segmentLength - 1
								segment.Add(CStr(Start + i))
							Next i
						Case Direction.Diagonal
							Start = DiagonalStart(gridSize, CInt(mipCell), segmentLength)
							If Start > 0 Then
								For i = 0 To segmentLength - 1
									segment.Add(CStr(Start + (i * gridSize) + i))
								Next i
							End If
						Case Direction.Vertical
							Start = VerticalStart(gridSize, CInt(mipCell), segmentLength)
							For i = 0 To segmentLength - 1
								segment.Add(CStr(Start + (i * gridSize)))
							Next i
					End Select

					If segment.Count > 0 Then

						' Check to see if the new segment has a cell in common with another
						' segment. If it does then don't add it.  This prevents a simple circle
						' from being created for example.
						Dim common As Boolean = False
						For Each vMIPCell As String In segment
							If lineStarts.Contains(vMIPCell) Then
								common = True
							End If
						Next
						If common = False Then
							For Each vMIPCell As String In segment
								lineStarts.Add(vMIPCell)
							Next
						End If
					Else
						cnt = cnt - 1
					End If

				Next cnt

			Loop

			validMIP = True
			strMIP = ""
			cellCnt = 0

			' Go through the segments and randomly put a pattern together
			For Each vMIPCell As String In lineStarts

				If CInt(vMIPCell) > gridSize * gridSize Then
					validMIP = False
					GoTo leave_loop
				End If

				If cellCnt < MIPLength Then
					' Add a comma with each value
					strMIP = strMIP & vMIPCell & delimiter
					cellCnt = cellCnt + 1
				End If

			Next vMIPCell

leave_loop:

		Loop

		' Remove the trailing comma
		If Right(strMIP, 1) = "," Then
			strMIP = Left(strMIP, strMIP.Length - 1)
		End If

		Return strMIP

	End Function

	''' <summary>
	''' Generates a random pattern based on the length required
	''' </summary>
	''' <param name="gridSize">The size of the grid being used to generate the MIP</param>
	''' <param name="MIPLength">The length of the pattern</param>
	''' <param name="log">The log file</param>
	''' <returns>The comma separated random un-encoded pattern</returns>
	Public Shared Function GenerateRandomMIP(ByVal gridSize As Integer, ByVal MIPLength As Integer, ByVal log As Logfile) As String

		log.AddHeader1("GenerateRandomMIP")
		log.AddText("Received values : gridSize              = " & gridSize, True, "GenerateRandomMIP")
		log.AddText("                : MIPLength             = " & MIPLength, True, "GenerateRandomMIP")

		Dim i As Integer
		Dim mipCell As String
		Dim delimiter As String = ","
		Dim strMIP As String = String.Empty
		Dim lngValue As Integer
		Dim thePath As New Collection(Of String)

		For i = 0 To MIPLength - 1

			lngValue = SymmetricCrypto.NextRandom(1, gridSize * gridSize + 1)

			mipCell = lngValue.ToString()

			If thePath.Contains(mipCell) = False Then
				log.AddText("Random position chosen.", True, "GenerateRandomMIP")
				thePath.Add(mipCell)
			Else
				i = i - 1
			End If

		Next i

		' Add a comma with each value
		For Each vMIPCell As String In thePath
			strMIP = strMIP & vMIPCell & delimiter
		Next

		'Strip last "," character
		If Right(strMIP, 1) = "," Then
			strMIP = Left(strMIP, strMIP.Length - 1)
		End If

		log.AddText("Unencoded  Random MIP generated.", True, "GenerateRandomMIP")
		Return strMIP

	End Function

	''' <summary>
	''' Generates a random pattern based on the required complexity and value
	''' </summary>
	''' <param name="gridSize">The size of the grid being used to generate the MIP</param>
	''' <param name="MIPLength">The length of the pattern</param>
	''' <param name="blockSequentialLines">Whether the sequential lines are not allowed</param>
	''' <param name="blockSinglePlane">Whether the pattern consists of 1 plane only</param>
	''' <param name="restrictCellRepeatUsage">Whether cell reoccurrence is not allowed</param>
	''' <param name="restrictSequentialLinearAdjacencies">Whether sequential lines are restricted</param>
	''' <param name="restrictQuadrantUsage">Whether quadrant usage is restricted</param>
	''' <param name="restrictCellRepeatParam">The maximum number of times a cell is allowed to repeat</param>
	''' <param name="restrictSequentialLinearAdjParam">The number of sequential lines allowed</param>
	''' <param name="restrictQuadrantUsageParam">The minimum number of quadrants to be used</param>
	''' <param name="log">The log file</param>
	''' <returns>The random pattern</returns>
	Public Shared Function GenerateRandomMIP(ByVal gridSize As Integer, ByVal MIPLength As Integer, ByVal blockSequentialLines As Boolean, ByVal blockSinglePlane As Boolean, ByVal restrictCellRepeatUsage As Boolean,
		  ByVal restrictSequentialLinearAdjacencies As Boolean, ByVal restrictQuadrantUsage As Boolean, ByVal restrictCellRepeatParam As Integer,
		ByVal restrictSequentialLinearAdjParam As Integer, ByVal restrictQuadrantUsageParam As Integer, ByVal log As Logfile) As String

		log.AddHeader1("GenerateRandomMIP")

		log.AddText("Received values : gridSize                            = " & gridSize, True, "GenerateRandomMIP")
		log.AddText("                : MIPLength                           = " & MIPLength, True, "GenerateRandomMIP")
		log.AddText("                : BlockSequentialLines                = " & blockSequentialLines, True, "GenerateRandomMIP")
		log.AddText("                : BlockSinglePlane                    = " & blockSinglePlane, True, "GenerateRandomMIP")
		log.AddText("                : RestrictSequentialLinearAdjacencies = " & restrictSequentialLinearAdjacencies, True, "GenerateRandomMIP")
		log.AddText("                : RestrictQuadrantUsage               = " & restrictQuadrantUsage, True, "GenerateRandomMIP")
		log.AddText("                : RestrictCellRepeatUsage             = " & restrictCellRepeatUsage, True, "GenerateRandomMIP")
		log.AddText("                : RestrictCellRepeatParam             = " & restrictCellRepeatParam, True, "GenerateRandomMIP")
		log.AddText("                : RestrictSequentialLinearAdjParam    = " & restrictSequentialLinearAdjParam, True, "GenerateRandomMIP")
		log.AddText("                : RestrictQuadrantUsageParam          = " & restrictQuadrantUsageParam, True, "GenerateRandomMIP")

		Dim complexPatternAchieved As Boolean
		Dim strAppendedMIP As String = String.Empty

		' If complex pattern not required.
		While Not complexPatternAchieved

			If Not blockSequentialLines And
			   Not blockSinglePlane And
			   Not restrictSequentialLinearAdjacencies And
			   Not restrictCellRepeatUsage Then
				complexPatternAchieved = True
			End If

			strAppendedMIP = GenerateRandomMIP(gridSize, MIPLength, log)

			complexPatternAchieved = True

			If blockSequentialLines Then
				complexPatternAchieved = CheckPatternComplexity(strAppendedMIP, gridSize, MIPComplexity.ComplexityChecks.BlockSequentialStraightLines, log)
			End If

			If blockSinglePlane And complexPatternAchieved Then
				complexPatternAchieved = CheckPatternComplexity(strAppendedMIP, gridSize, MIPComplexity.ComplexityChecks.BlockSinglePlane, log)
			End If

			If restrictCellRepeatUsage And complexPatternAchieved Then
				complexPatternAchieved = CheckPatternComplexity(strAppendedMIP, gridSize, MIPComplexity.ComplexityChecks.RestrictCellUsageInstances, restrictCellRepeatParam, log)
			End If

			If restrictSequentialLinearAdjacencies And complexPatternAchieved Then
				complexPatternAchieved = CheckPatternComplexity(strAppendedMIP, gridSize, MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, restrictSequentialLinearAdjParam, log)
			End If

			If restrictQuadrantUsage And complexPatternAchieved Then
				complexPatternAchieved = CheckPatternComplexity(strAppendedMIP, gridSize, MIPComplexity.ComplexityChecks.RestrictQuadrantUsage, restrictQuadrantUsageParam, log)
			End If

		End While
		log.AddText("Unencoded  Random MIP generated.", True, "GenerateRandomMIP")

		Return strAppendedMIP
	End Function

	''' <summary>
	''' Picks a random line direction for a pattern segment
	''' </summary>
	''' <returns>The direction of the segment</returns>
	Private Shared Function DetermineMIPDirection() As Direction
		Return CType(SymmetricCrypto.NextRandom(1, 3), Direction)
	End Function

	''' <summary>
	''' Gets the start cell of a horizontal segment so that it fits on the row of the given cell
	''' </summary>
	''' <param name="matrixSize">The size of the grid</param>
	''' <param name="cell">The randomly chosen cell</param>
	''' <param name="len">The segment length</param>
	''' <returns>The first cell of the segment</returns>
	Private Shared Function HorizontalStart(ByVal matrixSize As Integer, ByVal cell As Integer, ByVal len As Integer) As Integer
		Dim column As Integer
		Dim row As Integer = Math.DivRem(cell, matrixSize, column) + 1
		Dim currentRow As Integer = CInt(Math.Ceiling(cell / matrixSize))

		If currentRow = 0 Then
			currentRow = currentRow + 1
		End If

		Dim lastCellInRow As Integer = currentRow * matrixSize

		If cell <= lastCellInRow - len + 1 Then
			Return cell
		Else
			Return lastCellInRow - len + 1
		End If
	End Function

	''' <summary>
	''' Gets the start cell of a diagonal segment
	''' </summary>
	''' <param name="matrixSize">The size of the grid</param>
	''' <param name="cell">The randomly chosen cell</param>
	''' <param name="len">The segment length</param>
	''' <returns>The first cell of the segment</returns>
	Private Shared Function DiagonalStart(ByVal matrixSize As Integer, ByVal cell As Integer, ByVal len As Integer) As Integer
		Dim column As Integer
		Dim row As Integer = Math.DivRem(cell, matrixSize, column) + 1

		If column = 0 Then
			row = row - 1
			column = matrixSize
		End If

		Dim fitsGrid As Boolean = row <= matrixSize - len + 1 And column <= matrixSize - len + 1

		Return If(fitsGrid, cell, 0)
	End Function

	''' <summary>
	''' Gets the start cell of a vertical segment so that it fits in the column of the given cell
	''' </summary>
	''' <param name="matrixSize">The size of the grid</param>
	''' <param name="cell">The randomly chosen cell</param>
	''' <param name="len">The segment length</param>
	''' <returns>The first cell of the segment</returns>
	Private Shared Function VerticalStart(ByVal matrixSize As Integer, ByVal cell As Integer, ByVal len As Integer) As Integer
		Dim column As Integer
		Dim row As Integer = Math.DivRem(cell, matrixSize, column) + 1
		Dim lastCellInColumn As Integer = matrixSize * matrixSize - matrixSize + column

		If cell <= lastCellInColumn - matrixSize * (len - 1) Then
			Return cell
		ElseIf column = 0 Then
			Return lastCellInColumn - matrixSize * (len - 2)
		Else
			Return lastCellInColumn - matrixSize * (len - 1)
		End If
	End Function

#End Region

#Region " Get Date Time/Message Functions "

	''' <summary>
	''' Extacts a Date and time value from an encoded message
	''' </summary>
	''' <param name="log">The log file</param>
	''' <returns>Returns the datetime value from the passed in message</returns>
	Public Shared Function GetDateTime(ByVal log As Logfile) As String
		Return GetDateTime(System.DateTime.UtcNow, log)
	End Function

	''' <summary>
	''' Extacts a Date and time value from an encoded message
	''' </summary>
	''' <param name="timeFrame">The DateTime value to extract from</param>
	''' <param name="log">The log file</param>
	''' <returns>Returns the datetime value from the passed in message</returns>
	Public Shared Function GetDateTime(ByVal timeFrame As System.DateTime, ByVal log As Logfile) As String
		log.AddHeader1("GetDateTime")

		Dim timePeriod As String = timeFrame.ToUniversalTime().ToString("yyyyMMddHHmm")
		log.AddText(String.Format("Returning time period for {0} = {1}", timeFrame, timePeriod), True, "GetDateTime")
		Return timePeriod
	End Function

	''' <summary>
	''' Extracts the DateTime from a given message
	''' </summary>
	''' <param name="message">The message to extract the DateTime from</param>
	''' <param name="log">The log file</param>
	''' <returns>Returns the datetime value from the passed in message</returns>
	''' <remarks></remarks>
	Private Shared Function GetDateTimefromMessage(ByVal message As String, log As Logfile) As DateTime
		Try
			log.AddText("Message = " & message, True, "GetDateTimefromMessage")

			Dim intYear As Integer = CInt(message.Substring(0, 4))
			Dim intMonth As Integer = CInt(message.Substring(4, 2))
			Dim intDay As Integer = CInt(message.Substring(6, 2))
			Dim intHour As Integer = CInt(message.Substring(8, 2))
			Dim intMinute As Integer = CInt(message.Substring(10, 2))

			Dim dtmDateTime As New DateTime(intYear, intMonth, intDay, intHour, intMinute, 0)
			log.AddText("ReturnDate = " & dtmDateTime.ToString(), True, "GetDateTimefromMessage")
			Return dtmDateTime
		Catch ex As Exception
			log.AddText("Unable to retrieve DateTime from message." & ex.Message, True, "GetDateTimefromMessage")
			Return DateTime.MinValue
		End Try
	End Function

#End Region

#Region "Utility Methods"

	''' <summary>
	''' Sets the presend token used as used
	''' </summary>
	''' <param name="key">The key value to set as used</param>
	''' <param name="presendKey">The string of comma separated presend keys</param>
	''' <returns>Returns the string of key values</returns>
	''' <remarks></remarks>
	Private Shared Function SetPresendKeyAsUsed(ByVal key As String, ByVal presendKey As String) As String
		If presendKey IsNot Nothing AndAlso presendKey.Contains("-") Then
			If presendKey.Split("-"c)(0) = key Then
				presendKey = key & "-1"
			End If
		End If

		Return presendKey
	End Function

	''' <summary>
	''' Converts the string seed to its byte() format
	''' </summary>
	''' <param name="seed">The string value to convert</param>
	''' <param name="log">The log file</param>
	''' <returns>The 128 or 256 bit value as a byte() stream</returns>
	Public Shared Function SeedStringToByteArray(ByVal seed As String, ByVal log As Logfile) As Byte()
		Dim retVal() As Byte

		log.AddHeader1("SeedStringToByteArray")

		If seed Is Nothing Then
			Throw New ArgumentNullException("seed")
		End If

		log.AddText("Received value. Seed length = " & seed.Length, True, "SeedStringToByteArray")
		Select Case seed.Length

			Case 36
				log.AddText("Returning 128 bit byte array from a single GUID", True, "SeedStringToByteArray")
				Dim seedGuid As New Guid(seed)
				retVal = seedGuid.ToByteArray()

			Case 72
				log.AddText("Returning 256 bit byte array from a double GUID", True, "SeedStringToByteArray")
				retVal = (New System.Guid(Left(seed, 36))).ToByteArray().Concat((New System.Guid(Right(seed, 36))).ToByteArray()).ToArray

			Case 32
				log.AddText("Returning as a 128Bit byte array from HEX string", True, "SeedStringToByteArray")
				retVal = ConvertHexStringToByteArray(seed)

			Case 64
				log.AddText("Returning as a 256Bit byte array from HEX string", True, "SeedStringToByteArray")
				retVal = ConvertHexStringToByteArray(seed)

			Case Else
				log.AddText("An invalid byte array type received", True, "SeedStringToByteArray")
				Throw New System.FormatException("Seed should contain either 32 or 64 HEX characters or single or double GUIDs as string.")

		End Select

		Return retVal

	End Function

	''' <summary>
	''' Converts a byte array to its HEX string value
	''' </summary>
	''' <param name="arrByte">The byte array to convert</param>
	''' <returns>Returns the string version of the byte array</returns>
	Public Shared Function ConvertByteArrayToHexString(arrByte() As Byte) As String
		Return BitConverter.ToString(arrByte).Replace("-", "")
	End Function

	''' <summary>
	''' Converts a hex string to its byte array, 2 characters at a time
	''' </summary>
	''' <param name="hexString">The HEX string</param>
	''' <returns></returns>
	Public Shared Function ConvertHexStringToByteArray(hexString As String) As Byte()
		Dim length As Integer = hexString.Length
		Dim byteArray(CInt(length / 2) - 1) As Byte

		For i As Integer = 0 To length - 2 Step 2
			byteArray(CInt(i / 2)) = Convert.ToByte(hexString.Substring(i, 2), 16)
		Next

		Return byteArray

	End Function

	''' <summary>
	''' Checks to see if the last passcode was used successfully
	''' </summary>
	''' <param name="presendKeys">A comma separated list of presend keys</param>
	''' <returns>True if the last passcode was success, else returns False</returns>
	Public Shared Function LastPreSentKeyUsed(ByVal presendKeys As String()) As Boolean
		Try
			If presendKeys Is Nothing OrElse presendKeys.Length = 0 Then
				Return True
			End If

			If presendKeys(0).Split("-"c)(1) = "1" Then
				Return True
			End If

		Catch ex As Exception

		End Try

		Return False

	End Function

#End Region

#Region "User Validation"

	''' <summary>
	''' Validates the passcode against the User's pattern
	''' </summary>
	''' <param name="MIPHash">The Encoded MIP string</param>
	''' <param name="passcode">The passcode to validate</param>
	''' <param name="CAP">The generated CAP based on the specified parameters</param>
	''' <param name="lastLoginAttempt">The last logged attempt time</param>
	''' <param name="lastLogins">The last logged attempt times</param>
	''' <param name="toleranceLevel">The tolerance level to use in the validation</param>
	''' <param name="tolerancePeriod">The tolerance period to use in the validation</param>
	''' <param name="salt">The salt key</param>
	''' <param name="splitPositions">The number of fields to split the OTP value into</param>
	''' <param name="log">The log file</param>
	''' <returns></returns>
	Private Shared Function ValidateUserPattern(ByVal MIPHash As String, ByVal passcode As String, ByVal CAP As String,
  ByVal lastLoginAttempt As String, ByRef lastLogins As String(), ByVal toleranceLevel As Integer, ByVal tolerancePeriod As Integer, ByVal salt As String, ByVal splitPositions As Integer, ByVal log As Logfile) As Boolean

		log.AddHeader2("ValidateUserPattern")
		log.AddText("Received values : MIPHash              = (not logged)", True, "ValidateUserPattern")
		log.AddText("                : Passcode             = (not logged)", True, "ValidateUserPattern")
		log.AddText("                : CAP                  = (not logged)", True, "ValidateUserPattern")
		log.AddText("                : Salt                 = (not logged)", True, "ValidateUserPattern")

		'Validate parameter values.
		'Verify that information exist in the Passcode
		If (String.IsNullOrEmpty(passcode)) Then
			log.AddText("Passcode is empty. Returning false.", True, "ValidateUserPattern")
			Return False
		End If

		If IsNumericOnly(passcode) = False Then
			log.AddText("Passcode received is not numeric only. Return False", True, "ValidateUserPattern")
			Return False
		End If

		If String.IsNullOrEmpty(CAP) Then
			log.AddText("matrixChars is empty. Returning false.", True, "ValidateUserPattern")
			Return False
		End If

		'To verify the Passcode, exract the numbers and split each digit into its position + length of the
		'matrix.
		Dim intLength As Integer = CInt(Math.Sqrt(CAP.Length))

		Dim SHA As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()

		Try

			log.AddText("Determining Required loop count.", True, "ValidateUserPattern")
			'Deternime loop count
			Dim intLoopCount As Integer = CInt(Len(MIPHash) / 28)
			log.AddText("Loop count = " & intLoopCount, True, "ValidateUserPattern")

			If intLoopCount < 1 Then
				Return False
			End If
			' For each field
			For cnt As Integer = 0 To intLoopCount - 1

				Dim strPasscodeSegment As String
				If splitPositions > 0 Then

					strPasscodeSegment = Mid(passcode, cnt * splitPositions + 1, splitPositions)
				Else
					strPasscodeSegment = passcode
				End If


				If String.IsNullOrEmpty(strPasscodeSegment) Then
					Return False
				End If

				Dim plainTextMiphash = Mid(MIPHash, cnt * 28 + 1, 28)
				Dim intPositions(Len(strPasscodeSegment) - 1, intLength - 1) As Integer
				Dim intKeyPosition As Integer = 0
				Dim strKey As String = ""

				'Loop through each character in passcode
				For Each oneChar As Char In strPasscodeSegment
					' Reset index for matrix
					Dim intPointer As Integer = 0

					'Loop through the matrix and find each instance of the character,
					'recording its index.
					For intCharProcessPosition As Integer = 1 To Len(CAP)
						If oneChar = Mid(CAP, intCharProcessPosition, 1) Then
							' Store index value in array
							intPositions(intKeyPosition, intPointer) = intCharProcessPosition
							intPointer = intPointer + 1
						End If
					Next intCharProcessPosition
					intKeyPosition = intKeyPosition + 1
				Next

				log.AddText("Matching hashes.", True, "ValidateUserPattern")
				log.AddText("Passing to MatchHash. Code = " & strKey, True, "ValidateUserPattern")
				'recurse the array and testing the hash at each array position until it equals
				' the original hash value or the combination is exhausted
				If MatchHash(strKey, intPositions, plainTextMiphash, intLength, SHA, salt) Then
					log.AddText("Result of MatchHash = True", True, "ValidateUserPattern")

				Else
					log.AddText("Result of MatchHash = False", True, "ValidateUserPattern")
					Return False
				End If

			Next cnt

			If lastLogins IsNot Nothing Then
				log.AddText("Setting user lastloginattempt = " & lastLoginAttempt, True, "ValidateUserPattern")
				' Append the new last Login attempt to the last login collection, remove unused or out of scope
				' times and return the new last login array
				AppendLastLogin(toleranceLevel, tolerancePeriod, lastLoginAttempt, lastLogins, log)
			End If

		Catch ex As Exception
			log.AddText("An unexpected error occurred in ValidateUserPattern. " & ex.Message, True, "ValidateUserPattern")
			Return False
		Finally
			SHA.Dispose()
		End Try

		log.AddText("Result of MatchHash = True", True, "ValidateUserPattern")
		Return True

	End Function

	''' <summary>
	''' Strip the user PIN from the passcode
	''' </summary>
	''' <param name="userStoredPin">The static PIN stored for the user</param>
	''' <param name="passcode">The passcode</param>
	''' <param name="position">The expected user stored PIN position to look for</param>
	''' <param name="log">The log file</param>
	''' <returns>Returns the string without the user static PIN</returns>
	Private Shared Function StripPinfromPassCode(ByVal userStoredPin As String, ByVal passcode As String, ByVal position As Integer, ByVal log As Logfile) As String

		log.AddHeader2("StripPinfromPassCode")
		log.AddText("Received values : UserStoredPin    = (not logged)", True, "StripPinfromPassCode")
		log.AddText("                : Passcode         = (not logged)", True, "StripPinfromPassCode")
		log.AddText("                : Position         = " & position, True, "StripPinfromPassCode")

		'Check if the pin exist in the OTP

		If InStr(passcode, userStoredPin, CompareMethod.Text) > 0 Then
			log.AddText("Static PIN found in Passcode", True, "StripPinfromPassCode")

		Else
			log.AddText("Static PIN doesn't exist in Passcode", True, "StripPinfromPassCode")
			Return passcode

		End If

		Dim intLength As Integer = userStoredPin.Length
		Dim lngCounter As Integer = 1
		Dim strFind As Char = CChar(Left(userStoredPin, 1))
		Dim position1 As Integer = 1

		For Each currentChar As Char In passcode

			If currentChar = strFind Then

				If Mid(passcode, position1, intLength) = userStoredPin Then

					If position = lngCounter Then
						'Remove the PIN from the passcode
						passcode = Mid(passcode, 1, position1 - 1) + Mid(passcode, position1 + intLength)
						Exit For
					Else
						lngCounter = lngCounter + 1
					End If

				End If

			End If

			position1 = position1 + 1

		Next

		log.AddText("PIN exist in passcode. Returning Passcode.", True, "StripPinfromPassCode")
		Return passcode

	End Function

#End Region

#Region "HASH Functions"

	''' <summary>
	''' Creates an encoded CAP (Challenge Authentication Pattern) from the given parameters
	''' </summary>
	''' <param name="message">The message to use in forming the code string</param>
	''' <param name="seed">The seed used in the formation of the encoded string</param>
	''' <returns>An encoded string</returns>
	''' <remarks>IMPORTANT - For best security, the seed should NOT be stored in the same
	''' database as the profiles.</remarks>
	Public Shared Function GenerateCodeString(
	  ByVal message As String,
	  ByVal seed As String) As String

		Dim UTF8 As New System.Text.UTF8Encoding()
		Return Engine.GenerateCodeString(message, UTF8.GetBytes(seed))

	End Function

	''' <summary>
	''' Creates an encoded CAP (Challenge Authentication Pattern) from the given parameters
	''' </summary>
	''' <param name="message">The message to use in forming the code string</param>
	''' <param name="GUID">The seed used in the formation of the encoded string</param>
	''' <returns>An encoded string</returns>
	''' <remarks>IMPORTANT - For best security, the seed should NOT be stored in the same
	''' database as the profiles.</remarks>
	Public Shared Function GenerateCodeString(
	  ByVal message As String,
	  ByVal [GUID] As Guid) As String

		Return Engine.GenerateCodeString(message, [GUID].ToByteArray)

	End Function

	''' <summary>
	''' Creates an encoded CAP (Challenge Authentication Pattern) from the given parameters
	''' </summary>
	''' <param name="message">The message to use in forming the code string</param>
	''' <param name="arrByte">The seed used in the formation of the encoded string</param>
	''' <returns>An encoded string</returns>
	''' <remarks>IMPORTANT - For best security, the seed should NOT be stored in the same
	''' database as the profiles.</remarks>
	Public Shared Function GenerateCodeString(
	  ByVal message As String,
	  ByVal arrByte() As Byte) As String

		' Compute the hash for the message.
		Dim bits() As Byte = BitConverter.GetBytes(Convert.ToInt64(message))

		Dim bytHash() As Byte

		Using HMAC As New System.Security.Cryptography.HMACSHA256(arrByte)
			bytHash = HMAC.ComputeHash(bits)
		End Using

		Dim codeString As String = ""

		For Each code As Byte In bytHash
			codeString = codeString & code.ToString()
		Next

		Return codeString

	End Function

	''' <summary>
	''' returns the MIP as hash of the given MIP
	''' </summary>
	''' <param name="MIP">The MIP to hash</param>
	''' <param name="salt">the salt for the MIP generation</param>
	''' <param name="splitPositions">The number of positions to split the MIP into</param>
	''' <returns>Returns the encoded MIP value</returns>
	Public Shared Function GetMIPHash(ByVal MIP As String, ByVal salt As String, ByVal splitPositions As Integer, ByVal log As Logfile) As String

		log.AddHeader1("GetMIPHash")
		log.AddText("Received value.  User            = (not logged)", True, "GetMIPHash")
		log.AddText("                 SplitPositions  = " & splitPositions, True, "GetMIPHash")
		log.AddText("                 Salt            = " & salt, True, "GetMIPHash")

		Dim strSegment As String = String.Empty
		Dim arrPath() As String
		Dim lngFactor As Integer
		Dim pathCount As Integer
		Dim strSaltKey As String = String.Empty
		Dim blnUseSalt As Boolean

		'Remove the Trailing Comma
		If Right(MIP, 1) = "," Then
			MIP = MIP.Substring(0, MIP.Length - 1)
		End If

		blnUseSalt = Not String.IsNullOrEmpty(salt)

		Try
			arrPath = Split(MIP, ",", , CompareMethod.Binary)

			If splitPositions = 0 Then
				splitPositions = arrPath.Length
			End If

			Dim result2 = CInt(RoundUp(UBound(arrPath) / splitPositions, 1))

			lngFactor = 1
			MIP = String.Empty

			'Loop through the path and create an encoded sequence string based on each subset
			For pathCount = 1 To arrPath.Length()
				If CType((pathCount / (lngFactor * splitPositions)), Double) <= 1 Then
					strSegment = strSegment & arrPath(pathCount - 1) & ","
				Else
					'Get the salt based on the length of either the input if shorter than
					'the salt or base on the salt length.
					'If salt is too big to determine the segment to grab from the salt,
					'Grab the same amout of characters as in the segment length
					If blnUseSalt Then
						If salt.Length >= strSegment.Length Then
							strSaltKey = salt.Substring(0, strSegment.Length - 1)
						Else
							strSaltKey = salt
						End If
					End If

					MIP = MIP & GetHash(Left(strSegment, Len(strSegment) - 1), strSaltKey)
					strSegment = arrPath(pathCount - 1) & ","
					lngFactor = lngFactor + 1
				End If
			Next pathCount

			'Get the salt based on the length of either the input if shorter than
			'the salt or base on the salt length.
			'If salt is too big to determine the segment to grab from the salt,
			'Grab the same amout of characters as in the segment length
			If blnUseSalt Then
				If salt.Length >= strSegment.Length Then
					strSaltKey = salt.Substring(0, strSegment.Length - 1)
				Else
					strSaltKey = salt
				End If
			End If

			If Not String.IsNullOrEmpty(strSegment) Then
				MIP = MIP & GetHash(Left(strSegment, Len(strSegment) - 1), strSaltKey)
			End If

			log.AddText("Returning MIP  = " & MIP, True, "GetMIPHash")

			arrPath = Nothing

			Return MIP

		Catch ex As Exception
			log.AddText("An unexpected error occurred encoding pattern. " & ex.ToString(), True, "GetMIPHash")
			Throw New Exception("An unexpected error occurred encoding pattern. " & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Append LoginAttempt to the last Logins collection
	''' </summary>
	''' <param name="toleranceLevel">Tolerance Limit The number of failed log attempts during the tolerance period</param>
	''' <param name="tolerancePeriod">Tolerance Period The period an account is temporarily disabled when the tolerance limit is reached</param>
	''' <param name="lastLoginAttempt">The last log in attempt</param>
	''' <param name="lastLoginAttempts">The last log in attempts collection</param>
	''' <param name="log">The log file</param>
	Private Shared Sub AppendLastLogin(ByVal toleranceLevel As Integer, ByVal tolerancePeriod As Integer, ByVal lastLoginAttempt As String,
  ByRef lastLoginAttempts As String(), ByVal log As Logfile)

		log.AddHeader2("AppendLastLogin")

		log.AddText("Received value.  toleranceLevel   = " & toleranceLevel, True, "AppendLastLogin")
		log.AddText("                 tolerancePeriod  = " & tolerancePeriod, True, "AppendLastLogin")
		log.AddText("                 lastLoginAttempt = " & lastLoginAttempt, True, "AppendLastLogin")

		'calculate tolerance Level and remove any entries outside of the tolerance
		'period.  Add the latest login to the collection.
		Dim lngTotalTolerancePeriod As Integer = toleranceLevel * tolerancePeriod
		Dim chDate As DateTime
		Dim listLogins As New List(Of String)
		For Each strLogin As String In lastLoginAttempts
			log.AddText("Evaluating - " & strLogin, True, "AppendLastLogin")
			If Not String.IsNullOrEmpty(strLogin) Then
				log.AddText("strLogin Length: " & strLogin.Length.ToString(), True, "AppendLastLogin")
				'login format = yyyyMMddHHmm followed by a 4 digit counter
				If strLogin.Length = 16 Then

					chDate = New DateTime(CInt(Left(strLogin, 4)), CInt(Mid(strLogin, 5, 2)),
					  CInt(Mid(strLogin, 7, 2)), CInt(Mid(strLogin, 9, 2)), CInt(Mid(strLogin, 11, 2)), 0)
					log.AddText("chDate" & chDate.ToString(), True, "AppendLastLogin")
					If Math.Abs(DateDiff(DateInterval.Minute, chDate, System.DateTime.UtcNow, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) <=
				 lngTotalTolerancePeriod Then
						log.AddText("Date is in scope - adding to collection." & chDate.ToString(), True, "AppendLastLogin")
						listLogins.Add(strLogin)
					End If

				End If
			End If
		Next

		If Not listLogins.Contains(lastLoginAttempt) Then
			listLogins.Add(lastLoginAttempt)
		End If

		lastLoginAttempts = listLogins.ToArray

	End Sub

	''' <summary>
	''' Recurse an array looking for a match against the hash.
	''' </summary>
	''' <param name="patternSequence">A string containing a translation of array values to a series of integers separated by commas</param>
	''' <param name="positions">The Array to recurse</param>
	''' <param name="testdata">The Password Array to test</param>
	''' <param name="maxSymbolCount">The number of possible symbols (5 for a 25 character pattern) .will be used as an index for recursion</param>
	''' <returns>Returns True if any combination of the array matches and False if none do</returns>
	''' <remarks></remarks>
	Private Shared Function MatchHash(
 ByVal patternSequence As String,
 ByVal positions(,) As Integer,
 ByVal testdata As String,
 ByVal maxSymbolCount As Integer,
 ByRef sha As SHA1CryptoServiceProvider,
 ByRef salt As String) As Boolean
		Dim intKeys As Integer = Split(patternSequence, ",", , CompareMethod.Text).Length - 1
		Dim intPatternLength As Integer = positions.Length \ maxSymbolCount - 1

		' For each key position do the following
		For intPosition As Integer = 0 To maxSymbolCount - 1

			' If there is a number at the key position
			If positions(intKeys, intPosition) <> 0 Then

				' If we are on the last key
				If intKeys = intPatternLength Then

					' Test the key. If successfull return True
					If CompareValues(testdata, patternSequence & positions(intKeys, intPosition),
					   sha, salt) Then
						Return True
					End If
				Else

					' Recurse to the next key and pass in the first two keys.
					If MatchHash(patternSequence & positions(intKeys, intPosition) & ",",
					 positions, testdata, maxSymbolCount, sha, salt) Then
						Return True
					End If
				End If
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Gets the User specific message to generate the User OTP or OTVP
	''' </summary>
	''' <param name="currentTimePeriod">The current time period used in generating the passcode</param>
	''' <param name="lastLogins">The last logins.  If the user has been validated successfully, then it uses the last successful login time
	''' else the current time is used to generate the message</param>
	''' <param name="log">The log file</param>
	''' <returns></returns>
	Public Shared Function GetMessage(ByVal currentTimePeriod As DateTime, ByVal lastLogins As String()) As String
		Return GetMessage(currentTimePeriod, lastLogins, New Logfile)
	End Function

	Public Shared Function GetMessage(ByVal currentTimePeriod As DateTime, ByVal lastLogins As String(), ByVal log As Logfile) As String
		Return GetMessage(GetDateTime(currentTimePeriod, log), lastLogins, log)
	End Function

	''' <summary>
	''' Gets the User specific message to generate the User OTP or OTVP
	''' </summary>
	''' <param name="currentTimePeriod">The current time period used in generating the passcode.</param>
	''' <param name="lastLogins">The last logins.  If the user has been validated successfully, then it uses the last successful login time
	''' else the current time is used to generate the message</param>
	''' <param name="log">The log file</param>
	''' <returns></returns>
	Public Shared Function GetMessage(ByVal currentTimePeriod As String, ByVal lastLogins As String(), ByVal log As Logfile) As String

		log.AddHeader1("GetMessage")
		log.AddText("Received values : currentTimePeriod           = " & currentTimePeriod.ToString(), True, "GetMessage")

		Dim lngLoginPostion As Integer
		Dim blnDateExists As Boolean ' Daylight savings can cause this
		Dim lstLogins As New List(Of String)

		If lastLogins Is Nothing Then
			Return currentTimePeriod & "0000"
		End If

		If lastLogins.Length = 0 Then
			Return currentTimePeriod & "0000"
		End If

		' Only add non blank items
		For Each strLogin As String In lastLogins
			If Not String.IsNullOrEmpty(strLogin) Then
				lstLogins.Add(strLogin)
			End If
		Next

		' Sort array
		lstLogins.Sort()

		log.AddText("Received value. CurrentTimePeriod  = " & currentTimePeriod, True, "GetMessage")

		If lstLogins Is Nothing Then
			' No OTP found so must be first login
			log.AddText("Next OTP field               = 0000", True, "GetMessage")
			Return currentTimePeriod & "0000"
		End If
		If lstLogins.Count = 0 Then
			' No OTP found so must be first login
			log.AddText("Next OTP field               = 0000", True, "GetMessage")
			Return currentTimePeriod & "0000"
		End If

		blnDateExists = False

		' See how many logins have already been recorded for this time period.
		For Each currentLogin As String In lstLogins

			If String.IsNullOrEmpty(currentLogin) Then Exit For

			If StrComp(Left(currentLogin, 12), Left(currentTimePeriod, 12), CompareMethod.Text) = 0 Then
				lngLoginPostion = lngLoginPostion + 1
				blnDateExists = True
			End If
		Next

		If Not blnDateExists Then
			lngLoginPostion = 0
		End If

		log.AddText("Next OTP field               = " & lngLoginPostion.ToString, True, "GetMessage")

		Return currentTimePeriod & PadStringWithChar(lngLoginPostion.ToString, 4, "0"c)

	End Function

	''' <summary>
	''' Returns a rounded value of a number
	''' </summary>
	''' <param name="dblNumber">The number to round</param>
	''' <param name="dblRoundTo">value of 1 will return a integer rounded value, 2 will return a value rounded to 2
	'''  decimal places</param>
	''' <returns>Returns the rounded value of a number </returns>
	Private Shared Function RoundUp(ByVal dblNumber As Double, ByVal dblRoundTo As Double) As Double

		Dim dblHold As Double
		dblHold = Fix(dblNumber)

		If dblHold = dblNumber Then
			' Use defaults
			Return dblHold
		End If

		While Not dblNumber < dblHold

			If dblHold = dblNumber Then Exit While

			dblHold = dblHold + dblRoundTo

		End While
		RoundUp = dblHold

	End Function

	''' <summary>
	''' Parse an input string for Code_Entry grid. All given values will be numbered between
	''' 0 - gridSize-1 and each value will also have a number corresponding to each of gridsize-1
	''' Returns a new string that ghould also have values 0 - gridsize-1 combined together to create
	''' a string of gridsize**2
	''' A gridsize-1 must be sent in or an empty string will be returned.
	''' </summary>
	''' <param name="gridSize">The size of the grid to parse</param>
	''' <param name="codeString">The encoded string</param>
	''' <returns>Returns a getSize**2 array of numbers containing the verification code</returns>
	Private Shared Function ParseCodeString(ByVal gridSize As Integer, ByVal codeString As String) As String

		Dim strReturn As String = String.Empty
		Dim matrixSize As Integer = gridSize * gridSize
		Dim intMatrixFieldCount(gridSize - 1) As Integer
		Dim iCount As Integer
		Dim i As Integer
		Dim j As Integer


		'Second check is all the given values 0-gridsize are contained
		For iCount = 0 To gridSize - 1
			If Not codeString.Contains(iCount.ToString()) Then
				codeString = codeString & iCount.ToString()
			End If
		Next

		Dim arrVerificationCode(matrixSize - 1) As String
		i = 0
		j = 0

		'Determine the number of items for a row
		Dim lngCellsInARow As Integer = CInt(gridSize / 2)
		iCount = 0

		Do While i < matrixSize
			' Loop through the replaced code string
			For Each vMIPValue As Char In codeString

				If CInt(CStr(vMIPValue)) < gridSize AndAlso intMatrixFieldCount(CInt(CStr(vMIPValue))) < gridSize Then

					' If all cells have been filled with the minimum number of characters then exit
					If MinimumValuesHit(intMatrixFieldCount, gridSize) Then
						Exit Do
					End If

					intMatrixFieldCount(CInt(CStr(vMIPValue))) += 1

					If iCount * lngCellsInARow >= matrixSize Then
						j = j + 1
						iCount = 0
					End If

					arrVerificationCode(iCount * lngCellsInARow + j) = CStr(vMIPValue)
					iCount = iCount + 1
					' Count how many data items have been moved
					i = i + 1

				End If

			Next vMIPValue

		Loop

		For iCount = 0 To UBound(arrVerificationCode)
			strReturn = strReturn & arrVerificationCode(iCount)
		Next

		Return Left(strReturn, matrixSize)

	End Function

	''' <summary>
	''' Checks if the maximum length supported in the grid can actually be contained in the grid
	''' Checks against the entire matrix size as the passcode value can not be contained in the matrix
	''' </summary>
	''' <param name="arrPopulatedValues">The profile values</param>
	''' <param name="minAndMaxSymbolCount">The maximum length</param>
	''' <returns>Returns True if the maximum length of values cannot be contained within the matrix and returns false if the maximum length can be met</returns>
	Private Shared Function MinimumValuesHit(ByVal arrPopulatedValues() As Integer, ByVal minAndMaxSymbolCount As Integer) As Boolean

		For intCount As Integer = 0 To UBound(arrPopulatedValues) - 1
			If arrPopulatedValues(intCount) < minAndMaxSymbolCount + 1 Then
				Return False
			End If
		Next intCount

		Return True

	End Function

	''' <summary>
	''' Compares the hash password with the test password.
	''' </summary>
	''' <param name="hash">The Password Hash to compare with</param>
	''' <param name="value">The Password to test against the hash</param>
	''' <param name="sha">The CryptoServiceProvider used to test the password against the hash</param>
	''' <param name="salt">The salt value to use on the password before comparing</param>
	''' <returns>Returns True if the hash and password match or False if they don't</returns>
	''' <remarks>Combine the salt with the text to test using XOR</remarks>
	Private Shared Function CompareValues(ByVal hash As String, ByVal value As String,
	 ByRef sha As SHA1CryptoServiceProvider,
   ByRef salt As String) As Boolean

		Try
			Dim bytes() As Byte = Encoding.UTF8.GetBytes(value)

			If Not String.IsNullOrEmpty(salt) Then

				If salt.Length < value.Length Then
					' Add the entire salt
					bytes = AbstractEngine.GetXOR(bytes, Encoding.UTF8.GetBytes(salt), True)
				Else

					' Only add the required number of characters from the salt
					bytes = AbstractEngine.GetXOR(bytes, Encoding.UTF8.GetBytes(salt.Substring(0, value.Length)), True)

				End If

			End If


			Dim hashData() As Byte = sha.ComputeHash(bytes)

			Return hash = Convert.ToBase64String(hashData)
		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Pad string with missing zero's
	''' </summary>
	''' <param name="input">Input value to pad with char</param>
	''' <param name="padLength">The final string length required</param>
	''' <param name="padCharacter">The character to pad with</param>
	''' <returns></returns>
	Private Shared Function PadStringWithChar(ByVal input As String, ByVal padLength As Integer, ByVal padCharacter As Char) As String

		Dim count As Integer
		Dim returnValue As String = String.Empty

		If String.IsNullOrEmpty(input) Then
			Return input
		End If

		If input.Length < padLength Then

			For count = 0 To padLength - input.Length - 1
				returnValue = returnValue & padCharacter
			Next count
			returnValue = returnValue & input
		Else
			returnValue = input
		End If

		Return returnValue

	End Function

	''' <summary>
	''' Gets the postions in the passcode that matches the static user PIN
	''' </summary>
	''' <param name="primary">The passcode</param>
	''' <param name="match">The user static PIN</param>
	''' <returns></returns>
	Private Shared Function PinPositionsInPasscode(ByVal primary As String, ByVal match As String) As System.Collections.ArrayList

		Dim lngCounter As Integer
		Dim strFind As Char
		strFind = CChar(Left(match, 1))
		lngCounter = 1

		PinPositionsInPasscode = New ArrayList

		For Each currentChar As Char In primary
			If currentChar = strFind Then
				If Mid(primary, lngCounter, match.Length) = match Then
					PinPositionsInPasscode.Add(lngCounter)
				End If
			End If
			lngCounter = lngCounter + 1
		Next

	End Function

	''' <summary>
	''' Converts a Globally Unique Identifier (Guid)/Universally Unique Identifier (Uuid)
	''' formatted string to a Hex string
	''' </summary>
	''' <param name="guidString">The Guid/Uuid string value</param>
	''' <returns>Returns the Hex value of a generated hardware key</returns>
	Public Shared Function ConvertGuidStringtoHexString(ByVal guidString As String) As String
		Dim guid2 As Guid
		Dim deviceID As String = String.Empty
		Dim hardwareKey As New List(Of Byte)

		Dim guid1 As New Guid(guidString.Substring(0, 36))
		hardwareKey.AddRange(guid1.ToByteArray())

		If guidString.Length = 72 Then
			guid2 = New Guid(guidString.Substring(36, 36))
			hardwareKey.AddRange(guid2.ToByteArray())
		End If

		'Once the Guid/s have been converted to a Byte array they are converted to a Hex string.
		For i As Integer = 0 To hardwareKey.Count - 1
			deviceID = deviceID & PadStringWithChar(Convert.ToString(hardwareKey(i), 16), 2, "0"c)
		Next

		Return deviceID.ToUpper

	End Function

	''' <summary>
	''' Generates the hash of a string using a SHA1CryptoServiceProvider
	''' </summary>
	''' <param name="input">The input string</param>
	''' <param name="salt">The salt key to add to the input string before hashing</param>
	''' <returns>Returns the base 64 value of the has. If an error occurs an empty string is returned</returns>
	Private Shared Function GetHash(ByVal input As String, ByVal salt As String) As String

		Dim sha As New SHA1CryptoServiceProvider()
		Dim bytes() As Byte

		Try

			bytes = Encoding.UTF8.GetBytes(input)
			If Not String.IsNullOrEmpty(salt) Then
				bytes = AbstractEngine.GetXOR(bytes, Encoding.UTF8.GetBytes(salt), True)
			End If

			Return Convert.ToBase64String(sha.ComputeHash(bytes))

		Catch ex As Exception
			Return ""
		Finally
			sha.Dispose()
		End Try

	End Function

	''' <summary>
	''' Gets the Remote seed for the webservice side based on the user seed
	''' </summary>
	''' <param name="userSeed">The User seed to get the remote seed to use in the device seed geberation</param>
	''' <returns>Returns the remote seed used to create the device seed</returns>
	''' <remarks>The remote seed should be stored on the server in the same manner as the users seed.</remarks>
	Private Shared Function GetRemoteSeed(ByVal userSeed As String) As String

		Dim encodedSeed As String = String.Empty
		Dim sha As New SHA1CryptoServiceProvider()

		Try
			Dim seedBytes() As Byte
			Dim hashData() As Byte

			'Create a SHA1 hash value
			seedBytes = Encoding.ASCII.GetBytes(userSeed)

			hashData = sha.ComputeHash(seedBytes)


			For Each hashByte As Byte In hashData
				encodedSeed &= hashByte.ToString("x2")
			Next

			'Get a 10 character upper case string of the hex hash value.
			encodedSeed = encodedSeed.Substring(0, 10).ToUpper

		Catch ex As Exception
			Throw New ApplicationException("Unable to generate a remote seed. " & ex.Message)

		Finally
			sha.Dispose()
		End Try

		Return encodedSeed

	End Function

	''' <summary>
	''' Gets the Seed depending on the Token Type
	''' </summary>
	''' <param name="tokenType">The token type used to determined the seed to get</param>
	''' <param name="tokenIdentifier">The unique token identifier</param>
	''' <param name="remoteSeed">The remote seed part of the server to combine with the local seed to generate the device seed.  For service
	''' to service interfaces it's not used</param>
	''' <returns>Returns the seed array to use to generate the CAP and subsequently the verification passcode.</returns>
	''' <remarks>Combine the token seed and the token identifier using XOR.  If a remote seed is supplied then combine the output of the 
	''' 2 tokenseed elements with the remoteseed and then XOR them with the remote seed</remarks>
	Private Shared Function GetSeed(ByVal tokenType As DeviceTypes, ByVal tokenIdentifier As String, Optional ByVal remoteSeed As String = "") As Byte()

		Dim asciiCoding1 As New System.Text.UTF8Encoding()
		Dim typeSeed1 As Guid
		Dim typeSeed2 As Guid
		Dim listTokenSeed As New List(Of Byte)
		Dim listDeviceSeed As New List(Of Byte)

		If String.IsNullOrEmpty(tokenIdentifier) Then
			Throw New ApplicationException("A Token Identifier was not specified.")
		End If

		Select Case tokenType

			Case DeviceTypes.Unspecified
				Throw New ApplicationException("Token type was not specified.")

			Case DeviceTypes.WindowsDesktop
				typeSeed1 = New Guid("dab35163-9f4d-4928-b37f-42b51a4fe92f456df29d-8013-4406-ae9e-e2adc62bf7e5".Substring(0, 36))
				typeSeed2 = New Guid("dab35163-9f4d-4928-b37f-42b51a4fe92f456df29d-8013-4406-ae9e-e2adc62bf7e5".Substring(36, 36))

			Case DeviceTypes.WindowsStore
				typeSeed1 = New Guid("85ED3E52-34B6-46F4-8C23-35BBFBFE50096FA5C327-8C3C-4472-888C-650F469E5212".Substring(0, 36))
				typeSeed2 = New Guid("85ED3E52-34B6-46F4-8C23-35BBFBFE50096FA5C327-8C3C-4472-888C-650F469E5212".Substring(36, 36))

			Case DeviceTypes.WindowsPhone
				typeSeed1 = New Guid("656b60f1-a44c-41a3-a55a-f1956ae34305069224f1-157c-4c33-accc-5d263d60a2e9".Substring(0, 36))
				typeSeed2 = New Guid("656b60f1-a44c-41a3-a55a-f1956ae34305069224f1-157c-4c33-accc-5d263d60a2e9".Substring(36, 36))

			Case DeviceTypes.Android
				typeSeed1 = New Guid("177196e6-4488-44ae-ae78-39f6eb54a1c23a3f86da-5959-44f9-9a3c-a3a987d3e68b".Substring(0, 36))
				typeSeed2 = New Guid("177196e6-4488-44ae-ae78-39f6eb54a1c23a3f86da-5959-44f9-9a3c-a3a987d3e68b".Substring(36, 36))

			Case DeviceTypes.AppleiOS
				typeSeed1 = New Guid("e3061f0b-7a7d-49cf-857d-641d3f58069610aeb739-5ada-442d-80a5-0f556e53c738".Substring(0, 36))
				typeSeed2 = New Guid("e3061f0b-7a7d-49cf-857d-641d3f58069610aeb739-5ada-442d-80a5-0f556e53c738".Substring(36, 36))

			Case DeviceTypes.AppleMacOS
				typeSeed1 = New Guid("f3f55214-b7d2-45b5-a893-3b61c8e157f6ddbedafd-26ea-4465-8188-79835872ae99".Substring(0, 36))
				typeSeed2 = New Guid("f3f55214-b7d2-45b5-a893-3b61c8e157f6ddbedafd-26ea-4465-8188-79835872ae99".Substring(36, 36))

			Case DeviceTypes.BlackBerry
				typeSeed1 = New Guid("d528869c-71c7-454d-9632-4af2aae808621fec5eae-42a9-4f50-b0a6-e65960a4afa3".Substring(0, 36))
				typeSeed2 = New Guid("d528869c-71c7-454d-9632-4af2aae808621fec5eae-42a9-4f50-b0a6-e65960a4afa3".Substring(36, 36))

			Case DeviceTypes.YubiKey
				Throw New ApplicationException("YubiKey is not a supported token type for the GetSeed function.")

			Case Else
				Throw New ApplicationException("An invalid Token type was specified.")

		End Select


		listTokenSeed.AddRange(typeSeed1.ToByteArray())
		listTokenSeed.AddRange(typeSeed2.ToByteArray)

		Dim strTokenIdentifierAsBytes() As Byte
		Dim remoteSeedArray() As Byte

		strTokenIdentifierAsBytes = asciiCoding1.GetBytes(tokenIdentifier)

		remoteSeedArray = asciiCoding1.GetBytes(If(remoteSeed, ""))

		listDeviceSeed.AddRange(strTokenIdentifierAsBytes)
		listDeviceSeed.AddRange(remoteSeedArray)

		Return AbstractEngine.GetXOR(listTokenSeed.ToArray, listDeviceSeed.ToArray, True)

	End Function

#End Region


End Class
End Namespace
