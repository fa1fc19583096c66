' Sends a batch of up to five addresses to the USPS Verify API and returns a
' USPSAddressValidationResponse with one detail per request slot. Validate runs every step over
' one shared ResponseState. ValidateRequest and BuildAddressSubsetArray first swap the caller's
' array for a capped, sanitized set whose ValidityFlag marks usable slots. BuildRequestDocument
' then writes the URL and XML, and ShippingHelpers.SendUspsRequest is called on the transaction.
' CheckUSPSError looks for a request-wide error, and BuildVerifyResponse maps the reply's Address
' nodes back to slots. Once IsError is set, the two parsing steps do nothing and Validate returns
' BuildErrorResponse's output instead.
Option Strict On
Option Explicit On
Option Infer Off

Friend Class AddressValidationService
	
	''' <summary>
	''' Test endpoint prefix, chosen by BuildRequestDocument when DLLValidationFlag is True; the
	''' request XML is appended directly after it, so the buffer holds the whole request URL.
	''' </summary>
	Private Const USPS_DLL_VERIFY_STRING As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=Verify&XML="
	''' <summary>
	''' Production endpoint prefix, used when DLLValidationFlag is False.
	''' </summary>
	Private Const USPS_VERIFY_STRING As String = "https://production.shippingapis.com/ShippingAPI.dll?API=Verify&XML="
	''' <summary>
	''' Cap on slots per call; BuildAddressSubsetArray drops records past this count, so a caller
	''' passing seven records gets back an array of five.
	''' </summary>
	Private Const MAX_REQUEST_COUNT As Integer = 5
	
	
	''' <summary>
	''' Replaces any partly built response with a fresh one carrying the transaction error, and
	''' gives every slot a detail that echoes the requested address with AddressSucceeded False, so
	''' callers still get one entry per slot; slots blanked by BuildAddressSubsetArray echo an empty
	''' AddressRecord.
	''' </summary>
	Private Sub BuildErrorResponse(ByVal AddressValidationTransaction As ResponseState, ByRef AddressValidationResponse As USPSAddressValidationResponse, ByVal AddressValidationRequestArray() As AddressRecord)
		
		AddressValidationResponse = New USPSAddressValidationResponse
		AddressValidationResponse.ErrorMessage = AddressValidationTransaction.TransactionErrorMessage
		' The empty array ValidateRequest makes from Nothing has UBound -1, so Details keeps the
		' response's default empty array.
		If UBound(AddressValidationRequestArray) <> -1 Then
			
			ReDim AddressValidationResponse.Details(UBound(AddressValidationRequestArray))
			
			For LoopIndex As Integer = 0 To UBound(AddressValidationRequestArray)
				AddressValidationResponse.Details(LoopIndex) = New AddressValidationDetail
				AddressValidationResponse.Details(LoopIndex).Record.City = AddressValidationRequestArray(LoopIndex).City
				AddressValidationResponse.Details(LoopIndex).Record.Company = AddressValidationRequestArray(LoopIndex).Company
				AddressValidationResponse.Details(LoopIndex).Record.State = AddressValidationRequestArray(LoopIndex).State
				AddressValidationResponse.Details(LoopIndex).Record.StreetAddress = AddressValidationRequestArray(LoopIndex).StreetAddress
				AddressValidationResponse.Details(LoopIndex).Record.SuiteOrApartment = AddressValidationRequestArray(LoopIndex).SuiteOrApartment
				AddressValidationResponse.Details(LoopIndex).Record.Zip4 = AddressValidationRequestArray(LoopIndex).Zip4
				AddressValidationResponse.Details(LoopIndex).Record.Zip5 = AddressValidationRequestArray(LoopIndex).Zip5
				AddressValidationResponse.Details(LoopIndex).AddressSucceeded = False
			Next
		End If
		
	End Sub
	
	''' <summary>
	''' Writes the endpoint prefix plus an AddressValidateRequest document into RequestBuffer,
	''' carrying the user ID in the USERID attribute and the field values as they stand after
	''' SanitizeFields.
	''' </summary>
	Private Sub BuildRequestDocument(ByVal AddressValidationTransaction As ResponseState, ByVal AddressValidationRequestArray() As AddressRecord, ByVal USPSLicense As UspsCredentials, ByRef DLLValidationFlag As Boolean)
		
		If DLLValidationFlag Then
			AddressValidationTransaction.RequestBuffer.Append(USPS_DLL_VERIFY_STRING)
		Else
			AddressValidationTransaction.RequestBuffer.Append(USPS_VERIFY_STRING)
		End If
		AddressValidationTransaction.RequestBuffer.Append("<AddressValidateRequest USERID=""" & USPSLicense.USPSUserID & """>" & vbCrLf)
		
		For AddressIndex As Integer = 0 To UBound(AddressValidationRequestArray)
			' Invalid slots are left out of the XML, but the ID attribute keeps the slot index, so
			' with slot 1 blank the IDs sent are 0 and 2.
			If AddressValidationRequestArray(AddressIndex).ValidityFlag Then
				AddressValidationTransaction.RequestBuffer.Append("<Address ID=""" & AddressIndex & """>")
				AddressValidationTransaction.RequestBuffer.Append("<FirmName>" & AddressValidationRequestArray(AddressIndex).Company & "</FirmName>")
				' Suite or apartment goes in Address1 and the street in Address2;
				' BuildVerifyResponse reads them back with the same mapping.
				AddressValidationTransaction.RequestBuffer.Append("<Address1>" & AddressValidationRequestArray(AddressIndex).SuiteOrApartment & "</Address1>")
				AddressValidationTransaction.RequestBuffer.Append("<Address2>" & AddressValidationRequestArray(AddressIndex).StreetAddress & "</Address2>")
				AddressValidationTransaction.RequestBuffer.Append("<City>" & AddressValidationRequestArray(AddressIndex).City & "</City>")
				AddressValidationTransaction.RequestBuffer.Append("<State>" & AddressValidationRequestArray(AddressIndex).State & "</State>")
				AddressValidationTransaction.RequestBuffer.Append("<Zip5>" & AddressValidationRequestArray(AddressIndex).Zip5 & "</Zip5>")
				AddressValidationTransaction.RequestBuffer.Append("<Zip4>" & AddressValidationRequestArray(AddressIndex).Zip4 & "</Zip4>")
				AddressValidationTransaction.RequestBuffer.Append("</Address>")
			End If
		Next
		AddressValidationTransaction.RequestBuffer.Append("</AddressValidateRequest>")
		
	End Sub
	
	''' <summary>
	''' Replaces the caller's array (ByRef) with a new one of at most MAX_REQUEST_COUNT slots. A
	''' Nothing or HasData-false entry becomes a blank record flagged invalid; every other entry is
	''' taken through CopyRecord, sanitized and flagged valid. Returns False only when no slot is
	''' valid. Example: seven records with entries 1 and 3 Nothing give five slots, two invalid, 2
	''' &lt;&gt; 5, True; an empty array gives zero slots, 0 = 0, False.
	''' </summary>
	Private Function BuildAddressSubsetArray(ByRef AddressValidationRequestArray() As AddressRecord) As Boolean
		
		
		Dim AddressValidationRequestSubsetArray() As AddressRecord
		Dim AddressIndex As Integer
		Dim InvalidAddressCount As Integer
		
		InvalidAddressCount = 0
		
		' UBound 4 already means five entries, so any higher UBound is over the cap.
		If UBound(AddressValidationRequestArray) > (MAX_REQUEST_COUNT - 1) Then
			ReDim AddressValidationRequestSubsetArray(MAX_REQUEST_COUNT - 1)
		Else
			ReDim AddressValidationRequestSubsetArray(UBound(AddressValidationRequestArray))
		End If
		
		For AddressIndex = 0 To (UBound(AddressValidationRequestSubsetArray))
			If (IsNothing(AddressValidationRequestArray(AddressIndex)) OrElse Not (AddressValidationRequestArray(AddressIndex).HasData)) Then
				AddressValidationRequestSubsetArray(AddressIndex) = New AddressRecord
				AddressValidationRequestSubsetArray(AddressIndex).ValidityFlag = False
				InvalidAddressCount = InvalidAddressCount + 1
			Else
				
				AddressValidationRequestSubsetArray(AddressIndex) = AddressValidationRequestArray(AddressIndex).CopyRecord
				AddressValidationRequestSubsetArray(AddressIndex).SanitizeFields()
				AddressValidationRequestSubsetArray(AddressIndex).ValidityFlag = True
			End If
		Next
		
		' From here the caller and every later step index details by this capped array's slots.
		AddressValidationRequestArray = AddressValidationRequestSubsetArray
		Return (InvalidAddressCount <> UBound(AddressValidationRequestSubsetArray) + 1)
		
	End Function
	
	''' <summary>
	''' Turns a Nothing array into an empty one so BuildErrorResponse can still take its UBound, and
	''' reports the request invalid.
	''' </summary>
	Private Function ValidateRequest(ByRef AddressValidationRequestArray() As AddressRecord) As Boolean
		
		
		If IsNothing(AddressValidationRequestArray) Then
			ReDim AddressValidationRequestArray(-1)
			Return False
		End If
		
		Return BuildAddressSubsetArray(AddressValidationRequestArray)
		
	End Function
	
	''' <summary>
	''' The function name serves as the response variable and is passed ByRef to the builders, so it
	''' stays Nothing until BuildVerifyResponse or BuildErrorResponse creates it. Checks run in a
	''' fixed order (records, user ID, unlock state), and the first failure supplies the message.
	''' </summary>
	Friend Function Validate(ByVal USPSLicense As UspsCredentials, ByRef AddressValidationRequestArray() As AddressRecord, ByVal SessionObject As UnlockManager, ByVal DLLValidationFlag As Boolean) As USPSAddressValidationResponse
		
		Dim AddressValidationTransaction As New ResponseState
		SessionObject.CheckExpiry()
		
		If Not ValidateRequest(AddressValidationRequestArray) Then
			AddressValidationTransaction.IsError = True
			AddressValidationTransaction.TransactionErrorMessage = "INVALID ADDRESS RECORD(S) DETECTED"
		Else
			
			' ValidateUserId writes its own message into TransactionErrorMessage through the ByRef
			' argument, so only IsError is set here.
			If Not USPSLicense.ValidateUserId(AddressValidationTransaction.TransactionErrorMessage) Then
				AddressValidationTransaction.IsError = True
			ElseIf Not SessionObject.IsDLLUnlocked Then
				AddressValidationTransaction.IsError = True
				AddressValidationTransaction.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
			Else
				' These four calls must stay in this order, since each reads what the previous one
				' left in the shared transaction: request buffer, reply XML, IsError.
				BuildRequestDocument(AddressValidationTransaction, AddressValidationRequestArray, USPSLicense, DLLValidationFlag)
				ShippingHelpers.SendUspsRequest(AddressValidationTransaction)
				CheckUSPSError(AddressValidationTransaction)
				BuildVerifyResponse(AddressValidationTransaction, Validate, AddressValidationRequestArray)
			End If
		End If
		
		
		' IsError may have been set before BuildVerifyResponse ran or by its Catch; in each case
		' the built response is replaced by the error form.
		If AddressValidationTransaction.IsError Then
			BuildErrorResponse(AddressValidationTransaction, Validate, AddressValidationRequestArray)
		Else
			
			' Per-address failures recorded in Details do not stop this; Successful only means no
			' transaction-level error was flagged.
			Validate.Successful = True
		End If
		
		' Set on both paths, so an error response still carries whatever request and reply text
		' the transaction holds.
		Validate.RequestXml = AddressValidationTransaction.RequestBuffer.ToString
		Validate.ResponseXml = AddressValidationTransaction.XMLResponse.OuterXml
		
	End Function
	
	''' <summary>
	''' Sets AlteredFlag when street, suite, city, state, Zip5 or Zip4 differs between the sanitized
	''' request record and the detail, and never clears it. Company is not compared, so a changed
	''' firm name alone leaves the flag as it was. Example: an empty requested Zip4 against a filled
	''' Zip4 in the reply is a mismatch and sets the flag.
	''' </summary>
	Private Sub CheckForChildAddressAlterations(ByVal AddressInformationRecord As AddressRecord, ByVal ChildAddressValidationRecord As AddressValidationDetail)
		
		
		If Not (AddressInformationRecord.StreetAddress = ChildAddressValidationRecord.StreetAddress) _
			OrElse Not (AddressInformationRecord.SuiteOrApartment = ChildAddressValidationRecord.SuiteOrApartment) _
			OrElse Not (AddressInformationRecord.City = ChildAddressValidationRecord.City) _
			OrElse Not (AddressInformationRecord.State = ChildAddressValidationRecord.State) _
			OrElse Not (AddressInformationRecord.Zip5 = ChildAddressValidationRecord.Zip5) _
			OrElse Not (AddressInformationRecord.Zip4 = ChildAddressValidationRecord.Zip4) Then
			ChildAddressValidationRecord.AlteredFlag = True
		End If
		
	End Sub
	
	
	''' <summary>
	''' Builds one detail per request slot. Invalid slots get a fixed error text, and each valid
	''' slot takes the next reply Address node in document order, so the match relies on position,
	''' not on the ID attribute: slots valid, invalid, valid take node 0, none, node 1. Any
	''' exception, including the null node returned when the reply has fewer Address nodes than
	''' valid slots, becomes IsError with a fixed message.
	''' </summary>
	Private Sub BuildVerifyResponse(ByVal AddressValidationTransaction As ResponseState, ByRef AddressValidationResponse As USPSAddressValidationResponse, ByVal AddressValidationRequestArray() As AddressRecord)
		
		Dim USPSAddressValidationArray As Xml.XmlNodeList
		Dim USPSAddressValidationNode As Xml.XmlNode
		
		' Counts reply nodes consumed; it advances only for valid slots.
		Dim USPSAddressValidationArrayIndex As Integer = 0
		
		If Not AddressValidationTransaction.IsError Then
			
			Try
				AddressValidationResponse = New USPSAddressValidationResponse
				ReDim AddressValidationResponse.Details(UBound(AddressValidationRequestArray))
				
				' The // path matches AddressValidateResponse at any depth, and the list keeps
				' document order.
				USPSAddressValidationArray = AddressValidationTransaction.XMLResponse.SelectNodes("//AddressValidateResponse/Address")
				
				For USPSAddressIndex As Integer = 0 To UBound(AddressValidationRequestArray)
					AddressValidationResponse.Details(USPSAddressIndex) = New AddressValidationDetail
					If Not (AddressValidationRequestArray(USPSAddressIndex).ValidityFlag) Then
						AddressValidationResponse.Details(USPSAddressIndex).AddressErrorText = "INVALID ADDRESS INFORMATION"
						AddressValidationResponse.Details(USPSAddressIndex).AddressSucceeded = False
					Else
						
						USPSAddressValidationNode = USPSAddressValidationArray(USPSAddressValidationArrayIndex)
						USPSAddressValidationArrayIndex = USPSAddressValidationArrayIndex + 1
						
						' if there is an error -- grab the error -- keep the requested address -- continue
						If USPSAddressValidationNode.SelectNodes("./Error/Description").Count <> 0 Then
							AddressValidationResponse.Details(USPSAddressIndex).AddressErrorText = ShippingHelpers.UnescapeXml(USPSAddressValidationNode.SelectSingleNode("./Error/Description").InnerText)
							AddressValidationResponse.Details(USPSAddressIndex).AddressSucceeded = False
							AddressValidationResponse.Details(USPSAddressIndex).Record.City = ShippingHelpers.UnescapeXml(AddressValidationRequestArray(USPSAddressIndex).City)
							AddressValidationResponse.Details(USPSAddressIndex).Record.Company = ShippingHelpers.UnescapeXml(AddressValidationRequestArray(USPSAddressIndex).Company)
							AddressValidationResponse.Details(USPSAddressIndex).Record.State = ShippingHelpers.UnescapeXml(AddressValidationRequestArray(USPSAddressIndex).State)
							AddressValidationResponse.Details(USPSAddressIndex).Record.StreetAddress = ShippingHelpers.UnescapeXml(AddressValidationRequestArray(USPSAddressIndex).StreetAddress)
							AddressValidationResponse.Details(USPSAddressIndex).Record.SuiteOrApartment = ShippingHelpers.UnescapeXml(AddressValidationRequestArray(USPSAddressIndex).SuiteOrApartment)
							AddressValidationResponse.Details(USPSAddressIndex).Record.Zip4 = ShippingHelpers.UnescapeXml(AddressValidationRequestArray(USPSAddressIndex).Zip4)
							AddressValidationResponse.Details(USPSAddressIndex).Record.Zip5 = ShippingHelpers.UnescapeXml(AddressValidationRequestArray(USPSAddressIndex).Zip5)
						Else
							
							' ReturnText is stored trimmed as WarningText without marking the slot
							' failed.
							If USPSAddressValidationNode.SelectNodes("./ReturnText").Count <> 0 Then
								AddressValidationResponse.Details(USPSAddressIndex).WarningText = ShippingHelpers.UnescapeXml(USPSAddressValidationNode.SelectSingleNode("./ReturnText").InnerText.Trim())
							End If
							
							
							' Only elements present in the reply overwrite the fresh detail; an
							' element the reply leaves out keeps the detail's default, not the
							' requested value.
							If USPSAddressValidationNode.SelectNodes("./FirmName").Count <> 0 Then
								AddressValidationResponse.Details(USPSAddressIndex).Record.Company = ShippingHelpers.UnescapeXml(USPSAddressValidationNode.SelectSingleNode("./FirmName").InnerText)
							End If
							
							
							If USPSAddressValidationNode.SelectNodes("./Address1").Count <> 0 Then
								AddressValidationResponse.Details(USPSAddressIndex).Record.SuiteOrApartment = ShippingHelpers.UnescapeXml(USPSAddressValidationNode.SelectSingleNode("./Address1").InnerText)
							End If
							
							
							If USPSAddressValidationNode.SelectNodes("./Address2").Count <> 0 Then
								AddressValidationResponse.Details(USPSAddressIndex).Record.StreetAddress = ShippingHelpers.UnescapeXml(USPSAddressValidationNode.SelectSingleNode("./Address2").InnerText)
							End If
							
							
							If USPSAddressValidationNode.SelectNodes("./City").Count <> 0 Then
								AddressValidationResponse.Details(USPSAddressIndex).Record.City = ShippingHelpers.UnescapeXml(USPSAddressValidationNode.SelectSingleNode("./City").InnerText)
							End If
							
							
							If USPSAddressValidationNode.SelectNodes("./State").Count <> 0 Then
								AddressValidationResponse.Details(USPSAddressIndex).Record.State = ShippingHelpers.UnescapeXml(USPSAddressValidationNode.SelectSingleNode("./State").InnerText)
							End If
							
							
							' Zip codes are copied without UnescapeXml, unlike the text fields.
							If USPSAddressValidationNode.SelectNodes("./Zip5").Count <> 0 Then
								AddressValidationResponse.Details(USPSAddressIndex).Record.Zip5 = USPSAddressValidationNode.SelectSingleNode("./Zip5").InnerText
							End If
							
							
							If USPSAddressValidationNode.SelectNodes("./Zip4").Count <> 0 Then
								AddressValidationResponse.Details(USPSAddressIndex).Record.Zip4 = USPSAddressValidationNode.SelectSingleNode("./Zip4").InnerText
							End If
							
							' Runs after all reply fields are copied, comparing them with the
							' request slot.
							CheckForChildAddressAlterations(AddressValidationRequestArray(USPSAddressIndex), AddressValidationResponse.Details(USPSAddressIndex))
						End If
					End If
				Next
			Catch e As Exception
				' The partly filled Details stay on the response until Validate sees IsError and
				' replaces it via BuildErrorResponse.
				AddressValidationTransaction.IsError = True
				AddressValidationTransaction.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
			End Try
		End If
		
	End Sub
	
	''' <summary>
	''' An Error element directly under XMLResponse means the whole request failed; its Description
	''' becomes the transaction message, or a fixed text when there is none. Per-address errors sit
	''' under Address nodes and are left to BuildVerifyResponse.
	''' </summary>
	Private Sub CheckUSPSError(ByVal USPSTransaction As ResponseState)
		
		' Skipped when an error is already flagged, so the earlier message is kept.
		If Not USPSTransaction.IsError Then
			If USPSTransaction.XMLResponse.SelectNodes("./Error").Count <> 0 Then
				USPSTransaction.IsError = True
				If USPSTransaction.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
					USPSTransaction.TransactionErrorMessage = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"
				Else
					USPSTransaction.TransactionErrorMessage = USPSTransaction.XMLResponse.SelectSingleNode("./Error/Description").InnerText
				End If
				
			End If
		End If
		
	End Sub
	
End Class
