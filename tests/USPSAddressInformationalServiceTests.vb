Imports Xunit

''' <summary>
''' Every test calls the library as a calling program does. The unlock check stays in force, so a
''' request with good input ends in "DLL HAS NOT BEEN UNLOCKED".
''' </summary>
Public Class USPSAddressInformationalServiceTests

    ''' <summary>
    ''' Expected error once every input check has passed, because the library is still locked.
    ''' </summary>
    Private Const NOT_UNLOCKED As String = "DLL HAS NOT BEEN UNLOCKED"
    ''' <summary>
    ''' Error for address or ZIP lookup input where no record holds usable data.
    ''' </summary>
    Private Const INVALID_RECORDS As String = "INVALID ADDRESS RECORD(S) DETECTED"

    ''' <summary>
    ''' Every request test starts from this helper. A service with no user ID fails the user ID
    ''' check first (see UserIdIsCheckedBeforeTheUnlockCheck), so it never reaches the unlock check.
    ''' </summary>
    Private Shared Function NewService() As USPSAddressInformationalService
        Dim Service As New USPSAddressInformationalService()
        Service.USPSUserID = "USER1"
        Return Service
    End Function

    <Fact>
    Public Sub CityStateLookupCleansEachZipAndStopsAtTheUnlockCheck()
        Dim Service As USPSAddressInformationalService = NewService()

        ' The response keeps one detail per input. "90210-1234" keeps its first five digits, the
        ' empty entry stays empty, and "207 70" loses its space to become "20770".
        Dim Response As USPSCityStateLookupResponse = Service.CityStateLookupRequest(New String() {"90210-1234", "", "207 70"})
        Assert.False(Response.TransactionSuccessful)
        Assert.Equal(NOT_UNLOCKED, Response.TransactionErrorMessage)
        Assert.Equal(New String() {"90210", "", "20770"}, Response.CityStateLookupData.Select(Function(Detail) Detail.Zip5))
        Assert.All(Response.CityStateLookupData, Sub(Detail) Assert.False(Detail.RecordProcessedSuccessfully))

        ' Declaring a String variable selects the single-ZIP overload. Passing Nothing through it
        ' yields the invalid-ZIP error rather than an exception.
        Dim NoZip As String = Nothing
        Assert.Equal("INVALID ZIP CODE(S) DETECTED", Service.CityStateLookupRequest(NoZip).TransactionErrorMessage)
        ' An empty entry and one holding only spaces and angle brackets both count as unusable.
        ' The response still returns a blank detail for each of the two slots.
        Response = Service.CityStateLookupRequest(New String() {"", " <> "})
        Assert.Equal("INVALID ZIP CODE(S) DETECTED", Response.TransactionErrorMessage)
        Assert.Equal(2, Response.CityStateLookupData.Length)

        ' Seven ZIPs go in but only five come back, so input past the fifth entry is dropped
        ' rather than rejected.
        Response = Service.CityStateLookupRequest(New String() {"10001", "10002", "10003", "10004", "10005", "10006", "10007"})
        Assert.Equal(New String() {"10001", "10002", "10003", "10004", "10005"}, Response.CityStateLookupData.Select(Function(Detail) Detail.Zip5))
    End Sub

    <Fact>
    Public Sub AddressValidationEchoesTheCleanedRecordsAndStopsAtTheUnlockCheck()
        Dim Service As USPSAddressInformationalService = NewService()
        ' Padded, lower-case text with markup and a hyphenated nine-digit ZIP exercises each
        ' cleaning rule at once.
        Dim Record As New AddressRecord()
        Record.Company = " Smith & Sons <Ltd> "
        Record.StreetAddress = "6406 ivy lane"
        Record.City = "greenbelt"
        Record.State = "md"
        Record.Zip5 = "20770-1441"

        ' The Nothing slot and the empty record still get their own details, so the output length
        ' always matches the input length here.
        Dim Response As USPSAddressValidationResponse = Service.AddressValidationRequest(New AddressRecord() {Record, Nothing, New AddressRecord()})
        Assert.False(Response.TransactionSuccessful)
        Assert.Equal(NOT_UNLOCKED, Response.TransactionErrorMessage)
        Assert.Equal(3, Response.AddressValidationData.Length)
        Dim Detail As AddressValidationDetail = Response.AddressValidationData(0)
        ' Text is trimmed and upper-cased. "&" turns into a space, which gives three spaces
        ' between SMITH and SONS, while "<" and ">" are removed. "20770-1441" splits into Zip5
        ' "20770" and Zip4 "1441".
        Assert.Equal(New String() {"SMITH   SONS LTD", "6406 IVY LANE", "", "GREENBELT", "MD", "20770", "1441"}, _
            New String() {Detail.Company, Detail.StreetAddress, Detail.SuiteOrApartment, Detail.City, Detail.State, Detail.Zip5, Detail.Zip4})
        Assert.All(Response.AddressValidationData, Sub(Item) Assert.False(Item.AddressProcessedSuccessfully))
        Assert.Equal("", Response.AddressValidationData(1).StreetAddress)
        ' The markup is stripped from the copy that is sent, not from the caller's record.
        Assert.Equal("SMITH & SONS <LTD>", Record.Company)

        ' A lone empty record has nothing usable, so the request fails before the unlock check.
        Assert.Equal(INVALID_RECORDS, Service.AddressValidationRequest(New AddressRecord()).TransactionErrorMessage)
        ' Declaring the array with upper bound 6 gives seven Nothing slots. These yield the
        ' invalid-records error, yet the data is still capped at five details.
        Response = Service.AddressValidationRequest(New AddressRecord(6) {})
        Assert.Equal(INVALID_RECORDS, Response.TransactionErrorMessage)
        Assert.Equal(5, Response.AddressValidationData.Length)
    End Sub

    <Fact>
    Public Sub ZipCodeLookupEchoesTheCleanedRecordsAndStopsAtTheUnlockCheck()
        Dim Service As USPSAddressInformationalService = NewService()
        Dim Record As New ZipCodeLookupRecord()
        Record.Company = "A&B <Co>"
        Record.StreetAddress = " 6406 ivy lane "
        Record.SuiteOrApartment = "suite 2"
        Record.City = "greenbelt"
        Record.State = "md"

        ' Nothing comes first here, so the cleaned record is read from index 1.
        Dim Response As USPSZipCodeLookupResponse = Service.ZipCodeLookupRequest(New ZipCodeLookupRecord() {Nothing, Record, New ZipCodeLookupRecord()})
        Assert.False(Response.TransactionSuccessful)
        Assert.Equal(NOT_UNLOCKED, Response.TransactionErrorMessage)
        Assert.Equal(3, Response.ZipCodeLookupData.Length)
        Dim Detail As ZipCodeLookupDetail = Response.ZipCodeLookupData(1)
        ' Zip5 and Zip4 were never set on this record, so both come back empty.
        Assert.Equal(New String() {"A B CO", "6406 IVY LANE", "SUITE 2", "GREENBELT", "MD", "", ""}, _
            New String() {Detail.Company, Detail.StreetAddress, Detail.SuiteOrApartment, Detail.City, Detail.State, Detail.Zip5, Detail.Zip4})
        Assert.All(Response.ZipCodeLookupData, Sub(Item) Assert.False(Item.AddressProcessedSuccessfully))
        ' The caller's record holds trimmed, upper-case text but keeps "&" and the angle brackets.
        Assert.Equal("A&B <CO>", Record.Company)

        Assert.Equal(INVALID_RECORDS, Service.ZipCodeLookupRequest(New ZipCodeLookupRecord()).TransactionErrorMessage)
        ' An empty array gives the invalid-records error and no details at all.
        Response = Service.ZipCodeLookupRequest(New ZipCodeLookupRecord() {})
        Assert.Equal(INVALID_RECORDS, Response.TransactionErrorMessage)
        Assert.Empty(Response.ZipCodeLookupData)
        Assert.Equal(5, Service.ZipCodeLookupRequest(New ZipCodeLookupRecord(6) {}).ZipCodeLookupData.Length)
    End Sub

    <Fact>
    Public Sub PredefinedRequestsSendTheirOwnInput()
        Dim Service As USPSAddressInformationalService = NewService()

        ' Each predefined request builds its own input, and the echoed detail shows that input
        ' even though the call fails at the unlock check.
        Dim CityState As USPSCityStateLookupResponse = Service.PreDefinedTestRequestCityStateLookup2()
        Assert.Equal(NOT_UNLOCKED, CityState.TransactionErrorMessage)
        Assert.Equal("20770", CityState.CityStateLookupData.Single().Zip5)

        Dim Verify As USPSAddressValidationResponse = Service.PreDefinedTestRequestAddressValidation2()
        Assert.Equal(NOT_UNLOCKED, Verify.TransactionErrorMessage)
        Dim Address As AddressValidationDetail = Verify.AddressValidationData.Single()
        Assert.Equal(New String() {"8 WILDWOOD DRIVE", "OLD LYME", "CT", "06371"}, New String() {Address.StreetAddress, Address.City, Address.State, Address.Zip5})

        Dim Lookup As USPSZipCodeLookupResponse = Service.PreDefinedTestErrorRequestZipCodeLookup3()
        Assert.Equal(NOT_UNLOCKED, Lookup.TransactionErrorMessage)
        Dim Found As ZipCodeLookupDetail = Lookup.ZipCodeLookupData.Single()
        ' "ZZ" is the state this predefined request sends, and it is echoed back unchanged.
        Assert.Equal(New String() {"123 MAIN STREET", "WASHINGTON", "ZZ"}, New String() {Found.StreetAddress, Found.City, Found.State})
    End Sub

    <Fact>
    Public Sub UnlockComponentRefusesKeysWithoutAValidHash()
        Dim Service As New USPSAddressInformationalService()
        ' Nothing, an empty string, and keys with or without an underscore are each refused, and
        ' none of them leaves the service unlocked.
        For Each Key As String In New String() {Nothing, "", "ABC_DEF", "ABC"}
            Assert.False(Service.UnlockComponent(Key))
            Assert.False(Service.IsUnlocked)
        Next
    End Sub

    <Fact>
    Public Sub UserIdIsCheckedBeforeTheUnlockCheck()
        Dim Service As New USPSAddressInformationalService()
        ' A fresh service has no user ID, so the request fails on the user ID before any unlock
        ' check.
        Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", Service.CityStateLookupRequest("20770").TransactionErrorMessage)
        ' A user ID made only of spaces and angle brackets is refused just like a missing one.
        Service.USPSUserID = " <<>> "
        Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", Service.PreDefinedTestRequestAddressValidation1().TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub VersionTimeoutAndProxySettings()
        Dim Service As New USPSAddressInformationalService()
        ' Version reports only the assembly's major and minor parts, joined by a dot.
        Dim Built As Version = GetType(USPSAddressInformationalService).Assembly.GetName().Version
        Assert.Equal(Built.Major & "." & Built.Minor, Service.Version)

        Service.ConnectionTimeout = 30
        Service.ConnectionTimeout = 4
        Service.ConnectionTimeout = 101
        ' A fresh instance reads 30, so neither 4 nor 101 is what a new service sees.
        Assert.Equal(30, New USPSAddressInformationalService().ConnectionTimeout)

        ' -1 does not replace 8080, and the address and ID are stored trimmed.
        Service.ProxyPort = 8080
        Service.ProxyPort = -1
        Service.ProxyAddress = " proxy.example "
        Service.ProxyID = " user "
        ' A second instance sees these values, so the proxy settings are shared across instances
        ' rather than held per object.
        Dim Other As New USPSAddressInformationalService()
        Assert.Equal(8080, Other.ProxyPort)
        Assert.Equal("proxy.example", Other.ProxyAddress)
        Assert.Equal("user", Other.ProxyID)
    End Sub

    <Fact>
    Public Sub AddressRecordSplitsNineDigitZipsAndKeepsOtherTextTrimmed()
        Dim Record As New AddressRecord()
        ' Assigning nine digits to Zip4 splits them: "12345" goes to Zip5 and "6789" stays in
        ' Zip4.
        Record.Zip4 = "123456789"
        Assert.Equal("12345", Record.Zip5)
        Assert.Equal("6789", Record.Zip4)
        ' Values that are not nine digits are only trimmed, with no check on length or digits.
        Record.Zip5 = " 12ab "
        Record.Zip4 = " 98 "
        Assert.Equal("12ab", Record.Zip5)
        Assert.Equal("98", Record.Zip4)
    End Sub

End Class
