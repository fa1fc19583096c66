' Holds one postal address and normalizes what arrives through the public setters: text is trimmed
' and upper-cased, and both ZIP setters go through AssignZip, which can split a combined ZIP+4
' into its two parts. Setters ignore Nothing and the constructor starts every field as an empty
' string, so the getters never return Nothing. Assembly code can copy a record, strip markup
' characters with SanitizeFields, and test HasData to find empty records.
Imports System.Runtime.InteropServices

<ClassInterfaceAttribute(ClassInterfaceType.AutoDual)> _
Public Class AddressRecord
    Private _sStreetAddress, _sSuiteOrApartment, _sCity, _sState, _sZip5, _sZip4, _sCompany As String

    Friend IsValid As Boolean

    Public Sub New()

        _sStreetAddress = ""
        _sSuiteOrApartment = ""
        _sCity = ""
        _sState = ""
        _sZip5 = ""
        _sZip4 = ""
        _sCompany = ""
        IsValid = True

    End Sub

    ''' <summary>
    ''' Copies the fields directly instead of going through the setters, so values and the IsValid
    ''' flag carry over exactly, with no trimming or ZIP splitting.
    ''' </summary>
    Friend Function CopyRecord() As AddressRecord

        Dim RecordCopy As New AddressRecord

        RecordCopy._sStreetAddress = _sStreetAddress
        RecordCopy._sSuiteOrApartment = _sSuiteOrApartment
        RecordCopy._sCity = _sCity
        RecordCopy._sState = _sState
        RecordCopy._sZip5 = _sZip5
        RecordCopy._sZip4 = _sZip4
        RecordCopy._sCompany = _sCompany
        RecordCopy.IsValid = IsValid

        Return RecordCopy

    End Function

    Friend Property ValidityFlag() As Boolean

        Get
            Return IsValid
        End Get

        Set(ByVal value As Boolean)

            If Not IsNothing(value) Then
                IsValid = value
            End If

        End Set

    End Property

    ''' <summary>
    ''' Works on each field in place through ByRef: &lt; and &gt; are removed and &amp; becomes a
    ''' space, e.g. "A&amp;B &lt;C&gt;" becomes "A B C". The setters leave these characters in
    ''' place.
    ''' </summary>
    Friend Sub SanitizeFields()
        ShippingHelpers.StripMarkupChars(_sStreetAddress)
        ShippingHelpers.StripMarkupChars(_sSuiteOrApartment)
        ShippingHelpers.StripMarkupChars(_sCity)
        ShippingHelpers.StripMarkupChars(_sState)
        ShippingHelpers.StripMarkupChars(_sCompany)
        ShippingHelpers.StripMarkupChars(_sZip5)
        ShippingHelpers.StripMarkupChars(_sZip4)
    End Sub

    ''' <summary>
    ''' Returns False only when all seven fields are empty; one non-empty field, even Zip4 alone,
    ''' counts as data.
    ''' </summary>
    Friend Function HasData() As Boolean
        'check for empty address before building request
        If _sStreetAddress = "" AndAlso _sSuiteOrApartment = "" AndAlso _
            Me._sCity = "" AndAlso Me._sState = "" AndAlso Me._sCompany = "" AndAlso _
            Me._sZip5 = "" AndAlso Zip4 = "" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Each text setter follows the same rule: trim, upper-case, and ignore Nothing so the previous
    ''' value stays, e.g. " main st " is stored as "MAIN ST".
    ''' </summary>
    Public Property Company() As String

        Get
            Return Me._sCompany
        End Get

        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                Me._sCompany = Value.Trim.ToUpper
            End If
        End Set

    End Property

    ''' <summary>
    ''' Formats are tried in order: "12345-6789" and "123456789" both give s5 "12345" and s4 "6789",
    ''' so either setter fills both parts. Otherwise only one part changes: from Zip5, input
    ''' starting with five digits keeps them ("123456" gives "12345"); from Zip4, exactly four
    ''' digits are kept; anything else is stored trimmed. The patterns see the untrimmed value, so "
    ''' 12345" misses them and is kept as "12345" through the trim.
    ''' </summary>
    Private Sub AssignZip(ByRef sZip As String, ByRef s5 As String, _
    ByRef s4 As String, ByVal bZip4Transaction As Boolean)

        If IsValidZipComZipCode(sZip) Then
            s5 = ExtractZip5(sZip)
            s4 = sZip.Substring(6, 4)
        ElseIf IsValidZip9ZipCode(sZip) Then
            s5 = ExtractZip5(sZip)
            s4 = sZip.Substring(5, 4)
        Else
            If Not bZip4Transaction Then
                If IsValidZip5ZipCode(sZip) Then
                    s5 = ExtractZip5(sZip)
                Else
                    s5 = sZip.Trim
                End If
            Else
                If IsValidZip4ZipCode(sZip) Then
                    s4 = ExtractPlus4(sZip)
                Else
                    s4 = sZip.Trim
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Both backing fields are passed so that a full ZIP+4 assigned here also fills Zip4, and one
    ''' assigned through Zip4 also overwrites Zip5.
    ''' </summary>
    Public Property Zip5() As String
        Get
            Return Me._sZip5
        End Get

        Set(ByVal value As String)
            If Not IsNothing(value) Then
                Me.AssignZip(value, Me._sZip5, Me._sZip4, False)
            End If
        End Set
    End Property

    Public Property Zip4() As String

        Get
            Return Me._sZip4
        End Get

        Set(ByVal value As String)
            If Not IsNothing(value) Then
                Me.AssignZip(value, Me._sZip5, Me._sZip4, True)
            End If

        End Set
    End Property

    Public Property State() As String
        Get
            Return Me._sState
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                Me._sState = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property City() As String
        Get
            Return Me._sCity
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                Me._sCity = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property SuiteOrApartment() As String
        Get
            Return Me._sSuiteOrApartment
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                Me._sSuiteOrApartment = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property StreetAddress() As String
        Get
            Return Me._sStreetAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                Me._sStreetAddress = Value.Trim.ToUpper
            End If
        End Set
    End Property

End Class
