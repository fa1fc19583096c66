' Looks up ZIP codes for a batch of up to five addresses through the USPS ZipCodeLookup API and
' returns a USPSZipCodeLookupResponse with one ZipCodeLookupDetail per request slot. Lookup runs
' every step over one shared ResponseState. ValidateRequest and BuildAddressSubsetArray first swap
' the caller's array for a capped, normalized set. BuildRequestDocument then writes the URL and
' XML, and ShippingHelpers.SendUspsRequest is called on the transaction. CheckUSPSError looks for
' a request-wide error, and BuildZipCodeLookupResponse maps the reply's Address nodes back to
' slots. Once IsError is set, the parsing steps do nothing and Lookup returns BuildErrorResponse's
' output.
Option Strict On
Option Explicit On
Option Infer Off

Friend Class ZipCodeLookupService
	
	''' <summary>
	''' Test endpoint prefix, chosen when DLLValidationFlag is True; the request XML is appended
	''' straight after it.
	''' </summary>
	Private Const USPS_DLL_ZIPLOOKUP_STRING As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=ZipCodeLookup&XML="
	Private Const USPS_ZIPLOOKUP_STRING As String = "https://production.shippingapis.com/ShippingAPI.dll?API=ZipCodeLookup&XML="
	''' <summary>
	''' Slots beyond this count are dropped by BuildAddressSubsetArray, and the caller gets the
	''' shortened array back through the ByRef parameter.
	''' </summary>
	Private Const MAX_REQUEST_COUNT As Integer = 5
	
	''' <summary>
	''' Makes a fresh response holding the transaction error, with one detail per slot that echoes
	''' the requested company, street, suite, city and state and sets ProcessedSuccessfully to
	''' False; no zip fields are copied because ZipCodeLookupRecord has none.
	''' </summary>
	Private Sub BuildErrorResponse(ByVal ZipCodeLookupTransaction As ResponseState, ByRef ZipCodeLookupResponse As USPSZipCodeLookupResponse, ByVal ZipCodeLookupRequestArray() As ZipCodeLookupRecord)
		
		ZipCodeLookupResponse = New USPSZipCodeLookupResponse
		ZipCodeLookupResponse.ErrorMessage = ZipCodeLookupTransaction.TransactionErrorMessage
		' UBound is -1 for the empty array ValidateRequest makes from Nothing, leaving the default
		' empty Details.
		If UBound(ZipCodeLookupRequestArray) <> -1 Then
			
			ReDim ZipCodeLookupResponse.Details(UBound(ZipCodeLookupRequestArray))
			
			For LoopIndex As Integer = 0 To UBound(ZipCodeLookupRequestArray)
				ZipCodeLookupResponse.Details(LoopIndex) = New ZipCodeLookupDetail
				ZipCodeLookupResponse.Details(LoopIndex).Address.City = ZipCodeLookupRequestArray(LoopIndex).City
				ZipCodeLookupResponse.Details(LoopIndex).Address.Company = ZipCodeLookupRequestArray(LoopIndex).Company
				ZipCodeLookupResponse.Details(LoopIndex).Address.State = ZipCodeLookupRequestArray(LoopIndex).State
				ZipCodeLookupResponse.Details(LoopIndex).Address.StreetAddress = ZipCodeLookupRequestArray(LoopIndex).StreetAddress
				ZipCodeLookupResponse.Details(LoopIndex).Address.SuiteOrApartment = ZipCodeLookupRequestArray(LoopIndex).SuiteOrApartment
				ZipCodeLookupResponse.Details(LoopIndex).ProcessedSuccessfully = False
			Next
		End If
		
	End Sub
	' build the transaction document
	Private Sub BuildRequestDocument(ByVal ZipCodeLookupTransaction As ResponseState, ByVal ZipCodeLookupRequestArray() As ZipCodeLookupRecord, ByVal USPSLicense As UspsCredentials, ByRef DLLValidationFlag As Boolean)
		
		
		' The prefix decides which endpoint receives the request; the XML query is appended into
		' the same buffer after it.
		If DLLValidationFlag Then
			ZipCodeLookupTransaction.RequestBuffer.Append(USPS_DLL_ZIPLOOKUP_STRING)
		Else
			ZipCodeLookupTransaction.RequestBuffer.Append(USPS_ZIPLOOKUP_STRING)
		End If
		ZipCodeLookupTransaction.RequestBuffer.Append("<ZipCodeLookupRequest USERID=""" & USPSLicense.USPSUserID & """>" & vbCrLf)
		
		For AddressIndex As Integer = 0 To UBound(ZipCodeLookupRequestArray)
			' Invalid slots are skipped but the ID keeps the slot index, so with slot 1 blank the
			' IDs sent are 0 and 2. Only company, suite, street, city and state are sent.
			If ZipCodeLookupRequestArray(AddressIndex).ValidityFlag Then
				ZipCodeLookupTransaction.RequestBuffer.Append("<Address ID=""" & AddressIndex & """>")
				ZipCodeLookupTransaction.RequestBuffer.Append("<FirmName>" & ZipCodeLookupRequestArray(AddressIndex).Company & "</FirmName>")
				ZipCodeLookupTransaction.RequestBuffer.Append("<Address1>" & ZipCodeLookupRequestArray(AddressIndex).SuiteOrApartment & "</Address1>")
				ZipCodeLookupTransaction.RequestBuffer.Append("<Address2>" & ZipCodeLookupRequestArray(AddressIndex).StreetAddress & "</Address2>")
				ZipCodeLookupTransaction.RequestBuffer.Append("<City>" & ZipCodeLookupRequestArray(AddressIndex).City & "</City>")
				ZipCodeLookupTransaction.RequestBuffer.Append("<State>" & ZipCodeLookupRequestArray(AddressIndex).State & "</State>")
				ZipCodeLookupTransaction.RequestBuffer.Append("</Address>")
			End If
		Next
		
		ZipCodeLookupTransaction.RequestBuffer.Append("</ZipCodeLookupRequest>")
		
	End Sub
	
	''' <summary>
	''' Replaces the caller's array with at most MAX_REQUEST_COUNT slots. Nothing or incomplete
	''' records become blank ZipCodeLookupRecords flagged invalid; the rest are cloned, normalized
	''' and flagged valid. Returns False only when no slot is valid. Example: an empty array gives
	''' zero slots, 0 = 0, False; three records with one Nothing give 1 &lt;&gt; 3, True.
	''' </summary>
	Private Function BuildAddressSubsetArray(ByRef ZipCodeLookupRequestArray() As ZipCodeLookupRecord) As Boolean
		
		
		Dim ZipCodeLookupRequestSubsetArray() As ZipCodeLookupRecord
		Dim AddressIndex As Integer
		Dim InvalidAddressCount As Integer
		
		InvalidAddressCount = 0
		
		If UBound(ZipCodeLookupRequestArray) > (MAX_REQUEST_COUNT - 1) Then
			ReDim ZipCodeLookupRequestSubsetArray(MAX_REQUEST_COUNT - 1)
		Else
			ReDim ZipCodeLookupRequestSubsetArray(UBound(ZipCodeLookupRequestArray))
		End If
		
		For AddressIndex = 0 To (UBound(ZipCodeLookupRequestSubsetArray))
			' IsAddressComplete is HasData on the wrapped AddressRecord, the same test the
			' validation service uses.
			If (IsNothing(ZipCodeLookupRequestArray(AddressIndex)) OrElse Not (ZipCodeLookupRequestArray(AddressIndex).IsAddressComplete)) Then
				ZipCodeLookupRequestSubsetArray(AddressIndex) = New ZipCodeLookupRecord
				ZipCodeLookupRequestSubsetArray(AddressIndex).ValidityFlag = False
				InvalidAddressCount = InvalidAddressCount + 1
			Else
				
				ZipCodeLookupRequestSubsetArray(AddressIndex) = ZipCodeLookupRequestArray(AddressIndex).Clone
				ZipCodeLookupRequestSubsetArray(AddressIndex).Normalize()
				ZipCodeLookupRequestSubsetArray(AddressIndex).ValidityFlag = True
			End If
		Next
		
		' From here Lookup and the builders work on this capped array, and the caller sees it too.
		ZipCodeLookupRequestArray = ZipCodeLookupRequestSubsetArray
		Return (InvalidAddressCount <> UBound(ZipCodeLookupRequestSubsetArray) + 1)
		
	End Function
	
	Private Function ValidateRequest(ByRef ZipCodeLookupRequestArray() As ZipCodeLookupRecord) As Boolean
		
		' Nothing becomes an empty array so BuildErrorResponse can still take its UBound.
		If IsNothing(ZipCodeLookupRequestArray) Then
			ReDim ZipCodeLookupRequestArray(-1)
			Return False
		End If
		
		Return BuildAddressSubsetArray(ZipCodeLookupRequestArray)
		
	End Function
	
	''' <summary>
	''' The function name serves as the response variable and is passed ByRef to the builders, so it
	''' holds Nothing until one of them creates it. Checks run in order (records, user ID, unlock
	''' state), and the first failure supplies the message.
	''' </summary>
	Friend Function Lookup(ByVal USPSLicense As UspsCredentials, ByRef ZipCodeLookupRequestArray() As ZipCodeLookupRecord, ByVal SessionObject As UnlockManager, ByVal DLLValidationFlag As Boolean) As USPSZipCodeLookupResponse
		
		Dim ZipCodeLookupTransaction As New ResponseState
		
		SessionObject.CheckExpiry()
		
		If Not ValidateRequest(ZipCodeLookupRequestArray) Then
			ZipCodeLookupTransaction.IsError = True
			ZipCodeLookupTransaction.TransactionErrorMessage = "INVALID ADDRESS RECORD(S) DETECTED"
		Else
			
			' ValidateUserId writes its own error text through the ByRef argument, so only IsError
			' is set here.
			If Not USPSLicense.ValidateUserId(ZipCodeLookupTransaction.TransactionErrorMessage) Then
				ZipCodeLookupTransaction.IsError = True
			ElseIf Not SessionObject.IsDLLUnlocked Then
				ZipCodeLookupTransaction.IsError = True
				ZipCodeLookupTransaction.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
			Else
				' Each call reads what the previous one left in the shared transaction, so the
				' order must stay as it is.
				BuildRequestDocument(ZipCodeLookupTransaction, ZipCodeLookupRequestArray, USPSLicense, DLLValidationFlag)
				ShippingHelpers.SendUspsRequest(ZipCodeLookupTransaction)
				CheckUSPSError(ZipCodeLookupTransaction)
				BuildZipCodeLookupResponse(ZipCodeLookupTransaction, Lookup, ZipCodeLookupRequestArray)
			End If
		End If
		
		' Also catches a parse failure flagged inside BuildZipCodeLookupResponse, in which case the
		' partly built response is replaced.
		If ZipCodeLookupTransaction.IsError Then
			BuildErrorResponse(ZipCodeLookupTransaction, Lookup, ZipCodeLookupRequestArray)
		Else
			
			' Per-address failures inside Details do not prevent this; it reflects only the
			' transaction-level flag.
			Lookup.Successful = True
		End If
		
		' Filled on both paths, so an error response still carries the request and reply text the
		' transaction holds.
		Lookup.RequestXml = ZipCodeLookupTransaction.RequestBuffer.ToString
		Lookup.ResponseXml = ZipCodeLookupTransaction.XMLResponse.OuterXml
		
	End Function
	''' <summary>
	''' Builds one detail per slot. Each valid slot takes the next reply Address node in document
	''' order, matching by position rather than by the ID attribute, so slots valid, invalid, valid
	''' map to nodes 0, none and 1. Any exception, including the null node returned when the reply
	''' has fewer Address nodes than valid slots, becomes IsError with a fixed message.
	''' </summary>
	Private Sub BuildZipCodeLookupResponse(ByVal ZipCodeLookupTransaction As ResponseState, ByRef ZipCodeLookupResponse As USPSZipCodeLookupResponse, ByVal ZipCodeLookupRequestArray() As ZipCodeLookupRecord)
		
		
		Dim USPSAddressArray As Xml.XmlNodeList
		Dim USPSAddressNode As Xml.XmlNode
		
		' Advances only for valid slots.
		Dim USPSAddressArrayIndex As Integer = 0
		
		If Not ZipCodeLookupTransaction.IsError Then
			
			Try
				ZipCodeLookupResponse = New USPSZipCodeLookupResponse
				ReDim ZipCodeLookupResponse.Details(UBound(ZipCodeLookupRequestArray))
				USPSAddressArray = ZipCodeLookupTransaction.XMLResponse.SelectNodes("//ZipCodeLookupResponse/Address")
				
				For USPSAddressIndex As Integer = 0 To UBound(ZipCodeLookupRequestArray)
					ZipCodeLookupResponse.Details(USPSAddressIndex) = New ZipCodeLookupDetail
					If Not (ZipCodeLookupRequestArray(USPSAddressIndex).ValidityFlag) Then
						ZipCodeLookupResponse.Details(USPSAddressIndex).ErrorMessage = "INVALID ADDRESS INFORMATION"
						ZipCodeLookupResponse.Details(USPSAddressIndex).ProcessedSuccessfully = False
					Else
						
						USPSAddressNode = USPSAddressArray(USPSAddressArrayIndex)
						USPSAddressArrayIndex = USPSAddressArrayIndex + 1
						
						' if there is an error -- grab the error -- keep the requested address -- continue
						If USPSAddressNode.SelectNodes("./Error/Description").Count <> 0 Then
							ZipCodeLookupResponse.Details(USPSAddressIndex).ErrorMessage = ShippingHelpers.UnescapeXml(USPSAddressNode.SelectSingleNode("./Error/Description").InnerText)
							ZipCodeLookupResponse.Details(USPSAddressIndex).ProcessedSuccessfully = False
							ZipCodeLookupResponse.Details(USPSAddressIndex).Address.City = ShippingHelpers.UnescapeXml(ZipCodeLookupRequestArray(USPSAddressIndex).City)
							ZipCodeLookupResponse.Details(USPSAddressIndex).Address.Company = ShippingHelpers.UnescapeXml(ZipCodeLookupRequestArray(USPSAddressIndex).Company)
							ZipCodeLookupResponse.Details(USPSAddressIndex).Address.State = ShippingHelpers.UnescapeXml(ZipCodeLookupRequestArray(USPSAddressIndex).State)
							ZipCodeLookupResponse.Details(USPSAddressIndex).Address.StreetAddress = ShippingHelpers.UnescapeXml(ZipCodeLookupRequestArray(USPSAddressIndex).StreetAddress)
							ZipCodeLookupResponse.Details(USPSAddressIndex).Address.SuiteOrApartment = ShippingHelpers.UnescapeXml(ZipCodeLookupRequestArray(USPSAddressIndex).SuiteOrApartment)
						Else
							
							' Only elements the reply contains overwrite the fresh detail; a
							' missing one keeps the AddressRecord default rather than the
							' requested value, and ProcessedSuccessfully keeps its default True.
							If USPSAddressNode.SelectNodes("./FirmName").Count <> 0 Then
								ZipCodeLookupResponse.Details(USPSAddressIndex).Address.Company = ShippingHelpers.UnescapeXml(USPSAddressNode.SelectSingleNode("./FirmName").InnerText)
							End If
							
							If USPSAddressNode.SelectNodes("./Address1").Count <> 0 Then
								ZipCodeLookupResponse.Details(USPSAddressIndex).Address.SuiteOrApartment = ShippingHelpers.UnescapeXml(USPSAddressNode.SelectSingleNode("./Address1").InnerText)
							End If
							
							If USPSAddressNode.SelectNodes("./Address2").Count <> 0 Then
								ZipCodeLookupResponse.Details(USPSAddressIndex).Address.StreetAddress = ShippingHelpers.UnescapeXml(USPSAddressNode.SelectSingleNode("./Address2").InnerText)
							End If
							
							If USPSAddressNode.SelectNodes("./City").Count <> 0 Then
								ZipCodeLookupResponse.Details(USPSAddressIndex).Address.City = ShippingHelpers.UnescapeXml(USPSAddressNode.SelectSingleNode("./City").InnerText)
							End If
							
							If USPSAddressNode.SelectNodes("./State").Count <> 0 Then
								ZipCodeLookupResponse.Details(USPSAddressIndex).Address.State = ShippingHelpers.UnescapeXml(USPSAddressNode.SelectSingleNode("./State").InnerText)
							End If
							
							' Zip5 and Zip4 are stored without UnescapeXml, unlike the text
							' fields.
							If USPSAddressNode.SelectNodes("./Zip5").Count <> 0 Then
								ZipCodeLookupResponse.Details(USPSAddressIndex).Address.Zip5 = USPSAddressNode.SelectSingleNode("./Zip5").InnerText
							End If
							
							If USPSAddressNode.SelectNodes("./Zip4").Count <> 0 Then
								ZipCodeLookupResponse.Details(USPSAddressIndex).Address.Zip4 = USPSAddressNode.SelectSingleNode("./Zip4").InnerText
							End If
						End If
						
					End If
				Next
				
			Catch ZipCodeLookupException As Exception
				
				' The partly built Details stay on the response until Lookup replaces it via
				' BuildErrorResponse.
				ZipCodeLookupTransaction.IsError = True
				ZipCodeLookupTransaction.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
				
			End Try
			
		End If
		
	End Sub
	
	''' <summary>
	''' Looks for an Error element at the document root. Per-address errors are handled in
	''' BuildZipCodeLookupResponse. Skipped if sending already failed.
	''' </summary>
	Private Sub CheckUSPSError(ByVal USPSTransaction As ResponseState)
		
		If Not USPSTransaction.IsError Then
			' The path is relative to XMLResponse itself, so only an Error element directly under
			' it counts, not one inside an Address node.
			If USPSTransaction.XMLResponse.SelectNodes("./Error").Count <> 0 Then
				USPSTransaction.IsError = True
				If USPSTransaction.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
					' An Error without a Description still fails the whole request, with this
					' fixed message.
					USPSTransaction.TransactionErrorMessage = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"
				Else
					USPSTransaction.TransactionErrorMessage = USPSTransaction.XMLResponse.SelectSingleNode("./Error/Description").InnerText
				End If
				
			End If
		End If
		
	End Sub
	
End Class
