' Looks up city and state for up to five ZIP codes in one request to the USPS CityStateLookup API.
' LookupCityState normalizes the ZIP array, checks the credentials and unlock state, builds the
' URL with the XML query appended, sends it through SendUspsRequest and turns the reply into one
' CityStateLookupDetail per entry. A ResponseState carries the request text, the parsed reply and
' an error flag through these steps, and the sending, checking and parsing steps do nothing once
' the flag is set. Whenever the flag ends up set, AddAllRecordsAsBad reports every entry as
' failed.
#Region "References"
Imports System.Xml
#End Region

Friend Class CityStateLookupService 'used to validate all US city and state information against the US zipcodes, because 
    'the US zipcode database is the authority on city, state, zipcode assignments.

#Region "Private constants"
    Const US_CITY_STATE_LOOKUP_TEST_URL As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=CityStateLookup&XML="
    Const US_CITY_STATE_LOOKUP_PRODUCTION_URL As String = "https://production.shippingapis.com/ShippingAPI.dll?API=CityStateLookup&XML="
    Const US_CITY_STATE_LOOKUP_BATCH_SIZE As Integer = 5

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Normalizes the entry in place: Nothing becomes "", spaces are removed and markup characters
    ''' stripped, then any ZIP5, 9-digit or ZIP+4 form is cut to its first five digits, e.g. "12345
    ''' 6789" becomes "123456789" and then "12345". A value matching none of the patterns, such as
    ''' "ABC", is kept and still counts; only an empty result returns False.
    ''' </summary>
    Private Function ValidateZipCode(ByRef sZip As String) As Boolean

        If IsNothing(sZip) Then
            sZip = ""
        End If
        sZip = sZip.ToUpper.Replace(" ", "")
        StripMarkupChars(sZip)
        If IsValidZipComZipCode(sZip) Then
            sZip = ExtractZip5(sZip)
        ElseIf IsValidZip9ZipCode(sZip) Then
            sZip = ExtractZip5(sZip)
        ElseIf IsValidZip5ZipCode(sZip) Then
            sZip = ExtractZip5(sZip)
        End If

        Return Not sZip = ""

    End Function

    ''' <summary>
    ''' Both branches leave sZip pointing at a new array, the first five entries or a clone, so the
    ''' in-place normalization that follows never writes into the caller's array.
    ''' </summary>
    Private Sub ForceZipCodeArrayToMaxSize( _
        ByRef sZip() As String)

        Dim sZTemp() As String

        If sZip.Length > US_CITY_STATE_LOOKUP_BATCH_SIZE Then

            Dim iZCount As Integer

            ReDim sZTemp(US_CITY_STATE_LOOKUP_BATCH_SIZE - 1)

            For iZCount = 0 To sZTemp.Length - 1
                sZTemp(iZCount) = sZip(iZCount)
            Next
        Else
            sZTemp = CType(sZip.Clone, String())
        End If

        sZip = sZTemp

    End Sub

    ''' <summary>
    ''' Returns False when the array is Nothing (it becomes empty), is empty, or every entry
    ''' normalizes to ""; one usable entry is enough for True, e.g. {"", "12345"}. The array is
    ''' truncated and normalized for the caller.
    ''' </summary>
    Private Function ValidateZipCodeArray(ByRef sArrayOfZip() As String) As Boolean

        Dim iCount As Integer = 0

        If IsNothing(sArrayOfZip) Then
            ReDim sArrayOfZip(-1)
            Return False
        End If

        ForceZipCodeArrayToMaxSize(sArrayOfZip)

        For iZCount As Integer = 0 To sArrayOfZip.Length - 1
            If ValidateZipCode(sArrayOfZip(iZCount)) Then

            Else
                iCount += 1
            End If
        Next

        If iCount = sArrayOfZip.Length Then Return False Else Return True

    End Function

#End Region

#Region "Friend Functions"

    ''' <summary>
    ''' Validation receives sArrayOfZip by reference, so every later step works on the truncated,
    ''' normalized array and the details match it rather than the caller's input, e.g. seven ZIPs in
    ''' give five details out. On each failed check CSR stays Nothing until AddAllRecordsAsBad
    ''' creates it.
    ''' </summary>
    Friend Function LookupCityState( _
    ByVal sArrayOfZip() As String, _
    ByVal UC As UspsCredentials, _
    ByVal SessionObject As UnlockManager, _
    ByVal bUseTest As Boolean) As USPSCityStateLookupResponse

        Dim CSR As USPSCityStateLookupResponse
        Dim wr As New ResponseState

        SessionObject.CheckExpiry()

        If Not ValidateZipCodeArray(sArrayOfZip) Then

            wr.IsError = True
            wr.TransactionErrorMessage = "INVALID ZIP CODE(S) DETECTED"

        Else

            If Not UC.ValidateUserId(wr.TransactionErrorMessage) Then
                wr.IsError = True
            ElseIf Not SessionObject.IsDLLUnlocked Then
                wr.IsError = True
                wr.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
            Else
                BuildXMLRequestDoc(wr, UC, sArrayOfZip, bUseTest)
                ' This call and the two after it skip their work once wr.IsError is set, so a
                ' network failure falls through to AddAllRecordsAsBad below.
                SendUspsRequest(wr)
                CheckForTransactionError(wr)
                ProcessXMLCityStateLookup(wr, CSR, sArrayOfZip)
            End If

        End If

        If wr.IsError Then

            AddAllRecordsAsBad(wr, CSR, sArrayOfZip)

        Else
            CSR.Successful = True
        End If

        CSR.RequestXml = wr.RequestBuffer.ToString
        CSR.ResponseXml = wr.XMLResponse.OuterXml

        Return CSR

    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Builds one detail per array entry. Empty entries get "INVALID ZIP CODE" and use no response
    ''' node; the others take the ZipCode nodes in order, so the reply must list them in request
    ''' order, e.g. {"12345", "", "67890"} reads node 0 for entry 0 and node 1 for entry 2. With too
    ''' few nodes, Item returns Nothing and the next call throws into the Catch.
    ''' </summary>
    Private Sub ProcessXMLCityStateLookup( _
    ByVal wr As ResponseState, _
    ByRef CSR As USPSCityStateLookupResponse, _
    ByVal sArrayOfZip() As String)

        Dim iNodeCount As Integer = 0
        Dim XMLN As Xml.XmlNode

        If Not wr.IsError Then

            Dim XMLNL As Xml.XmlNodeList

            Try

                CSR = New USPSCityStateLookupResponse
                ReDim CSR.Details(sArrayOfZip.Length - 1)

                XMLNL = wr.XMLResponse.SelectNodes("//CityStateLookupResponse/ZipCode")

                For iCount As Integer = 0 To sArrayOfZip.Length - 1

                    CSR.Details(iCount) = New CityStateLookupDetail

                    If sArrayOfZip(iCount) = "" Then
                        CSR.Details(iCount).ErrorMessage = _
                            "INVALID ZIP CODE"
                        CSR.Details(iCount).Succeeded = False
                    Else

                        XMLN = XMLNL.Item(iNodeCount)
                        iNodeCount += 1

                        ' A per-ZIP error fails only this entry and keeps the submitted ZIP, so
                        ' the caller can see which one failed.
                        If XMLN.SelectNodes("./Error/Description").Count <> 0 Then

                            CSR.Details(iCount).ErrorMessage = _
                                UnescapeXml(XMLN.SelectSingleNode( _
                                "./Error/Description").InnerText)

                            CSR.Details(iCount).Succeeded = False
                            CSR.Details(iCount).Zip5Value = UnescapeXml( _
                                    sArrayOfZip(iCount))

                        Else

                            If XMLN.SelectNodes("./Zip5").Count <> 0 Then
                                CSR.Details(iCount).Zip5Value = UnescapeXml( _
                                XMLN.SelectSingleNode("./Zip5").InnerText)

                            End If


                            If XMLN.SelectNodes("./City").Count <> 0 Then

                                CSR.Details(iCount).CityName = UnescapeXml(XMLN.SelectSingleNode( _
                                    "./City").InnerText)
                            End If

                            If XMLN.SelectNodes("./State").Count <> 0 Then
                                CSR.Details(iCount).StateCode = UnescapeXml( _
                                    XMLN.SelectSingleNode("./State").InnerText)
                            End If

                        End If

                    End If
                Next

            Catch ex As Exception
                ' Setting the flag makes LookupCityState discard the partial details and report
                ' every entry as failed.
                wr.IsError = True
                wr.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Puts the transaction message on the response and each submitted ZIP on a failed detail; an
    ''' empty array gives no details.
    ''' </summary>
    Private Sub AddAllRecordsAsBad(ByVal wr As ResponseState, _
        ByRef CSR As USPSCityStateLookupResponse, _
        ByVal sArrayOfZip() As String)

        CSR = New USPSCityStateLookupResponse
        CSR.ErrorMessage = wr.TransactionErrorMessage

        If sArrayOfZip.Length <> 0 Then
            ReDim CSR.Details(sArrayOfZip.Length - 1)

            For icount As Integer = 0 To sArrayOfZip.Length - 1
                CSR.Details(icount) = New CityStateLookupDetail
                CSR.Details(icount).Zip5Value = sArrayOfZip(icount)
                CSR.Details(icount).Succeeded = False
            Next

        End If

    End Sub

    ''' <summary>
    ''' URL and XML query go into one buffer because SendUspsRequest sends RequestBuffer as the URL
    ''' of a GET request.
    ''' </summary>
    Private Sub BuildXMLRequestDoc(ByVal wr As ResponseState, _
    ByVal UC As UspsCredentials, ByVal sArrayOfZip() As String, ByVal bUseTest As Boolean)

        If bUseTest Then
            wr.RequestBuffer.Append(US_CITY_STATE_LOOKUP_TEST_URL)
        Else
            wr.RequestBuffer.Append(US_CITY_STATE_LOOKUP_PRODUCTION_URL)
        End If


        wr.RequestBuffer.Append("<CityStateLookupRequest USERID=""" & UC.USPSUserID & """>" & vbCrLf)


        For iCount As Integer = 0 To sArrayOfZip.Length - 1

            ' The ID attribute is the entry's position in the submitted array. Empty entries are
            ' left out, as ProcessXMLCityStateLookup gives them no response node.
            If sArrayOfZip(iCount) <> "" Then
                wr.RequestBuffer.Append("<ZipCode ID=""" & iCount & """>")
                wr.RequestBuffer.Append("<Zip5>" & sArrayOfZip(iCount) & "</Zip5>")
                wr.RequestBuffer.Append("</ZipCode>")
            End If

        Next

        wr.RequestBuffer.Append("</CityStateLookupRequest>")

    End Sub

    ''' <summary>
    ''' "./Error" is taken from the document node, so it matches only when the whole reply is an
    ''' Error element; errors inside individual ZipCode nodes are handled per entry by
    ''' ProcessXMLCityStateLookup.
    ''' </summary>
    Private Sub CheckForTransactionError(ByVal wr As ResponseState)

        If Not wr.IsError Then
            If wr.XMLResponse.SelectNodes("./Error").Count <> 0 Then

                wr.IsError = True
                If wr.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
                    wr.TransactionErrorMessage = _
                    "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"

                Else
                    wr.TransactionErrorMessage = _
                        wr.XMLResponse.SelectSingleNode("./Error/Description").InnerText
                End If

            End If
        End If

    End Sub

#End Region


End Class
