' Holds one ZIP code's city and state lookup result in Friend fields written by
' CityStateLookupService, and exposes them to clients through read-only properties. The
' constructor marks the entry successful with an empty message; the service sets Succeeded to
' False and fills ErrorMessage for failed entries.
Imports System.Runtime.InteropServices

<ClassInterfaceAttribute(ClassInterfaceType.AutoDual)> _
Public Class CityStateLookupDetail 'this will hold the city, state and zip value pairs that will be returned from the city state lookup API

    Friend Succeeded As Boolean
    Friend ErrorMessage As String
    ''' <summary>
    ''' For failed entries this holds the ZIP as it was submitted, not a value returned by the
    ''' service.
    ''' </summary>
    Friend Zip5Value As String = ""
    Friend CityName As String = ""
    Friend StateCode As String = ""

    Public Sub New()
        Succeeded = True
        ErrorMessage = ""

    End Sub

    Public ReadOnly Property RecordErrorMessage() As String
        Get
            Return ErrorMessage
        End Get
    End Property

    Public ReadOnly Property RecordProcessedSuccessfully() As Boolean
        Get
            Return Succeeded
        End Get
    End Property

    Public ReadOnly Property State() As String
        Get
            Return StateCode
        End Get
    End Property

    Public ReadOnly Property City() As String
        Get
            Return CityName
        End Get
    End Property

    Public ReadOnly Property Zip5() As String
        Get
            Return Zip5Value
        End Get
    End Property

End Class
