' Result object that AddressValidationService fills through its Friend fields; outside code reads
' it through read-only properties, COM clients included via the AutoDual class interface.
Option Strict On
Option Explicit On
Option Infer Off

<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class USPSAddressValidationResponse

    Friend Successful As Boolean = False
    Friend ErrorMessage As String = ""
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so a response with no slots still returns a
    ''' usable array.
    ''' </summary>
    Friend Details() As AddressValidationDetail = New AddressValidationDetail() {}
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

    ''' <summary>
    ''' Returns the array itself, not a copy, so changes to its elements show through the response.
    ''' </summary>
    Public ReadOnly Property AddressValidationData() As AddressValidationDetail()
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
