' Holds the outcome of a city and state lookup. Code in the same assembly sets the Friend fields,
' and callers read them through read-only properties, COM clients included via the AutoDual class
' interface.
Option Strict On
Option Explicit On
Option Infer Off

<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class USPSCityStateLookupResponse
	
	Friend ErrorMessage As String = ""
	Friend Successful As Boolean = False
	''' <summary>
	''' Empty by default, so CityStateLookupData returns an array even when no details were set.
	''' </summary>
	Friend Details() As CityStateLookupDetail = New CityStateLookupDetail() {}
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
	
	Public ReadOnly Property CityStateLookupData() As CityStateLookupDetail()
		Get
			Return Details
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
	
End Class
