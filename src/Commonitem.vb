' Shared support for a shipment-tracking tool: proxy settings, two COM-visible result classes, and
' a module of helper routines. The module's three send routines each take a TrackingContext. They
' send the text held in its RequestBuilder, as a GET URL or as a POST body, through the
' module-wide ProxyConfig and RequestTimeout, then load the reply into its XMLResponse. Any
' failure sets IsError, and every later send routine skips a context that already has IsError set.
' The regex, digit, date and escape helpers prepare input values and read output values. Package
' and FieldPackage keep per-shipment results in Friend fields, which other code reads through
' read-only properties.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Net
Imports System.Text.RegularExpressions

#Region "Proxy Settings"

' holds the proxy configuration used for all web requests
Friend Class ProxySettings

    ''' <summary>
    ''' The defaults describe a disabled proxy with empty credentials and port 0, and the send
    ''' routines read port 0 as "no explicit port".
    ''' </summary>
    Private _blnProxyEnabled As Boolean = False
    Private _strProxyID As String = ""
    Private _strProxyPassword As String = ""
    Private _strProxyDomain As String = ""
    Private _strProxyAddress As String = ""
    Private _intProxyPort As Integer = 0

    ''' <summary>
    ''' Negative values are ignored and the old port is kept, so setting -1 after 8080 leaves 8080.
    ''' Zero is accepted and makes the send routines build the proxy from the address alone.
    ''' </summary>
    Public Property ProxyPort() As Integer
        Get
            Return _intProxyPort
        End Get
        Set(ByVal value As Integer)
            If Not IsNothing(value) AndAlso value >= 0 Then
                _intProxyPort = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing is ignored and the old value is kept; any other value is stored trimmed, so "  host
    ''' " is kept as "host".
    ''' </summary>
    Public Property ProxyAddress() As String
        Get
            Return _strProxyAddress
        End Get
        Set(ByVal value As String)
            If Not IsNothing(value) Then
                _strProxyAddress = value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rule as ProxyAddress. An empty domain makes the send routines build the
    ''' NetworkCredential without a domain.
    ''' </summary>
    Public Property ProxyDomain() As String
        Get
            Return _strProxyDomain
        End Get
        Set(ByVal value As String)
            If Not IsNothing(value) Then
                _strProxyDomain = value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Trimmed like the other strings, so leading or trailing spaces in a password are dropped
    ''' before it reaches NetworkCredential.
    ''' </summary>
    Public Property ProxyPassword() As String
        Get
            Return _strProxyPassword
        End Get
        Set(ByVal value As String)
            If Not IsNothing(value) Then
                _strProxyPassword = value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Must be non-empty after trimming for Validate to pass while the proxy is enabled.
    ''' </summary>
    Public Property ProxyID() As String
        Get
            Return _strProxyID
        End Get
        Set(ByVal value As String)
            If Not IsNothing(value) Then
                _strProxyID = value.Trim()
            End If
        End Set
    End Property

    Public Property ProxyEnabled() As Boolean
        Get
            Return _blnProxyEnabled
        End Get
        Set(ByVal value As Boolean)
            If Not IsNothing(value) Then
                _blnProxyEnabled = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checks ID, then password, then address, and reports only the first missing one through
    ''' strMessage. strMessage is left untouched whenever it returns True, including the disabled
    ''' case. Domain and port are not checked, because the send routines treat an empty domain and
    ''' port 0 as optional.
    ''' </summary>
    Friend Function Validate(ByRef strMessage As String) As Boolean
        If Not _blnProxyEnabled Then
            Return True
        End If
        If _strProxyID = "" Then
            strMessage = "Proxy ID is required when proxy is enabled"
        ElseIf _strProxyPassword = "" Then
            strMessage = "Proxy Password is required when proxy is enabled"
        ElseIf _strProxyAddress = "" Then
            strMessage = "Proxy Address is required"
        Else
            Return True
        End If
        Return False
    End Function

End Class

#End Region

#Region "Package"

' the Package object returns the contents of a single shipment request
' it will be used for exposing the retrieved package information to external applications

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class Package


#Region "Package Class Variables"

    ' TrackingNumber
    Friend TrackingNumberValue As String = ""
    ' TrackingSummary
    Friend TrackingSummaryValue As String = ""

    ' TrackingInfo
    Friend TrackingDetailItems() As String = New String() {}
    ' isSuccessful  - the whole transaction succesful? - will be true even if isError is true for any one package
    Friend ProcessedFlag As Boolean = True
    ' ErrorMessage - if the entire transaction is successful, this will be nothing (""), if it is not, it will contain the message
    Friend ErrorMessageValue As String = ""

#End Region

#Region "Read-Only Properties"

    Public ReadOnly Property PackageErrorMessage() As String
        Get
            Return ErrorMessageValue
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True, so a package reads as processed unless code in this assembly clears the
    ''' flag.
    ''' </summary>
    Public ReadOnly Property PackageProcessedSuccessfully() As Boolean
        Get
            Return ProcessedFlag
        End Get
    End Property

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so callers can loop over it without a null
    ''' check.
    ''' </summary>
    Public ReadOnly Property TrackingDetails() As String()
        Get
            Return TrackingDetailItems
        End Get
    End Property

    Public ReadOnly Property TrackingSummary() As String
        Get
            Return TrackingSummaryValue
        End Get
    End Property

    Public ReadOnly Property TrackingNumber() As String
        Get
            Return TrackingNumberValue
        End Get
    End Property

#End Region

End Class

#End Region

'Common Funtions used by the tracking tool
Friend Module TrackingHelpers

    ''' <summary>
    ''' There is no end anchor, so this matches the first five digits of a longer string:
    ''' GetZip5Raw("12345-6789") returns "12345", and IsValidZip5Raw accepts that string. The
    ''' trailing (?x) only turns on whitespace-ignoring mode and matches no text.
    ''' </summary>
    Private Const Zip5RawPattern As String = "^(\d{5})(?x)"
    ''' <summary>
    ''' Anchored at both ends, so it needs exactly four digits: "6789" matches and "67890" does not.
    ''' </summary>
    Private Const Zip4RawPattern As String = "^(\d{4})(?x)$"
    ''' <summary>
    ''' Dashed ZIP+4 such as "12345-6789". The groups capture the two parts, but GetZip9 returns the
    ''' whole match.
    ''' </summary>
    Private Const Zip9Pattern As String = "^(\d{5})-(\d{4})(?x)$"
    Private Const Zip9RawPattern As String = "^(\d{9})(?x)$"
    ''' <summary>
    ''' Not anchored, so any string that contains an address anywhere matches. It is used with
    ''' IgnoreCase, so lowercase letters pass the A-Z classes. The final part must be 2 to 4
    ''' letters.
    ''' </summary>
    Private Const EmailPattern As String = "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"
    ''' <summary>
    ''' Exactly ten digits. Formatted numbers can go through ExtractDigits first, so "(555)
    ''' 123-4567" becomes "5551234567" and then matches.
    ''' </summary>
    Private Const PhoneRawPattern As String = "^(\d{10})(?x)$"

    ''' <summary>
    ''' Read by every send routine in this module when it builds a request, so changes apply from
    ''' the next request on.
    ''' </summary>
    Friend ProxyConfig As New ProxySettings()
    ''' <summary>
    ''' In milliseconds, as WebRequest.Timeout expects, so 60000 gives each request one minute.
    ''' </summary>
    Friend RequestTimeout As Integer = 60000



#Region "Common Functions"

    ''' <summary>
    ''' Two-digit month followed by four-digit year, six characters with no separator.
    ''' </summary>
    Friend Function FormatMonthYear(ByVal d As Date) As String
        If IsNothing(d) = True Then Return ""
        Return Format(d, "MMyyyy")
    End Function

    ''' <summary>
    ''' Eight digits with the year first, so the results sort in date order as plain strings.
    ''' </summary>
    Friend Function FormatYearMonthDay(ByVal d As Date) As String
        If IsNothing(d) = True Then Return ""
        Return Format(d, "yyyyMMdd")
    End Function

    ''' <summary>
    ''' Keeps only the characters Char.IsDigit accepts, in their original order. Nothing, or a
    ''' string with no digits, gives "".
    ''' </summary>
    Friend Function ExtractDigits(ByVal strNumber As String) As String
        Dim strResult As String = ""
        If IsNothing(strNumber) = True Then Return strResult
        For intCount As Integer = 0 To strNumber.Length - 1
            If Char.IsDigit(strNumber(intCount)) = True Then
                strResult += CStr(strNumber(intCount))
            End If
        Next
        Return strResult
    End Function

#End Region

#Region "email, state, zip"

    ''' <summary>
    ''' These wrappers pass str straight to Regex, so callers must not pass Nothing. The Get
    ''' functions return "" when there is no match, because Match.ToString gives the matched text.
    ''' </summary>
    Friend Function IsValidZip4Raw(ByVal str As String) As Boolean
        Return Regex.IsMatch(str, Zip4RawPattern)
    End Function

    Friend Function GetZip4Raw(ByVal str As String) As String
        Return Regex.Match(str, Zip4RawPattern).ToString
    End Function

    Friend Function GetZip5Raw(ByVal str As String) As String
        Return Regex.Match(str, Zip5RawPattern).ToString
    End Function

    Friend Function IsValidZip5Raw(ByVal str As String) As Boolean
        Return Regex.IsMatch(str, Zip5RawPattern)
    End Function

    Friend Function IsValidZip9(ByVal str As String) As Boolean
        Return Regex.IsMatch(str, Zip9Pattern)
    End Function

    Friend Function GetZip9(ByVal str As String) As String
        Return Regex.Match(str, Zip9Pattern).ToString
    End Function

    Friend Function GetZip9Raw(ByVal str As String) As String
        Return Regex.Match(str, Zip9RawPattern).ToString
    End Function

    Friend Function IsValidZip9Raw(ByVal str As String) As Boolean
        Return Regex.IsMatch(str, Zip9RawPattern)
    End Function

    Friend Function GetEmail(ByVal str As String) As String
        Return Regex.Match(str, EmailPattern, RegexOptions.IgnoreCase).ToString
    End Function

    Friend Function IsValidEmail(ByVal str As String) As Boolean
        Return Regex.IsMatch(str, EmailPattern, RegexOptions.IgnoreCase)
    End Function

    Friend Function IsValidPhoneRaw(ByVal str As String) As Boolean
        Return Regex.IsMatch(str, PhoneRawPattern)
    End Function

#End Region

#Region "communiction functions"


    ''' <summary>
    ''' The whole request travels in the URL held by RequestBuilder, and the reply must be
    ''' well-formed XML. Nothing is sent when IsError is already set, so the first error message
    ''' stays in place.
    ''' </summary>
    Friend Sub SendGetRequest(ByVal oTransaction As TrackingContext)
        If oTransaction.IsError = False Then
            Try

                Dim oWebRequest As WebRequest = WebRequest.Create(oTransaction.RequestBuilder.ToString)
                oWebRequest.Timeout = RequestTimeout

                ' Credentials carry the domain only when one is set. With port 0 the proxy is
                ' built from the address string alone, which WebProxy parses as a URI.
                If ProxyConfig.ProxyEnabled = True Then
                    Dim oNetworkCredential As NetworkCredential
                    If ProxyConfig.ProxyDomain <> "" Then
                        oNetworkCredential = New NetworkCredential(ProxyConfig.ProxyID, ProxyConfig.ProxyPassword, ProxyConfig.ProxyDomain)
                    Else
                        oNetworkCredential = New NetworkCredential(ProxyConfig.ProxyID, ProxyConfig.ProxyPassword)
                    End If
                    Dim oWebProxy As WebProxy
                    If (ProxyConfig.ProxyPort <> 0) Then
                        oWebProxy = New WebProxy(ProxyConfig.ProxyAddress, ProxyConfig.ProxyPort)
                    Else
                        oWebProxy = New WebProxy(ProxyConfig.ProxyAddress)
                    End If

                    oWebProxy.Credentials = oNetworkCredential
                    oWebRequest.Proxy = oWebProxy
                End If

                ' GetResponse throws on network failure and on HTTP error status codes, and
                ' LoadXml throws on malformed XML. All of these land in the Catch below.
                Using sr As New StreamReader(oWebRequest.GetResponse().GetResponseStream)
                    oTransaction.XMLResponse.LoadXml(sr.ReadToEnd())
                End Using

            Catch e As Exception ' no internet connection / url unavailibe / Exceptions returned in parsing XML
                oTransaction.IsError = True
                oTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH USPS"
                ' The response is replaced with an empty document, so callers never read a partly
                ' loaded or earlier reply.
                oTransaction.XMLResponse = New XmlDocument
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Same flow as SendGetRequest, except that RequestBuilder holds a form-encoded body that is
    ''' POSTed to strUrl instead of a query URL.
    ''' </summary>
    Friend Sub PostToUps(ByVal oTransaction As TrackingContext, ByVal strUrl As String)
        If oTransaction.IsError = False Then
            Try

                Dim oWebRequest As WebRequest = WebRequest.Create(strUrl)
                oWebRequest.Timeout = RequestTimeout
                oWebRequest.Method = "POST"
                ' ContentLength and the other headers must be set before GetRequestStream is
                ' called; the value is the UTF-8 byte count the StreamWriter below writes.
                oWebRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(oTransaction.RequestBuilder.ToString)
                oWebRequest.ContentType = "application/x-www-form-urlencoded"

                If ProxyConfig.ProxyEnabled = True Then
                    Dim oNetworkCredential As NetworkCredential
                    If ProxyConfig.ProxyDomain <> "" Then
                        oNetworkCredential = New NetworkCredential(ProxyConfig.ProxyID, ProxyConfig.ProxyPassword, ProxyConfig.ProxyDomain)
                    Else
                        oNetworkCredential = New NetworkCredential(ProxyConfig.ProxyID, ProxyConfig.ProxyPassword)
                    End If
                    Dim oWebProxy As WebProxy
                    If (ProxyConfig.ProxyPort <> 0) Then
                        oWebProxy = New WebProxy(ProxyConfig.ProxyAddress, ProxyConfig.ProxyPort)
                    Else
                        oWebProxy = New WebProxy(ProxyConfig.ProxyAddress)
                    End If

                    oWebProxy.Credentials = oNetworkCredential
                    oWebRequest.Proxy = oWebProxy
                End If

                ' Close flushes the writer and closes the request stream. It must come before
                ' GetResponse, or the declared ContentLength is not met and the request is never
                ' completed.
                Dim sw As New StreamWriter(oWebRequest.GetRequestStream())
                sw.Write(oTransaction.RequestBuilder.ToString)
                sw.Close()

                Using sr As New StreamReader(oWebRequest.GetResponse().GetResponseStream)
                    oTransaction.XMLResponse.LoadXml(sr.ReadToEnd())
                End Using

            Catch e As Exception ' no internet connection / url unavailibe / Exceptions returned in parsing XML
                oTransaction.IsError = True
                oTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH UPS"
                oTransaction.XMLResponse = New XmlDocument
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same steps as PostToUps apart from the error message text. On any failure both set IsError
    ''' and leave XMLResponse as an empty document.
    ''' </summary>
    Friend Sub PostToDhl(ByVal oTransaction As TrackingContext, ByVal strUrl As String)
        If oTransaction.IsError = False Then
            Try

                Dim oWebRequest As WebRequest = WebRequest.Create(strUrl)
                oWebRequest.Timeout = RequestTimeout
                oWebRequest.Method = "POST"
                oWebRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(oTransaction.RequestBuilder.ToString)
                oWebRequest.ContentType = "application/x-www-form-urlencoded"

                If ProxyConfig.ProxyEnabled = True Then
                    Dim oNetworkCredential As NetworkCredential
                    If ProxyConfig.ProxyDomain <> "" Then
                        oNetworkCredential = New NetworkCredential(ProxyConfig.ProxyID, ProxyConfig.ProxyPassword, ProxyConfig.ProxyDomain)
                    Else
                        oNetworkCredential = New NetworkCredential(ProxyConfig.ProxyID, ProxyConfig.ProxyPassword)
                    End If
                    Dim oWebProxy As WebProxy
                    If (ProxyConfig.ProxyPort <> 0) Then
                        oWebProxy = New WebProxy(ProxyConfig.ProxyAddress, ProxyConfig.ProxyPort)
                    Else
                        oWebProxy = New WebProxy(ProxyConfig.ProxyAddress)
                    End If

                    oWebProxy.Credentials = oNetworkCredential
                    oWebRequest.Proxy = oWebProxy
                End If

                Dim sw As New StreamWriter(oWebRequest.GetRequestStream())
                sw.Write(oTransaction.RequestBuilder.ToString)
                sw.Close()

                Using sr As New StreamReader(oWebRequest.GetResponse().GetResponseStream)
                    oTransaction.XMLResponse.LoadXml(sr.ReadToEnd())
                End Using

            Catch e As Exception ' no internet connection / url unavailibe / Exceptions returned in parsing XML
                oTransaction.IsError = True
                oTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH DHL"
                oTransaction.XMLResponse = New XmlDocument
            End Try
        End If

    End Sub


#End Region

#Region "versioning"


    ''' <summary>
    ''' Reads the file version resource of the running assembly and joins the product major and
    ''' minor parts with a dot, so parts 3 and 1 give "3.1". Build and revision parts are dropped.
    ''' </summary>
    Friend Function GetAssemblyVersion() As String
        Dim oVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location)
        Return oVersionInfo.ProductMajorPart & "." & oVersionInfo.ProductMinorPart
    End Function

#End Region

#Region "Unescaping"

    ''' <summary>
    ''' Reverses EscapeForXml for the same five entities, so "a&amp;lt;b&amp;amp;c" comes back as
    ''' "a&lt;b&amp;c". Numeric references such as "&amp;#38;" are left unchanged, and Nothing gives
    ''' "".
    ''' </summary>
    Friend Function UnescapeXml(ByVal str As String) As String
        If IsNothing(str) = True Then Return ""
        str = str.Replace("&lt;", "<")
        str = str.Replace("&gt;", ">")
        str = str.Replace("&apos;", "'")
        str = str.Replace("&quot;", """")
        ' Ampersands go last, so "&amp;lt;" gives "&lt;" and is not unescaped twice.
        str = str.Replace("&amp;", "&")
        Return str
    End Function


#End Region

#Region "Input Sanitization"

    ''' <summary>
    ''' Removes markup characters instead of escaping them: "A&amp;B &lt;Co&gt;" becomes "A B Co".
    ''' StripXmlDelimiters has the same body and gives the same result.
    ''' </summary>
    Friend Sub SanitizeForXml(ByRef str As String)
        If IsNothing(str) = True Then Exit Sub
        str = str.Replace("&", " ")
        str = str.Replace("<", "")
        str = str.Replace(">", "")
    End Sub

    Friend Sub StripXmlDelimiters(ByRef str As String)
        If IsNothing(str) = True Then Exit Sub
        str = str.Replace("&", " ")
        str = str.Replace("<", "")
        str = str.Replace(">", "")
    End Sub

    ' escapes the XML special characters of a value
    Friend Sub EscapeForXml(ByRef str As String)
        If IsNothing(str) = True Then Exit Sub
        ' Ampersands go first; escaping them later would turn the "&" of each "&lt;" just
        ' added into "&amp;lt;". Example: "a<b&c" becomes "a&lt;b&amp;c".
        str = str.Replace("&", "&amp;") ' this one must be first
        str = str.Replace("<", "&lt;")
        str = str.Replace(">", "&gt;")
        ' Apostrophes and quotes are escaped as well, so the result can sit inside an attribute
        ' quoted with either ' or ".
        str = str.Replace("'", "&apos;")
        str = str.Replace("""", "&quot;")
    End Sub

#End Region

End Module


#Region "Field Tracking Package Class"

''' <summary>
''' Field-level result for one tracked item, exposed to COM through an automatically generated dual
''' interface, as Package is. Its summary and details are USPSFieldTrackingDetail objects rather
''' than strings.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class FieldPackage

    ' tracking number
    Friend TrackingNumberText As String = ""

    ' tracking summary details
    Friend TrackingSummaryDetailsValue As USPSFieldTrackingDetail

    ' tracking details
    Friend TrackingDetailItems() As USPSFieldTrackingDetail = New USPSFieldTrackingDetail() {}

    ' signed for by name
    Friend SignedForByNameValue As String = ""

    ' authorized agent
    Friend AuthorizedAgentFlag As Boolean = False

    ' Firm Name
    Friend FirmNameValue As String = ""

    ' Guaranteed Delivery date
    Friend GuaranteedDeliveryDateValue As String = ""

    ' isSuccessful  - the whole transaction succesful? -  will be true even if isError is true for any one package
    Friend ProcessedFlag As Boolean = True
    ''' <summary>
    ''' Starts empty and is read through PackageErrorMessage, alongside ProcessedFlag.
    ''' </summary>
    Friend ErrorMessageValue As String = ""

    ''' <summary>
    ''' Creates the summary detail up front, so TrackingSummaryDetails does not return Nothing on a
    ''' new object. TrackingDetailItems already starts as an empty array.
    ''' </summary>
    Public Sub New()
        TrackingSummaryDetailsValue = New USPSFieldTrackingDetail
    End Sub

#Region "Public Properties"

    Public ReadOnly Property PackageErrorMessage() As String
        Get
            Return ErrorMessageValue
        End Get
    End Property

    Public ReadOnly Property PackageProcessedSuccessfully() As Boolean
        Get
            Return ProcessedFlag
        End Get
    End Property

    Public ReadOnly Property TrackingSummaryDetails() As USPSFieldTrackingDetail
        Get
            Return TrackingSummaryDetailsValue
        End Get
    End Property

    Public ReadOnly Property GuaranteedDeliveryDate() As String
        Get
            Return GuaranteedDeliveryDateValue
        End Get
    End Property

    Public ReadOnly Property FirmName() As String
        Get
            Return FirmNameValue
        End Get
    End Property

    ''' <summary>
    ''' Defaults to False until code in this assembly sets AuthorizedAgentFlag.
    ''' </summary>
    Public ReadOnly Property AuthorizedAgent() As Boolean
        Get
            Return AuthorizedAgentFlag
        End Get
    End Property

    Public ReadOnly Property SignedForByName() As String
        Get
            Return SignedForByNameValue
        End Get
    End Property

    Public ReadOnly Property TrackingNumber() As String
        Get
            Return TrackingNumberText
        End Get
    End Property

    Public ReadOnly Property TrackingDetails() As USPSFieldTrackingDetail()
        Get
            Return TrackingDetailItems
        End Get
    End Property

#End Region

End Class

#End Region
