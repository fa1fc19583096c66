' One result slot of a ZIP code lookup. ZipCodeLookupService writes the address, status and error
' text into the Friend fields, and read-only properties expose them, through the AutoDual class
' interface for COM clients too.
Option Strict On
Option Explicit On
Option Infer Off

<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class ZipCodeLookupDetail
	
	Friend Address As AddressRecord = New AddressRecord
	
	''' <summary>
	''' Starts True; the service sets it False only for invalid slots, per-address errors and the
	''' error response, so a slot filled from a good reply keeps True.
	''' </summary>
	Friend ProcessedSuccessfully As Boolean = True
	Friend ErrorMessage As String = ""
	
	Public ReadOnly Property AddressErrorMessage() As String
		Get
			Return ErrorMessage
		End Get
	End Property
	
	Public ReadOnly Property AddressProcessedSuccessfully() As Boolean
		Get
			Return ProcessedSuccessfully
		End Get
	End Property
	
	''' <summary>
	''' Every address getter reads the wrapped AddressRecord, which holds the reply's values, or the
	''' requested ones after an error.
	''' </summary>
	Public ReadOnly Property City() As String
		Get
			Return Address.City
		End Get
	End Property
	
	Public ReadOnly Property StreetAddress() As String
		Get
			Return Address.StreetAddress
		End Get
	End Property
	
	Public ReadOnly Property SuiteOrApartment() As String
		Get
			Return Address.SuiteOrApartment
		End Get
	End Property
	
	Public ReadOnly Property State() As String
		Get
			Return Address.State
		End Get
	End Property
	
	Public ReadOnly Property Zip4() As String
		Get
			Return Address.Zip4
		End Get
	End Property
	
	Public ReadOnly Property Zip5() As String
		Get
			Return Address.Zip5
		End Get
	End Property
	
	Public ReadOnly Property Company() As String
		Get
			Return Address.Company
		End Get
	End Property
	
End Class
