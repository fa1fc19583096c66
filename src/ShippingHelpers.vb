' Shared helpers for the shipping calls: regular-expression checks and extractors for ZIP codes,
' phone numbers and e-mail addresses, date and digit formatting, XML escaping, and three HTTP
' senders. The senders share the module's Settings and TimeoutMilliseconds, so changing either
' affects every later USPS, UPS and DHL call. Each sender takes a ResponseState, does nothing if
' it already carries an error, loads the reply into its XMLResponse, and on any exception sets the
' error flag, a carrier-specific message and an empty document instead of throwing.
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions

Module ShippingHelpers


#Region "Member Variables"
    Private _ValidZipCodeRegEx As Regex
    ''' <summary>
    ''' Read by every sender on each call; with ProxyEnabled False the request's proxy is left as it
    ''' is.
    ''' </summary>
    Friend Settings As New ProxySettings
    Friend TimeoutMilliseconds As Integer = 60000 '60 seconds
#End Region

#Region "Constants"
    ''' <summary>
    ''' Anchored only at the start, so it matches the first five digits of any longer string:
    ''' "12345-6789" yields "12345" through ExtractZip5. The other ZIP and phone patterns are
    ''' anchored at both ends and need the whole string to fit.
    ''' </summary>
    Const US_ZIP5_CODE_REGEX As String = "^(\d{5})(?x)"
    Const US_ZIP4_CODE_REGEX As String = "^(\d{4})(?x)$"
    Const US_ZIPCOM_CODE_REGEX As String = "^(\d{5})-(\d{4})(?x)$"
    Const US_ZIP9_CODE_REGEX As String = "^(\d{9})(?x)$"
    ''' <summary>
    ''' Not anchored, so it finds an address inside longer text; the callers pass IgnoreCase so
    ''' lower-case letters match the A-Z classes.
    ''' </summary>
    Const US_EMAIL_ADDRESS_REGEX As String = _
    "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"
    Const US_DAYTIME_PHONE_NUMBER_REGEX As String = "^(\d{10})(?x)$"

#End Region


#Region "Public Functions"

    ''' <summary>
    ''' MMyyyy gives six digits, month first, with no separator.
    ''' </summary>
    Friend Function FormatMonthYear(ByVal d As DateTime) As String
        If IsNothing(d) Then Return ""
        Return Format(d, "MMyyyy")
    End Function


    ''' <summary>
    ''' Eight digits, year first, so the strings sort in date order.
    ''' </summary>
    Friend Function FormatDate(ByVal d As DateTime) As String

        If IsNothing(d) Then Return ""
        Return Format(d, "yyyyMMdd")

    End Function

    ''' <summary>
    ''' Keeps only characters Char.IsDigit accepts, in their order, e.g. "A1-B2 3" gives "123";
    ''' Nothing gives "". Char.IsDigit also accepts non-ASCII decimal digits.
    ''' </summary>
    Friend Function ExtractDigits(ByVal s As String) As String

        Dim sTemp As String = ""
        If IsNothing(s) Then Return sTemp
        For iCount As Integer = 0 To s.Length - 1

            If Char.IsDigit(s.Chars(iCount)) Then
                sTemp &= s.Chars(iCount)
            End If

        Next
        Return sTemp

    End Function

    ''' <summary>
    ''' True only for exactly ten digits, such as ExtractDigits' output for a number typed with
    ''' punctuation; Regex.IsMatch throws ArgumentNullException for Nothing.
    ''' </summary>
    Friend Function IsTenDigitNumber(ByVal s As String) As Boolean

        Return Regex.IsMatch(s, US_DAYTIME_PHONE_NUMBER_REGEX)

    End Function

    ''' <summary>
    ''' Returns the first match, or "" when there is none.
    ''' </summary>
    Friend Function ExtractEmail(ByVal s As String) As String

        Return Regex.Match(s, US_EMAIL_ADDRESS_REGEX, RegexOptions.IgnoreCase).ToString
    End Function

    Friend Function IsValidEmailAddress(ByVal s As String) As Boolean
        Return Regex.IsMatch(s, US_EMAIL_ADDRESS_REGEX, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the input unchanged if it is exactly nine digits, otherwise "".
    ''' </summary>
    Friend Function ExtractZip9(ByVal s As String) As String
        Return Regex.Match(s, US_ZIP9_CODE_REGEX).ToString
    End Function

    Friend Function IsValidZip9ZipCode(ByVal s As String) As Boolean
        Return Regex.IsMatch(s, US_ZIP9_CODE_REGEX)
    End Function

    ''' <summary>
    ''' Returns the whole "12345-6789" form, dash included, not just the last four digits.
    ''' </summary>
    Friend Function ExtractZipPlus4(ByVal s As String) As String
        Return Regex.Match(s, US_ZIPCOM_CODE_REGEX).ToString
    End Function

    Friend Function IsValidZipComZipCode(ByVal s As String) As Boolean
        Return Regex.IsMatch(s, US_ZIPCOM_CODE_REGEX)
    End Function

    Friend Function IsValidZip5ZipCode(ByVal s As String) As Boolean
        Return Regex.IsMatch(s, US_ZIP5_CODE_REGEX)
    End Function

    Friend Function ExtractZip5(ByVal s As String) As String
        Return Regex.Match(s, US_ZIP5_CODE_REGEX).ToString
    End Function

    ''' <summary>
    ''' Returns the input only if it is exactly four digits, otherwise "".
    ''' </summary>
    Friend Function ExtractPlus4(ByVal s As String) As String
        Return Regex.Match(s, US_ZIP4_CODE_REGEX).ToString
    End Function

    Friend Function IsValidZip4ZipCode(ByVal s As String) As Boolean
        Return Regex.IsMatch(s, US_ZIP4_CODE_REGEX)
    End Function

#End Region

#Region "UPS/DHL Related Functions"

    ''' <summary>
    ''' Sends a GET request. RequestBuffer must already hold the whole URL, with the XML query
    ''' appended. Nothing is sent if the transaction has already failed.
    ''' </summary>
    Friend Sub SendUspsRequest(ByVal wrCurrentTransaction As ResponseState)

        If Not wrCurrentTransaction.IsError Then

            Dim httpWR As WebRequest

            Dim NC As NetworkCredential
            Dim XMLSR As StreamReader

            '---execute USPS request
            Try

                httpWR = WebRequest.Create(wrCurrentTransaction.RequestBuffer.ToString)

                '---set timeout
                httpWR.Timeout = TimeoutMilliseconds

                '---set proxy settings
                If Settings.ProxyEnabled Then

                    ' A domain makes this a domain credential; without one only the user ID and
                    ' password are sent.
                    If Settings.ProxyDomain <> "" Then
                        NC = New NetworkCredential(Settings.ProxyID, Settings.ProxyPassword, Settings.ProxyDomain)
                    Else
                        NC = New NetworkCredential(Settings.ProxyID, Settings.ProxyPassword)
                    End If

                    Dim wp As WebProxy

                    ' Port 0 means no separate port, so the address is passed on its own.
                    If Settings.ProxyPort <> 0 Then
                        wp = New WebProxy(Settings.ProxyAddress, Settings.ProxyPort)
                    Else
                        wp = New WebProxy(Settings.ProxyAddress)
                    End If

                    wp.Credentials = NC
                    httpWR.Proxy = wp

                End If

                '---create new stream object and pass WebRequest's
                'response stream to it

                XMLSR = New StreamReader(httpWR.GetResponse.GetResponseStream)
                Try
                    ' With no resolver, LoadXml does not fetch external DTDs or entities named in
                    ' the reply.
                    wrCurrentTransaction.XMLResponse.XmlResolver = Nothing
                    wrCurrentTransaction.XMLResponse.LoadXml(XMLSR.ReadToEnd)
                Finally
                    ' Closing the reader also closes the response, so the connection is released.
                    XMLSR.Close()
                End Try

            Catch ex As Exception

                ' Any failure, including a timeout, an HTTP error status or malformed XML, lands
                ' here; XMLResponse is replaced with an empty document so later SelectNodes and
                ' OuterXml calls on it still work.
                wrCurrentTransaction.IsError = True
                wrCurrentTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH USPS"
                wrCurrentTransaction.XMLResponse = New Xml.XmlDocument

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Posts RequestBuffer as a form-encoded body to sURL. Timeout, proxy and error handling match
    ''' SendUspsRequest.
    ''' </summary>
    Friend Sub PostUpsRequest(ByVal wrCurrentTransaction As ResponseState, ByVal sURL As String)

        If Not wrCurrentTransaction.IsError Then

            Dim httpWR As WebRequest
            Dim NC As NetworkCredential
            Dim SW As StreamWriter
            Dim SR As StreamReader

            '---execute UPS request
            Try

                ' The URL comes from the caller; unlike SendUspsRequest, RequestBuffer holds only
                ' the body.
                httpWR = WebRequest.Create(sURL)

                '---set timeout      
                httpWR.Timeout = TimeoutMilliseconds

                '---set request type
                httpWR.Method = "POST"

                '---set the length of the message
                'body that will be sent           
                httpWR.ContentLength = System.Text.Encoding.UTF8.GetByteCount(wrCurrentTransaction.RequestBuffer.ToString)
                ' ContentLength is set just above as the UTF-8 byte count of the body; a
                ' StreamWriter built without an encoding writes UTF-8 with no byte-order mark, so
                ' the count matches the bytes written.
                httpWR.ContentType = "application/x-www-form-urlencoded"

                '---set proxy settings
                If Settings.ProxyEnabled Then

                    If Settings.ProxyDomain <> "" Then
                        NC = New NetworkCredential(Settings.ProxyID, Settings.ProxyPassword, Settings.ProxyDomain)
                    Else
                        NC = New NetworkCredential(Settings.ProxyID, Settings.ProxyPassword)
                    End If

                    Dim wp As WebProxy

                    If Settings.ProxyPort <> 0 Then
                        wp = New WebProxy(Settings.ProxyAddress, Settings.ProxyPort)
                    Else
                        wp = New WebProxy(Settings.ProxyAddress)
                    End If

                    wp.Credentials = NC
                    httpWR.Proxy = wp

                End If

                '---write the body to be sent to the
                'stream
                SW = New StreamWriter(httpWR.GetRequestStream)
                Try
                    SW.Write(wrCurrentTransaction.RequestBuffer.ToString)
                Finally
                    ' The request stream must be closed, completing the body, before GetResponse
                    ' is called.
                    SW.Close()
                End Try

                '---create new stream object and pass WebRequest's
                'response stream to it
                SR = New StreamReader(httpWR.GetResponse.GetResponseStream)
                Try
                    wrCurrentTransaction.XMLResponse.XmlResolver = Nothing
                    wrCurrentTransaction.XMLResponse.LoadXml(SR.ReadToEnd)
                Finally
                    SR.Close()
                End Try


            Catch ex As Exception

                wrCurrentTransaction.IsError = True
                wrCurrentTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH UPS"
                wrCurrentTransaction.XMLResponse = New Xml.XmlDocument

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Identical to PostUpsRequest except for the error message, "ERROR COMMUNICATING WITH DHL".
    ''' </summary>
    Friend Sub PostDhlRequest(ByVal wrCurrentTransaction As ResponseState, ByVal sURL As String)

        If Not wrCurrentTransaction.IsError Then

            Dim httpWR As WebRequest
            Dim NC As NetworkCredential
            Dim SW As StreamWriter
            Dim SR As StreamReader

            '---execute DHL request
            Try

                httpWR = WebRequest.Create(sURL)

                '---set timeout      
                httpWR.Timeout = TimeoutMilliseconds

                '---set request type
                httpWR.Method = "POST"

                '---set the length of the message
                'body that will be sent           
                httpWR.ContentLength = System.Text.Encoding.UTF8.GetByteCount(wrCurrentTransaction.RequestBuffer.ToString)
                httpWR.ContentType = "application/x-www-form-urlencoded"

                '---set proxy settings
                If Settings.ProxyEnabled Then

                    If Settings.ProxyDomain <> "" Then
                        NC = New NetworkCredential(Settings.ProxyID, Settings.ProxyPassword, Settings.ProxyDomain)
                    Else
                        NC = New NetworkCredential(Settings.ProxyID, Settings.ProxyPassword)
                    End If

                    Dim wp As WebProxy

                    If Settings.ProxyPort <> 0 Then
                        wp = New WebProxy(Settings.ProxyAddress, Settings.ProxyPort)
                    Else
                        wp = New WebProxy(Settings.ProxyAddress)
                    End If

                    wp.Credentials = NC
                    httpWR.Proxy = wp

                End If

                '---write the body to be sent to the
                'stream
                SW = New StreamWriter(httpWR.GetRequestStream)
                Try
                    SW.Write(wrCurrentTransaction.RequestBuffer.ToString)
                Finally
                    SW.Close()
                End Try

                '---create new stream object and pass WebRequest's
                'response stream to it
                SR = New StreamReader(httpWR.GetResponse.GetResponseStream)
                Try
                    wrCurrentTransaction.XMLResponse.XmlResolver = Nothing
                    wrCurrentTransaction.XMLResponse.LoadXml(SR.ReadToEnd)
                Finally
                    SR.Close()
                End Try


            Catch ex As Exception

                wrCurrentTransaction.IsError = True
                wrCurrentTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH DHL"
                wrCurrentTransaction.XMLResponse = New Xml.XmlDocument

            End Try

        End If

    End Sub

#End Region

#Region "Formatting Functions"

    ''' <summary>
    ''' Gives major.minor of the product version in the file's version resource, e.g. major part 2
    ''' and minor part 5 give "2.5"; the version info is read twice.
    ''' </summary>
    Friend Function GetAssemblyVersion() As String

        Return FileVersionInfo.GetVersionInfo( _
            System.Reflection.Assembly.GetExecutingAssembly.Location).
                        ProductMajorPart & "." &
            FileVersionInfo.GetVersionInfo( _
            System.Reflection.Assembly.GetExecutingAssembly.Location).
                        ProductMinorPart

    End Function

    ''' <summary>
    ''' Decodes only the five predefined entities; numeric references such as "&amp;#38;" stay as
    ''' they are. Nothing gives "".
    ''' </summary>
    Friend Function UnescapeXml(ByVal sXML As String) As String

        If IsNothing(sXML) Then Return ""
        sXML = sXML.Replace("&lt;", "<")
        sXML = sXML.Replace("&gt;", ">")
        sXML = sXML.Replace("&apos;", "'")
        sXML = sXML.Replace("&quot;", """")
        ' & must be restored last, so that "&amp;lt;" comes back as "&lt;" and not as "<".
        sXML = sXML.Replace("&amp;", "&")

        Return sXML

    End Function

    ''' <summary>
    ''' Changes the caller's variable: &lt; and &gt; are removed and &amp; becomes a space, so the
    ''' text can sit inside XML without escaping, e.g. "A&amp;B&lt;C&gt;" becomes "A BC". Nothing is
    ''' left as it is.
    ''' </summary>
    Friend Sub StripMarkupChars(ByRef s As String)

        If Not IsNothing(s) Then
            s = s.Replace("&", " ")
            s = s.Replace("<", "")
            s = s.Replace(">", "")
        End If

    End Sub
    ''' <summary>
    ''' Makes the same replacements as StripMarkupChars.
    ''' </summary>
    Friend Sub RemoveXmlDelimiters(ByRef s As String)

        If Not IsNothing(s) Then
            s = s.Replace("&", " ")
            s = s.Replace("<", "")
            s = s.Replace(">", "")
        End If

    End Sub

    ''' <summary>
    ''' Changes the caller's variable in place, e.g. "a&lt;b" becomes "a&amp;lt;b".
    ''' </summary>
    Friend Sub EscapeXml(ByRef s As String)

        If Not IsNothing(s) Then
            ' & must be replaced first. Otherwise the & in entities added by the later lines would
            ' be escaped again, and "<" would end up as "&amp;lt;".
            s = s.Replace("&", "&amp;")
            s = s.Replace("<", "&lt;")
            s = s.Replace(">", "&gt;")
            s = s.Replace("'", "&apos;")
            s = s.Replace("""", "&quot;")
        End If

    End Sub
#End Region

End Module
