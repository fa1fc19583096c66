' Holds the USPS user ID that both services place in the USERID attribute of each request; it is
' trimmed on assignment and checked before sending.
Option Strict On
Option Explicit On
Option Infer Off

Friend Class UspsCredentials
	
	Private USPSUserIDValue As String = ""
	
	''' <summary>
	''' Runs StripMarkupChars on the stored ID before testing it; VB's = treats vbNullString and an
	''' empty string alike, so an empty ID fails.
	''' </summary>
	Friend Function ValidateUserId(ByRef ErrorMessage As String) As Boolean
		
		ShippingHelpers.StripMarkupChars(USPSUserIDValue)
		
		If USPSUserIDValue = vbNullString Then
			ErrorMessage = "INVALID USPS USER ID IN LICENSE OBJECT"
			Return False
		End If
		
		Return True
		
	End Function
	
	Public Property USPSUserID() As String
		Get
			
			Return USPSUserIDValue
			
		End Get
		Set(ByVal Value As String)
			
			' Assigning Nothing is ignored and keeps the previous ID.
			If Not IsNothing(Value) Then
				USPSUserIDValue = Value.Trim
			End If
			
		End Set
	End Property
	
End Class
