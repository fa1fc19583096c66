''' <summary>
''' Exposes address validation, ZIP code lookup and city/state lookup to COM callers through an
''' automatically generated dual interface, and forwards each request to one of three service
''' objects together with the credentials object and the unlock manager. Single-record overloads
''' wrap their argument in a one-element array and take the same path as the array overloads. The
''' PreDefinedTest methods build fixed inputs and pass True as the last argument, where ordinary
''' requests pass False. The unlock manager belongs to this instance, is unlocked through
''' UnlockComponent, and is handed to every request. The timeout and proxy properties keep no state
''' here and read and write values on ShippingHelpers, while USPSUserID writes into the credentials
''' object that every request receives.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class USPSAddressInformationalService
    ''' <summary>
    ''' One credentials object per instance, filled through USPSUserID and passed by reference into
    ''' every request, so a user ID set once applies to all later calls on this instance.
    ''' </summary>
    Dim cls_Login As New UspsCredentials()
    ''' <summary>
    ''' Built from the two constants declared below; because they are Const, they already have their
    ''' values when this field is initialized.
    ''' </summary>
    Private cls_DLL_Unlock As New UnlockManager(HASH_ADD, REGISTRY_PATH)
    ''' <summary>
    ''' Handles both the validation requests and the address-validation test methods.
    ''' </summary>
    Private cls_AV As New AddressValidationService()
    Private cls_ZL As New ZipCodeLookupService()
    Private cls_CSL As New CityStateLookupService()
    ''' <summary>
    ''' Read once when the instance is created, so Version returns the same string for the life of
    ''' this object.
    ''' </summary>
    Private _Version As String = ShippingHelpers.GetAssemblyVersion()
    ''' <summary>
    ''' Subkey that UnlockManager opens under Registry.LocalMachine to read the trial "KEY" value.
    ''' </summary>
    Const REGISTRY_PATH As String = "SOFTWARE\USPSAddressInformationalTool\Settings"
    ''' <summary>
    ''' Passed to UnlockManager, which Base64-decodes it and appends it to the first part of a key
    ''' before hashing in ValidateKey.
    ''' </summary>
    Const HASH_ADD As String = "HASH_ADDITION_PLACEHOLDER"

    ''' <summary>
    ''' Wraps the one ZIP code in a one-element array so that single and batch lookups share the
    ''' same LookupCityState call; the argument order here is ZIP codes first, then credentials.
    ''' </summary>
    Public Function CityStateLookupRequest(ByVal ZipCode As String) As USPSCityStateLookupResponse
        Dim TheZipCodes() As String = {ZipCode}
        Return cls_CSL.LookupCityState(TheZipCodes, cls_Login, cls_DLL_Unlock, False)
    End Function
    ''' <summary>
    ''' The array is passed on as given, so a Nothing or empty array reaches LookupCityState
    ''' unchanged.
    ''' </summary>
    Public Function CityStateLookupRequest(ByVal ZipCodes() As String) As USPSCityStateLookupResponse
        Return cls_CSL.LookupCityState(ZipCodes, cls_Login, cls_DLL_Unlock, False)
    End Function
    ''' <summary>
    ''' The test variants differ from CityStateLookupRequest only in their fixed input and in
    ''' passing True as the last argument.
    ''' </summary>
    Public Function PreDefinedTestRequestCityStateLookup1() As USPSCityStateLookupResponse
        Dim TheZipCodes() As String = {"90210"}
        Return cls_CSL.LookupCityState(TheZipCodes, cls_Login, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestCityStateLookup2() As USPSCityStateLookupResponse
        Dim TheZipCodes() As String = {"20770"}
        Return cls_CSL.LookupCityState(TheZipCodes, cls_Login, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestCityStateLookup3() As USPSCityStateLookupResponse
        Dim TheZipCodes() As String = {"21113"}
        Return cls_CSL.LookupCityState(TheZipCodes, cls_Login, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestCityStateLookup4() As USPSCityStateLookupResponse
        Dim TheZipCodes() As String = {"21032"}
        Return cls_CSL.LookupCityState(TheZipCodes, cls_Login, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestCityStateLookup5() As USPSCityStateLookupResponse
        Dim TheZipCodes() As String = {"21117"}
        Return cls_CSL.LookupCityState(TheZipCodes, cls_Login, cls_DLL_Unlock, True)
    End Function
    ''' <summary>
    ''' Follows the same pattern as the test requests above; the name marks its fixed input as an
    ''' error case.
    ''' </summary>
    Public Function PreDefinedTestErrorRequestCityStateLookup1() As USPSCityStateLookupResponse
        Dim TheZipCodes() As String = {"99999"}
        Return cls_CSL.LookupCityState(TheZipCodes, cls_Login, cls_DLL_Unlock, True)
    End Function



    ''' <summary>
    ''' The argument order differs from LookupCityState: credentials come first, then the records,
    ''' then the unlock manager and the test flag.
    ''' </summary>
    Public Function AddressValidationRequest(ByVal TheAddressRecords() As AddressRecord) As USPSAddressValidationResponse
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, False)
    End Function
    ''' <summary>
    ''' A one-element array, so single-record and batch validation go through one Validate call.
    ''' </summary>
    Public Function AddressValidationRequest(ByVal TheAddressRecord As AddressRecord) As USPSAddressValidationResponse
        Dim TheAddressRecords() As AddressRecord = {TheAddressRecord}
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, False)
    End Function
    ''' <summary>
    ''' The records are passed as given; Lookup takes the same argument order as Validate.
    ''' </summary>
    Public Function ZipCodeLookupRequest(ByVal TheZipCodeLookupRecords() As ZipCodeLookupRecord) As USPSZipCodeLookupResponse
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, False)
    End Function
    Public Function ZipCodeLookupRequest(ByVal TheZipCodeLookupRecord As ZipCodeLookupRecord) As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords() As ZipCodeLookupRecord = {TheZipCodeLookupRecord}
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, False)
    End Function
    ''' <summary>
    ''' Dim X(0) declares upper bound 0, which is one slot, and that slot must be filled with New
    ''' before its properties are set or the assignments fail with a null reference.
    ''' </summary>
    Public Function PreDefinedTestRequestZipCodeLookup1() As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords(0) As ZipCodeLookupRecord
        TheZipCodeLookupRecords(0) = New ZipCodeLookupRecord()
        TheZipCodeLookupRecords(0).StreetAddress = "6406 Ivy Lane"
        TheZipCodeLookupRecords(0).City = "Greenbelt"
        TheZipCodeLookupRecords(0).State = "MD"
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestZipCodeLookup2() As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords(0) As ZipCodeLookupRecord
        TheZipCodeLookupRecords(0) = New ZipCodeLookupRecord()
        TheZipCodeLookupRecords(0).StreetAddress = "8 Wildwood Drive"
        TheZipCodeLookupRecords(0).City = "Old Lyme"
        TheZipCodeLookupRecords(0).State = "CT"
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestZipCodeLookup3() As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords(0) As ZipCodeLookupRecord
        TheZipCodeLookupRecords(0) = New ZipCodeLookupRecord()
        TheZipCodeLookupRecords(0).StreetAddress = "4411 Romlon Street"
        TheZipCodeLookupRecords(0).City = "Beltsville"
        TheZipCodeLookupRecords(0).State = "MD"
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestZipCodeLookup4() As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords(0) As ZipCodeLookupRecord
        TheZipCodeLookupRecords(0) = New ZipCodeLookupRecord()
        TheZipCodeLookupRecords(0).StreetAddress = "3527 Sharonwood Road Apt. 3C"
        TheZipCodeLookupRecords(0).City = "Laurel"
        TheZipCodeLookupRecords(0).State = "MD"
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, True)
    End Function
    ''' <summary>
    ''' The error variants build their record the same way as the test requests; only the fixed
    ''' inputs differ.
    ''' </summary>
    Public Function PreDefinedTestErrorRequestZipCodeLookup1() As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords(0) As ZipCodeLookupRecord
        TheZipCodeLookupRecords(0) = New ZipCodeLookupRecord()
        TheZipCodeLookupRecords(0).StreetAddress = "3527 Sharonwood Road Apt. 3C"
        TheZipCodeLookupRecords(0).City = "Wilmington"
        TheZipCodeLookupRecords(0).State = "DE"
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestErrorRequestZipCodeLookup2() As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords(0) As ZipCodeLookupRecord
        TheZipCodeLookupRecords(0) = New ZipCodeLookupRecord()
        TheZipCodeLookupRecords(0).StreetAddress = "1600 Pennsylvania Avenue"
        TheZipCodeLookupRecords(0).City = "Washington"
        TheZipCodeLookupRecords(0).State = "DC"
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestErrorRequestZipCodeLookup3() As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords(0) As ZipCodeLookupRecord
        TheZipCodeLookupRecords(0) = New ZipCodeLookupRecord()
        TheZipCodeLookupRecords(0).StreetAddress = "123 Main Street"
        TheZipCodeLookupRecords(0).City = "Washington"
        TheZipCodeLookupRecords(0).State = "ZZ"
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestErrorRequestZipCodeLookup4() As USPSZipCodeLookupResponse
        Dim TheZipCodeLookupRecords(0) As ZipCodeLookupRecord
        TheZipCodeLookupRecords(0) = New ZipCodeLookupRecord()
        TheZipCodeLookupRecords(0).StreetAddress = "123 Main Street"
        TheZipCodeLookupRecords(0).City = "Trenton"
        TheZipCodeLookupRecords(0).State = "NJ"
        Return cls_ZL.Lookup(cls_Login, TheZipCodeLookupRecords, cls_DLL_Unlock, True)
    End Function

    ''' <summary>
    ''' The validation tests mirror the ZIP lookup tests, using the same street, city and state
    ''' inputs.
    ''' </summary>
    Public Function PreDefinedTestRequestAddressValidation1() As USPSAddressValidationResponse
        Dim TheAddressRecords(0) As AddressRecord
        TheAddressRecords(0) = New AddressRecord()
        TheAddressRecords(0).StreetAddress = "6406 Ivy Lane"
        TheAddressRecords(0).City = "Greenbelt"
        TheAddressRecords(0).State = "MD"
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, True)
    End Function
    ''' <summary>
    ''' This is the only predefined test that also sets Zip5, so it exercises a request that already
    ''' carries a ZIP code.
    ''' </summary>
    Public Function PreDefinedTestRequestAddressValidation2() As USPSAddressValidationResponse
        Dim TheAddressRecords(0) As AddressRecord
        TheAddressRecords(0) = New AddressRecord()
        TheAddressRecords(0).StreetAddress = "8 Wildwood Drive"
        TheAddressRecords(0).City = "Old Lyme"
        TheAddressRecords(0).State = "CT"
        TheAddressRecords(0).Zip5 = "06371"
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestAddressValidation3() As USPSAddressValidationResponse
        Dim TheAddressRecords(0) As AddressRecord
        TheAddressRecords(0) = New AddressRecord()
        TheAddressRecords(0).StreetAddress = "4411 Romlon Street"
        TheAddressRecords(0).City = "Beltsville"
        TheAddressRecords(0).State = "MD"
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestRequestAddressValidation4() As USPSAddressValidationResponse
        Dim TheAddressRecords(0) As AddressRecord
        TheAddressRecords(0) = New AddressRecord()
        TheAddressRecords(0).StreetAddress = "3527 Sharonwood Road Apt. 3C"
        TheAddressRecords(0).City = "Laurel"
        TheAddressRecords(0).State = "MD"
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestErrorRequestAddressValidation1() As USPSAddressValidationResponse
        Dim TheAddressRecords(0) As AddressRecord
        TheAddressRecords(0) = New AddressRecord()
        TheAddressRecords(0).StreetAddress = "3527 Sharonwood Road Apt. 3C"
        TheAddressRecords(0).City = "Wilmington"
        TheAddressRecords(0).State = "DE"
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestErrorRequestAddressValidation2() As USPSAddressValidationResponse
        Dim TheAddressRecords(0) As AddressRecord
        TheAddressRecords(0) = New AddressRecord()
        TheAddressRecords(0).StreetAddress = "1600 Pennsylvania Avenue"
        TheAddressRecords(0).City = "Washington"
        TheAddressRecords(0).State = "DC"
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestErrorRequestAddressValidation3() As USPSAddressValidationResponse
        Dim TheAddressRecords(0) As AddressRecord
        TheAddressRecords(0) = New AddressRecord()
        TheAddressRecords(0).StreetAddress = "123 Main Street"
        TheAddressRecords(0).City = "Washington"
        TheAddressRecords(0).State = "ZZ"
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, True)
    End Function
    Public Function PreDefinedTestErrorRequestAddressValidation4() As USPSAddressValidationResponse
        Dim TheAddressRecords(0) As AddressRecord
        TheAddressRecords(0) = New AddressRecord()
        TheAddressRecords(0).StreetAddress = "123 Main Street"
        TheAddressRecords(0).City = "Trenton"
        TheAddressRecords(0).State = "NJ"
        Return cls_AV.Validate(cls_Login, TheAddressRecords, cls_DLL_Unlock, True)
    End Function
    ''' <summary>
    ''' Returns the value captured when the instance was created, not a fresh read.
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            Return _Version
        End Get
    End Property


    ''' <summary>
    ''' ValidateKey first resets the manager to locked, so passing a wrong key to an instance that
    ''' was already unlocked leaves it locked and returns False.
    ''' </summary>
    Public Function UnlockComponent(ByVal Key As String) As Boolean
        Return cls_DLL_Unlock.ValidateKey(Key)
    End Function
    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            ' Reads the stored flag only and does not run CheckExpiry, so a trial that has expired
            ' can still show True until something else calls CheckExpiry.
            Return cls_DLL_Unlock.IsDLLUnlocked
        End Get
    End Property
    'connection timeout in seconds, accepted range is 5-100
    Public Property ConnectionTimeout() As Integer
        Get
            'convert from milliseconds to seconds
            Return CInt(ShippingHelpers.TimeoutMilliseconds / 1000)
        End Get
        Set(ByVal Value As Integer)
            ' Values outside 5 to 100 are dropped without an error and the previous timeout is
            ' kept: 3 leaves it unchanged, while 30 stores 30000 ms, which the getter reads back
            ' as 30000 / 1000 = 30.
            If Not IsNothing(Value) Then
                'we have to make sure that the connection timeout does not
                'go below 5 seconds or else the end user will receive
                'complaints about retries on the screen 
                If (Value >= 5 AndAlso Value <= 100) Then
                    'converting to milliseconds
                    ShippingHelpers.TimeoutMilliseconds = Value * 1000
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The proxy properties below keep no value of their own and pass through to
    ''' ShippingHelpers.Settings without checking, so any trimming or filtering is whatever Settings
    ''' applies.
    ''' </summary>
    Public Property ProxyPort() As Integer
        Get
            Return ShippingHelpers.Settings.ProxyPort
        End Get
        Set(ByVal Value As Integer)
            ' A negative port is forwarded unchanged; this class does not reject it.
            ShippingHelpers.Settings.ProxyPort = Value
        End Set
    End Property
    Public Property ProxyPassword() As String
        Get
            Return ShippingHelpers.Settings.ProxyPassword
        End Get
        Set(ByVal Value As String)
            ' The password is stored in ShippingHelpers.Settings, not in this object, and reading
            ' it back returns whatever Settings holds.
            ShippingHelpers.Settings.ProxyPassword = Value
        End Set
    End Property
    Public Property ProxyID() As String
        Get
            Return ShippingHelpers.Settings.ProxyID
        End Get
        Set(ByVal Value As String)
            ' Read back through the same Settings object, so the getter returns what Settings
            ' kept, not necessarily the exact string passed in.
            ShippingHelpers.Settings.ProxyID = Value
        End Set
    End Property
    Public Property ProxyEnabled() As Boolean
        Get
            Return ShippingHelpers.Settings.ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' Enabling the proxy here does not check that the ID, password and address have been
            ' filled.
            ShippingHelpers.Settings.ProxyEnabled = Value
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            Return ShippingHelpers.Settings.ProxyDomain
        End Get
        Set(ByVal Value As String)
            ' Passed through as given; this class does not reject Nothing or empty text.
            ShippingHelpers.Settings.ProxyDomain = Value
        End Set
    End Property
    Public Property ProxyAddress() As String
        Get
            Return ShippingHelpers.Settings.ProxyAddress
        End Get
        Set(ByVal Value As String)
            ' Passed through as given; this class does not reject Nothing or empty text.
            ShippingHelpers.Settings.ProxyAddress = Value
        End Set
    End Property
    Public Property USPSUserID() As String
        Get
            Return cls_Login.USPSUserID
        End Get
        Set(ByVal Value As String)
            ' Stored in the credentials object shared by every request on this instance, so a
            ' change applies to the next call.
            cls_Login.USPSUserID = Value
        End Set
    End Property
End Class
