' Result of ZipCodeLookupService.Lookup, which writes the Friend fields; callers read them through
' read-only properties, COM clients included via the AutoDual interface.
Option Strict On
Option Explicit On
Option Infer Off

<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class USPSZipCodeLookupResponse
	
	''' <summary>
	''' Lookup sets this True only when no step flagged a transaction error.
	''' </summary>
	Friend Successful As Boolean = False
	Friend ErrorMessage As String = ""
	''' <summary>
	''' BuildErrorResponse leaves this empty array in place when the request had no slots.
	''' </summary>
	Friend Details() As ZipCodeLookupDetail = New ZipCodeLookupDetail() {}
	Friend RequestXml As String = ""
	Friend ResponseXml As String = ""
	
	Public ReadOnly Property ResponseXMLDoc() As String
		Get
			Return ResponseXml
		End Get
	End Property
	
	Public ReadOnly Property RequestXMLDoc() As String
		Get
			Return RequestXml
		End Get
	End Property
	
	Public ReadOnly Property TransactionSuccessful() As Boolean
		Get
			Return Successful
		End Get
	End Property
	
	Public ReadOnly Property TransactionErrorMessage() As String
		Get
			Return ErrorMessage
		End Get
	End Property
	
	Public ReadOnly Property ZipCodeLookupData() As ZipCodeLookupDetail()
		Get
			Return Details
		End Get
	End Property
	
End Class
