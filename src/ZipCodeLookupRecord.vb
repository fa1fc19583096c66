Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Wraps an AddressRecord and exposes only the fields a ZIP lookup sends. There are no Zip5 or Zip4
''' properties.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class ZipCodeLookupRecord
	
	Dim Address As AddressRecord = New AddressRecord
	' clean up the fields of the address record
	Friend Sub Normalize()
		
		Address.SanitizeFields()
		
	End Sub
	' create a clone of the address object
	Friend Function Clone() As ZipCodeLookupRecord
		
		' The new wrapper holds the result of CopyRecord, so Normalize on the clone works on that
		' record.
		Clone = New ZipCodeLookupRecord
		
		Clone.Address = Address.CopyRecord
		
	End Function
	' make sure that the address is a valid address for request submission
	Friend Function IsAddressComplete() As Boolean
		
		Return Address.HasData()
		
	End Function
	
	''' <summary>
	''' Stored in the inner record's IsValid. It is Friend, so COM callers cannot set it; the
	''' service sets it while building the batch.
	''' </summary>
	Friend Property ValidityFlag() As Boolean
		Get
			Return Address.IsValid
		End Get
		Set(ByVal Value As Boolean)
			Address.IsValid = Value
		End Set
	End Property
	
	Public Property Company() As String
		Get
			Return Address.Company
		End Get
		' company name
		Set(ByVal Value As String)
			Address.Company = Value
		End Set
	End Property
	' address Line 2
	Public Property StreetAddress() As String
		Get
			Return Address.StreetAddress
		End Get
		' address Line 2
		Set(ByVal Value As String)
			Address.StreetAddress = Value
		End Set
	End Property
	' address Line 1
	Public Property SuiteOrApartment() As String
		Get
			Return Address.SuiteOrApartment
		End Get
		' address Line 1
		Set(ByVal Value As String)
			Address.SuiteOrApartment = Value
		End Set
	End Property
	' city
	Public Property City() As String
		Get
			Return Address.City
		End Get
		' city
		Set(ByVal Value As String)
			Address.City = Value
		End Set
	End Property
	' state
	Public Property State() As String
		Get
			Return Address.State
		End Get
		' state
		Set(ByVal Value As String)
			Address.State = Value
		End Set
	End Property
	
End Class
