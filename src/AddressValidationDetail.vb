' Carries the outcome for one address back to the caller: assembly code fills the Friend fields
' and the wrapped AddressRecord, and COM or .NET clients read them through read-only properties.
' The defaults describe a successful, unaltered address with no messages, so a detail reports
' success unless processing sets AddressSucceeded to False.
Imports System.Runtime.InteropServices

<ClassInterfaceAttribute(ClassInterfaceType.AutoDual)> _
Public Class AddressValidationDetail

    Friend WarningText As String = ""
    Friend AlteredFlag As Boolean = False
    ''' <summary>
    ''' Starts as an empty record, so the address getters below return empty strings until assembly
    ''' code fills it.
    ''' </summary>
    Friend Record As New AddressRecord
    Friend AddressSucceeded As Boolean = True
    Friend AddressErrorText As String = ""

    Public Sub New()

    End Sub

    Public ReadOnly Property AddressErrorMessage() As String
        Get
            Return AddressErrorText
        End Get

    End Property

    Public ReadOnly Property AddressProcessedSuccessfully() As Boolean
        Get
            Return AddressSucceeded
        End Get
    End Property

    ''' <summary>
    ''' Read through Record's getters, so these return the trimmed, upper-cased values its setters
    ''' stored.
    ''' </summary>
    Public ReadOnly Property Zip5() As String

        Get
            Return Record.Zip5
        End Get

    End Property

    Public ReadOnly Property Zip4() As String

        Get
            Return Record.Zip4
        End Get

    End Property

    Public ReadOnly Property State() As String

        Get
            Return Record.State
        End Get

    End Property

    Public ReadOnly Property City() As String
        Get
            Return Record.City
        End Get

    End Property

    Public ReadOnly Property SuiteOrApartment() As String

        Get
            Return Record.SuiteOrApartment
        End Get

    End Property

    Public ReadOnly Property StreetAddress() As String

        Get
            Return Record.StreetAddress
        End Get

    End Property

    Public ReadOnly Property Company() As String

        Get
            Return Record.Company

        End Get

    End Property


    Public ReadOnly Property WasAddressAltered() As Boolean
        Get
            Return AlteredFlag
        End Get

    End Property

    Public ReadOnly Property WarningMessage() As String

        Get
            Return WarningText
        End Get

    End Property


End Class
