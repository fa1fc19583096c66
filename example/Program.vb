''' <summary>
''' Sends one request through the library as a calling program does and prints the result.
''' Arguments: USERID KEY KIND INPUTS..., where KIND is "citystate ZIP...",
''' "verify STREET CITY STATE [ZIP]" or "zipcode STREET CITY STATE".
''' </summary>
Module Program

    ''' <summary>
    ''' Holds every argument after the first three. Main sets it before Field or any request reads
    ''' it.
    ''' </summary>
    Private Inputs() As String

    ' The input at Index, or "" where the caller gave none.
    Private Function Field(ByVal Index As Integer) As String
        ' The inputs are positional, so a street containing spaces must be passed as one quoted
        ' argument or every later field shifts.
        If Index < Inputs.Length Then Return Inputs(Index)
        Return ""
    End Function

    Private Sub PrintResult(ByVal Successful As Boolean, ByVal ErrorMessage As String)
        Console.WriteLine("TransactionSuccessful: " & Successful)
        Console.WriteLine("TransactionErrorMessage: " & ErrorMessage)
    End Sub

    ''' <summary>
    ''' The return value is the exit code: 2 for a usage error or an unknown KIND, and 0 otherwise.
    ''' </summary>
    Function Main(ByVal Args() As String) As Integer
        ' With fewer than three arguments it exits before reading Inputs or creating the service.
        If Args.Length < 3 Then
            Console.Error.WriteLine("usage: USERID KEY (citystate ZIP... | verify STREET CITY STATE [ZIP] | zipcode STREET CITY STATE)")
            Return 2
        End If
        ' Given exactly three arguments, Inputs is an empty array rather than Nothing.
        Inputs = Args.Skip(3).ToArray()

        Dim Service As New USPSAddressInformationalService()
        Service.USPSUserID = Args(0)
        ' The unlock result and the version print before KIND is checked, so they appear even for
        ' an unknown KIND.
        Console.WriteLine("UnlockComponent: " & Service.UnlockComponent(Args(1)))
        Console.WriteLine("Version: " & Service.Version)

        ' Matching is case-sensitive under the default binary string compare, so "Verify" falls
        ' through to Case Else.
        Select Case Args(2)
            Case "citystate"
                ' Every remaining input is passed as one ZIP, so "citystate 12345 67890" sends two
                ' entries.
                Dim Response As USPSCityStateLookupResponse = Service.CityStateLookupRequest(Inputs)
                PrintResult(Response.TransactionSuccessful, Response.TransactionErrorMessage)
                For Each Detail As CityStateLookupDetail In Response.CityStateLookupData
                    Console.WriteLine("Zip5=""{0}"" City=""{1}"" State=""{2}"" Successful={3} Error=""{4}""", _
                        Detail.Zip5, Detail.City, Detail.State, Detail.RecordProcessedSuccessfully, Detail.RecordErrorMessage)
                Next
            Case "verify"
                Dim Record As New AddressRecord()
                Record.StreetAddress = Field(0)
                Record.City = Field(1)
                Record.State = Field(2)
                ' If the ZIP is omitted, Field(3) returns "", so "verify STREET CITY STATE" sends
                ' an empty Zip5.
                Record.Zip5 = Field(3)
                Dim Response As USPSAddressValidationResponse = Service.AddressValidationRequest(Record)
                PrintResult(Response.TransactionSuccessful, Response.TransactionErrorMessage)
                For Each Detail As AddressValidationDetail In Response.AddressValidationData
                    Console.WriteLine("Company=""{0}"" Street=""{1}"" Suite=""{2}"" City=""{3}"" State=""{4}"" Zip5=""{5}"" Zip4=""{6}"" Successful={7} Altered={8} Warning=""{9}"" Error=""{10}""", _
                        Detail.Company, Detail.StreetAddress, Detail.SuiteOrApartment, Detail.City, Detail.State, Detail.Zip5, Detail.Zip4, _
                        Detail.AddressProcessedSuccessfully, Detail.WasAddressAltered, Detail.WarningMessage, Detail.AddressErrorMessage)
                Next
            Case "zipcode"
                ' Only three inputs are read here, and any extra arguments are ignored.
                Dim Record As New ZipCodeLookupRecord()
                Record.StreetAddress = Field(0)
                Record.City = Field(1)
                Record.State = Field(2)
                Dim Response As USPSZipCodeLookupResponse = Service.ZipCodeLookupRequest(Record)
                PrintResult(Response.TransactionSuccessful, Response.TransactionErrorMessage)
                For Each Detail As ZipCodeLookupDetail In Response.ZipCodeLookupData
                    Console.WriteLine("Company=""{0}"" Street=""{1}"" Suite=""{2}"" City=""{3}"" State=""{4}"" Zip5=""{5}"" Zip4=""{6}"" Successful={7} Error=""{8}""", _
                        Detail.Company, Detail.StreetAddress, Detail.SuiteOrApartment, Detail.City, Detail.State, Detail.Zip5, Detail.Zip4, _
                        Detail.AddressProcessedSuccessfully, Detail.AddressErrorMessage)
                Next
            Case Else
                Console.Error.WriteLine("unknown KIND: " & Args(2))
                Return 2
        End Select
        ' It returns 0 even when TransactionSuccessful printed False, so scripts must read the
        ' output rather than the exit code.
        Return 0
    End Function

End Module
