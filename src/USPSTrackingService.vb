Imports System.Threading
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' THIS CLASS WRAPS THE FUNCTIONALITY OF THE USPS TRACKCONFIRM AND TRACKFIELD REQUEST OBJECTS IN A EASY TO CONSUME 
''' FORMAT. SIMPLY DECLARE A USPSTrackingService OBJECT AND USE IT TO ACCESS THE REQUIRED METHODS. 
''' </summary>
''' <remarks></remarks>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class USPSTrackingService

    ''' <summary>
    ''' INSTANCE OF THE MAIN LICENSE OBJECT
    ''' </summary>
    ''' <remarks></remarks>
    Private moLicense As New LicenseInfo()

    ''' <summary>
    ''' INSTANCE OF THE DLL UNLOCK OBJECT
    ''' </summary>
    ''' <remarks></remarks>
    Private moDLLUnlock As UnlockManager = New UnlockManager(Key_U, Registry_U)

    ''' <summary>
    ''' INSTANCE OF THE USPS FIELD TRACKING OBJECT
    ''' </summary>
    ''' <remarks></remarks>
    Private moFieldTracking As New FieldTrackRequestProcessor()

    Private msVersion As String = TrackingHelpers.GetAssemblyVersion()

    ''' <summary>
    ''' INSTANCE OF THE TRACKCONFIRM OBJECT
    ''' </summary>
    ''' <remarks></remarks>
    Private moConfirmTracking As New TrackRequestProcessor()


    ''' <summary>
    ''' THE REGISTRY SETTING TO PERFORM DLL UNLOCKS AGAINST
    ''' </summary>
    ''' <remarks></remarks>
    Private Const Registry_U As String = "SOFTWARE\USPSTrackingTool\Settings"

    ''' <summary>
    ''' DLL UNLOCK HASH ADDITION KEY, THIS IS HOW YOU AUTOMATICALLY UNLOCK THIS COMPONENT
    ''' </summary>
    ''' <remarks></remarks>
    Private Const Key_U As String = "UNLOCK_HASH_ADDITION_PLACEHOLDER"

    Public Sub New()

    End Sub


    ''' <summary>
    ''' TRACK A USPS FIELD REQUEST
    ''' </summary>
    ''' <param name="TrackingNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TrackFieldRequest(ByVal TrackingNumber As String) As USPSFieldTrackingResponse
        Dim lsaTrackingNumbers(0) As String
        lsaTrackingNumbers(0) = TrackingNumber
        Return moFieldTracking.ProcessFieldTrackRequest(lsaTrackingNumbers, moLicense, False, moDLLUnlock)
    End Function

    ''' <summary>
    ''' TRACK A USPS FIELD REQUEST
    ''' </summary>
    ''' <param name="TrackingNumbers"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TrackFieldRequest(ByVal TrackingNumbers() As String) As USPSFieldTrackingResponse
        Return moFieldTracking.ProcessFieldTrackRequest(TrackingNumbers, moLicense, False, moDLLUnlock)
    End Function


    ''' <summary>
    ''' TRACK A USPS CONFIRM REQUEST
    ''' </summary>
    ''' <param name="TrackingNumbers"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TrackRequest(ByVal TrackingNumbers() As String) As USPSTrackingResponse
        Return moConfirmTracking.ProcessTrackRequest(TrackingNumbers, moLicense, moDLLUnlock, False)
    End Function

    ''' <summary>
    ''' TRACK A USPS CONFIRM REQUEST
    ''' </summary>
    ''' <param name="TrackingNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TrackRequest(ByVal TrackingNumber As String) As USPSTrackingResponse
        Dim lsaTrackingNumbers(0) As String
        lsaTrackingNumbers(0) = TrackingNumber
        Return moConfirmTracking.ProcessTrackRequest(lsaTrackingNumbers, moLicense, moDLLUnlock, False)
    End Function


    ''' <summary>
    ''' TRACK ONE OF THE USPS TEST REQUESTS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PreDefinedTestRequestTrackConfirm1() As USPSTrackingResponse
        Dim lsaTrackingNumbers(0) As String
        lsaTrackingNumbers(0) = "EJ958083578US"
        Return moConfirmTracking.ProcessTrackRequest(lsaTrackingNumbers, moLicense, moDLLUnlock, True)
    End Function

    ''' <summary>
    ''' TRACK ONE OF THE USPS TEST REQUESTS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PreDefinedTestRequestTrackConfirm2() As USPSTrackingResponse
        Dim lsaTrackingNumbers(0) As String
        lsaTrackingNumbers(0) = "EJ958088694US"
        Return moConfirmTracking.ProcessTrackRequest(lsaTrackingNumbers, moLicense, moDLLUnlock, True)
    End Function

    ''' <summary>
    ''' TRACK ONE OF THE USPS TEST REQUESTS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PreDefinedTestRequestTrackField1() As USPSFieldTrackingResponse
        Dim lsaTrackingNumbers(0) As String
        lsaTrackingNumbers(0) = "EJ958083578US"
        Return moFieldTracking.ProcessFieldTrackRequest(lsaTrackingNumbers, moLicense, True, moDLLUnlock)
    End Function

    ''' <summary>
    ''' TRACK ONE OF THE USPS TEST REQUESTS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PreDefinedTestRequestTrackField2() As USPSFieldTrackingResponse
        Dim lsaTrackingNumbers(0) As String
        lsaTrackingNumbers(0) = "EJ958088694US"
        Return moFieldTracking.ProcessFieldTrackRequest(lsaTrackingNumbers, moLicense, True, moDLLUnlock)
    End Function


    ''' <summary>
    ''' RETURNS THE COMPONENT AND ASSEMBLY VERSION
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As String
        Get
            Return msVersion
        End Get
    End Property

    ''' <summary>
    ''' UNLOCK THIS COMPONENT BASED ON THE INPUTTED KEY
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UnlockComponent(ByVal Key As String) As Boolean
        Return moDLLUnlock.VerifyUnlockKey(Key)
    End Function

    ''' <summary>
    ''' RETURNS WHETHER OR NOT THIS COMPONENT IS UNLOCKED
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            Return moDLLUnlock.IsDLLUnlocked
        End Get
    End Property

    ''' <summary>
    ''' USPS CONNECTION TIMEOUT SETTING
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConnectionTimeout() As Integer
        Get
            Return CInt(TrackingHelpers.RequestTimeout / 1000)
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                If Value >= 5 AndAlso Value <= 100 Then
                    TrackingHelpers.RequestTimeout = Value * 1000
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' PORT THAT ACTS AS YOUR PROXY FOR THE USPS CONNECTION
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProxyPort() As Integer
        Get
            Return TrackingHelpers.ProxyConfig.ProxyPort
        End Get
        Set(ByVal Value As Integer)
            TrackingHelpers.ProxyConfig.ProxyPort = Value
        End Set
    End Property
    ''' <summary>
    ''' ACTS AS THE PASSWORD FOR THE USPS PROXY CONNECTION
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProxyPassword() As String
        Get
            Return TrackingHelpers.ProxyConfig.ProxyPassword
        End Get
        Set(ByVal Value As String)
            TrackingHelpers.ProxyConfig.ProxyPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' ACTS AS THE USER ID FOR THE USPS PROXY CONNECTION
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProxyID() As String
        Get
            Return TrackingHelpers.ProxyConfig.ProxyID
        End Get
        Set(ByVal Value As String)
            TrackingHelpers.ProxyConfig.ProxyID = Value
        End Set
    End Property

    ''' <summary>
    ''' DENOTES IF THE USPS CONNECTION SHOULD BE ATTEMPTED VIA A PROXY
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProxyEnabled() As Boolean
        Get
            Return TrackingHelpers.ProxyConfig.ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            TrackingHelpers.ProxyConfig.ProxyEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' ACTS AS THE PROXY DOMAIN USED WHEN CONNECTING TO THE USPS
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProxyDomain() As String
        Get
            Return TrackingHelpers.ProxyConfig.ProxyDomain
        End Get
        Set(ByVal Value As String)
            TrackingHelpers.ProxyConfig.ProxyDomain = Value
        End Set
    End Property

    ''' <summary>
    ''' ACTS AS THE ADDRESS OR IP TO INTIATE THE USPS PROXY CONNECTION
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProxyAddress() As String
        Get
            Return TrackingHelpers.ProxyConfig.ProxyAddress
        End Get
        Set(ByVal Value As String)
            TrackingHelpers.ProxyConfig.ProxyAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' USPS USER ID ASSIGNED TO THIS CLASS
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property USPSUserID() As String
        Get
            Return moLicense.USPSUserID
        End Get
        Set(ByVal Value As String)
            moLicense.USPSUserID = Value
        End Set
    End Property
End Class


''' <summary>
''' THIS CLASS IS USED TO STORE CREDENTIAL DATA FOR USPS SERVICES
''' </summary>
''' <remarks></remarks>
Friend Class LicenseInfo

    Private msUSPSUserID As String = ""

    ''' <summary>
    ''' USPS USER ID FOR TOOL (BASED OFF INDIVIDUAL'S REGISTRATION)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property USPSUserID() As String
        Get
            Return msUSPSUserID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                msUSPSUserID = Value.Trim()
            End If
        End Set
    End Property


    ''' <summary>
    ''' USED TO CHECK IF A SET OF CREDENTIALS ARE VALID
    ''' </summary>
    ''' <param name="sMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ValidateUserId(ByRef sMessage As String) As Boolean
        TrackingHelpers.SanitizeForXml(Me.msUSPSUserID)
        If msUSPSUserID = "" Then
            sMessage = "INVALID USPS USER ID IN LICENSE OBJECT"
        Else
            Return True
        End If
        Return False
    End Function

End Class

''' <summary>
''' RECEIVES THE RESPONSE FROM THE USPS TRACKCONFIRM REQUEST OBJECT. STORES DELIVERY STATUS
''' INFORMATION AND SOME CONSOLIDATED PACKAGE LOCATION INFORMATION. THESE PROPERTIES ARE EASILY 
''' ACCESSIBLE AND CAN BE USED TO VIEW ALL POSSIBLE ATTRIBUTES OF A GIVEN PACKAGE (INCLUDING CURRENT 
''' LOCATION INFORMATION).
''' </summary>
''' <remarks></remarks>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class USPSTrackingResponse

    ''' <summary>
    ''' MESSAGE A TRANSACTION ERROR MESSAGE STORED BY THIS OBJECT
    ''' </summary>
    ''' <remarks></remarks>
    Friend ErrorText As String = ""

    ''' <summary>
    ''' IF TRUE THEN TRANSACTION EXECUTED SUCCESSFULLY
    ''' </summary>
    ''' <remarks></remarks>
    Friend Successful As Boolean = False

    ''' <summary>
    ''' ARRAY HOLDING TRACKING DATA FOR VARIOUS PACKAGES IN THE TRACKCONFIRM RESPONSE
    ''' </summary>
    ''' <remarks></remarks>
    Friend Packages As Package() = New Package() {}


    ''' <summary>
    ''' THE REQUEST XML SENT TO USPS IS NOT REQUIRED FOR NORMAL DEVELOPMENT.
    ''' HOWEVER IT'S MADE AVAILABLE HERE FOR DEBUGGING PURPOSES.
    ''' </summary>
    ''' <remarks></remarks>
    Friend RequestXml As String = ""

    ''' <summary>
    ''' THE RESPONSE XML RECEIVED FROM USPS IS NOT REQUIRED FOR NORMAL DEVELOPMENT.
    ''' HOWEVER IT'S MADE AVAILABLE HERE FOR DEBUGGING PURPOSES.
    ''' </summary>
    ''' <remarks></remarks>
    Friend ResponseXml As String = ""

    ''' <summary>
    ''' THE RESPONSE XML RECEIVED FROM USPS IS NOT REQUIRED FOR NORMAL DEVELOPMENT.
    ''' HOWEVER IT'S MADE AVAILABLE HERE FOR DEBUGGING PURPOSES.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            Return ResponseXml
        End Get
    End Property

    ''' <summary>
    ''' THE REQUEST XML SENT TO USPS IS NOT REQUIRED FOR NORMAL DEVELOPMENT.
    ''' HOWEVER IT'S MADE AVAILABLE HERE FOR DEBUGGING PURPOSES.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RequestXMLDoc() As String
        Get
            Return RequestXml
        End Get
    End Property

    ''' <summary>
    ''' RETURNS AN ARRAY OF PACKAGE OBJECTS CONTAINING TRACKING INFORMATION FOR VARIOUS
    ''' TRACKING NUMBERS SUPPLIED IN YOUR REQUEST.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PackageData() As Package()
        Get
            Return Packages
        End Get
    End Property

    ''' <summary>
    ''' DENOTES WHETHER OR NOT THIS REQUEST WAS SUCCESSFUL, IF NOT THEN TRANSACTIONERRORMESSAGE HAS
    ''' VALUABLE INFORMATION FOR YOU ABOUT THE TRANSACTION ERROR.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            Return Successful
        End Get
    End Property

    ''' <summary>
    ''' IF THE TRANSACTIONSUCCESSFUL FLAG IS SET TO FALSE, THEN THERE WAS AN ERROR WITH AT
    ''' LEAST ONE PORTION OF YOUR REQUEST. CATCH THE ERROR MESSAGE HERE.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            Return ErrorText
        End Get
    End Property

End Class

''' <summary>
''' HANDLES PERFORMING TRACKCONFIRM REQUESTS
''' </summary>
''' <remarks></remarks>
Friend Class TrackRequestProcessor

    ''' <summary>
    ''' MAX ALLOWABLE TRACKING NUMBERS BY USPS IN ANY GIVEN TRACKCONFIRM REQUEST
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cMaxNumberTracking As Integer = 10

    ''' <summary>
    ''' TEXT UTILIZED AS ROOT TO ALL ERRORS GENERATED BY THIS CLASS
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cUSPS_CLASS_ROOT As String = "USPS TRACKING SERVICE"


    ''' <summary>
    ''' PRIMARY REQUEST URL TO SEND REQUEST TO WHEN LIVE TRANSACTIONS ARE BEING PERFORMED
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cEndPoint As String = "http://production.shippingapis.com/ShippingAPI.dll?API=TrackV2&XML="

    ''' <summary>
    ''' SECONDARY REQUEST URL TO SEND REQUEST TO WHEN TEST TRANSACTIONS ARE BEING PERFORMED
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cTestEndPoint As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=TrackV2&XML="



    ''' <summary>
    ''' STRIPS OUT EXCESS CHARACTERS THAT ARE NOT ALLOWED FOR TRACKING NUMBERS BY USPS
    ''' </summary>
    ''' <param name="sData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateTrackingNumber(ByRef sData As String) As Boolean
        If IsNothing(sData) Then
            sData = ""
        End If
        sData = sData.ToUpper.Replace(" ", "")
        TrackingHelpers.SanitizeForXml(sData)
        If sData = "" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' VALIDATES AN ARRAY OF TRACKING NUMBERS USING THE VALIDATETRACKINGNUMBER FUNCTION ABOVE
    ''' </summary>
    ''' <param name="sTrackingNumbers"></param>
    ''' <remarks></remarks>
    Private Sub ValidateArray(ByRef sTrackingNumbers() As String)

        ' IF THERE ARE MORE TRACKING NUMBERS THEN WE CAN USE IN ONE REQUEST, ONLY
        ' USE THE FIRST 10 TRACKING NUMBERS
        If sTrackingNumbers.Length > cMaxNumberTracking Then
            Dim sBuffer(cMaxNumberTracking - 1) As String
            For i As Integer = 0 To sBuffer.Length - 1
                sBuffer(i) = sTrackingNumbers(i)
            Next
            sTrackingNumbers = sBuffer
        Else
            ' OTHERWISE JUST COPY THE ARRAY OVER
            sTrackingNumbers = sTrackingNumbers.Clone()
        End If
    End Sub

    ''' <summary>
    ''' RUNS BASIC VALIDATION ON ALL PARAMETERS SUPPLIED FROM THE MAIN API CALLER
    ''' TO ENSURE THE REQUEST CAN BE PROCESSED PROPERLY
    ''' </summary>
    ''' <param name="sTrackingNumbers"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateTrackingNumbers(ByRef sTrackingNumbers() As String) As Boolean

        ' KEEPS TRACK OF ALL THE INVALID TRACKING NUMBERS
        Dim iInvalidEntries As Integer = 0
        If IsNothing(sTrackingNumbers) Then
            ReDim sTrackingNumbers(-1)
            Return False
        End If

        ValidateArray(sTrackingNumbers)
        ' IF WE PASSED IN VALID TRACKING NUMBERS THEN WE SHOULDN'T FIND ANY INVALID NUMBERS DURING
        ' OUR VALIDATION PROCESS, OTHERWISE KICK OUT THE REQUEST, SOME ABSOLUTELY HORRIFIC DATA HAS
        ' BEEN PASSED INTO THIS CLASS
        For i As Integer = 0 To sTrackingNumbers.Length - 1
            If Not ValidateTrackingNumber(sTrackingNumbers(i)) Then
                iInvalidEntries += 1
            End If
        Next

        If iInvalidEntries = sTrackingNumbers.Length Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' UTILIZED TO GENERATE THE USPS REQUEST XML NEEDED TO INITIALIZE THE REQUEST ABOVE
    ''' </summary>
    ''' <param name="TransResponse"></param>
    ''' <param name="sTrackingNumbers"></param>
    ''' <param name="LicenseData"></param>
    ''' <param name="bTestFlag"></param>
    ''' <remarks></remarks>
    Private Sub GenerateRequestXML(ByVal TransResponse As TrackingContext, ByVal sTrackingNumbers() As String, ByVal LicenseData As LicenseInfo, ByVal bTestFlag As Boolean)

        ' PREPARE THE REQUEST XML
        If bTestFlag = True Then
            TransResponse.RequestBuilder.Append(cTestEndPoint)
        Else
            TransResponse.RequestBuilder.Append(cEndPoint)
        End If

        TransResponse.RequestBuilder.Append("<TrackRequest USERID=""" & LicenseData.USPSUserID & """>" & vbCrLf)
        For i As Integer = 0 To sTrackingNumbers.Length - 1
            If Not sTrackingNumbers(i) = "" Then
                TransResponse.RequestBuilder.Append("<TrackID ID=""" & sTrackingNumbers(i) & """></TrackID>")
            End If
        Next
        TransResponse.RequestBuilder.Append("</TrackRequest>")
    End Sub

    ''' <summary>
    ''' MAPS RESPONSES TO THE APPROPRIATE VALUES IN THE ARRAY, IF ANY TRANSACTION ERROR
    ''' OCCURED, CREATES A BLANK OBJECT AND SETS ERROR ATTRIBUTES THERE FOR THE USER
    ''' TO VIEW
    ''' </summary>
    ''' <param name="TransResponse"></param>
    ''' <param name="Response"></param>
    ''' <param name="sTrackingNumbers"></param>
    ''' <remarks></remarks>
    Private Sub BuildErrorResponse(ByVal TransResponse As TrackingContext, ByRef Response As USPSTrackingResponse, ByVal sTrackingNumbers() As String)

        Response = New USPSTrackingResponse
        Response.ErrorText = TransResponse.TransactionErrorMessage

        ' IF AT LEAST ONE TRACKING NUMBER WAS INCLUDED, THEN WE WANT TO PERFORM
        ' THIS STEP
        If Not sTrackingNumbers.Length = 0 Then

            ' KEEPS A BASIC STARTING POSITION GOING FOR ALL OF THE REQUESTS
            ReDim Response.Packages(sTrackingNumbers.Length - 1)

            ' CONSTRUCTS THE RETURN LIST OF PACKAGES
            For ii As Integer = 0 To sTrackingNumbers.Length - 1
                Response.Packages(ii) = New Package
                Response.Packages(ii).TrackingNumberValue = sTrackingNumbers(ii)
                Response.Packages(ii).ProcessedFlag = False
            Next

        End If
    End Sub


    ''' <summary>
    ''' PRIMARY PROCESSING FUNCTION FOR ALL TRACKCONFIRM OBJECTS
    ''' </summary>
    ''' <param name="sTrackingNumbers"></param>
    ''' <param name="LicenseData"></param>
    ''' <param name="UnlockInfo"></param>
    ''' <param name="bTestFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ProcessTrackRequest(ByVal sTrackingNumbers() As String, ByVal LicenseData As LicenseInfo, ByVal UnlockInfo As UnlockManager, ByVal bTestFlag As Boolean) As USPSTrackingResponse

        ' STORES VALUES FOR THIS TRANSACTION
        Dim TransResponse As New TrackingContext
        Dim Response As USPSTrackingResponse

        UnlockInfo.RefreshUnlockStatus()

        If Not ValidateTrackingNumbers(sTrackingNumbers) Then
            TransResponse.IsError = True
            TransResponse.TransactionErrorMessage = "INVALID TRACKING NUMBER(S) DETECTED"
        ElseIf Not LicenseData.ValidateUserId(TransResponse.TransactionErrorMessage) Then
            TransResponse.IsError = True
        Else
            If Not UnlockInfo.IsDLLUnlocked Then
                TransResponse.IsError = True
                TransResponse.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
            Else

                GenerateRequestXML(TransResponse, sTrackingNumbers, LicenseData, bTestFlag)
                TrackingHelpers.SendGetRequest(TransResponse)
                CheckForUSPSError(TransResponse)
                ExtractResponse(TransResponse, Response, sTrackingNumbers)

            End If
        End If

        ' IF ERROR OCCURED AT ANY POINT THEN LOAD ERROR INTO RETURN VALUE AND EXIT
        If TransResponse.IsError Then
            BuildErrorResponse(TransResponse, Response, sTrackingNumbers)
        Else
            Response.Successful = True
        End If

        Response.RequestXml = TransResponse.RequestBuilder.ToString()
        Response.ResponseXml = TransResponse.XMLResponse.OuterXml()
        Return Response

    End Function


    ''' <summary>
    ''' OPTIMUM FUNCTION FOR EXTRACTING INDIVIDUAL PACKAGE DETAIL FROM THE USPS TRACKCONFIRM RESPONSE OBJECT
    ''' </summary>
    ''' <param name="TransResponse"></param>
    ''' <param name="Response"></param>
    ''' <param name="sTrackingNumbers"></param>
    ''' <remarks></remarks>
    Private Sub ExtractResponse(ByVal TransResponse As TrackingContext, ByRef Response As USPSTrackingResponse, ByVal sTrackingNumbers() As String)

        ' KEEPS TRACK OF TOTAL VALID TRACKING NUMBERS PASSED TO USPS
        Dim iNumbers As Integer = 0
        ' BUILD OUT RESPONSE USING TRACK RESULT XML
        If TransResponse.IsError = False Then
            Response = New USPSTrackingResponse
            ReDim Response.Packages(sTrackingNumbers.Length - 1)

            Dim piValidNumbers As XmlNodeList
            Dim piValidLocations As XmlNodeList
            Dim piCurrentNumber As XmlNode
            Try
                ' GET A LIST OF ALL THE TRACKING NODES WE DID A PASS AT TRACKING
                piValidNumbers = TransResponse.XMLResponse.SelectNodes("//TrackResponse/TrackInfo")

                For iii As Integer = 0 To sTrackingNumbers.Length - 1
                    Response.Packages(iii) = New Package
                    ' IF WE DIDN'T ATTEMPT TO TRACK THE NUMBER WE SKIP WITHIN THE LOOP AND
                    ' LET THE USER KNOW BY PROPER MESSAGE
                    If sTrackingNumbers(iii) = "" Then
                        Response.Packages(iii).ErrorMessageValue = "INVALID TRACKING NUMBER"
                        Response.Packages(iii).ProcessedFlag = False

                    Else
                        ' IF WE DID ATTEMPT A "SUCCESSFUL" TRACK, THEN WE MUST DETERMINE IF WE GOT THE PROPER RESPONSE OR
                        ' IF WE ENCOUNTERED AN ERROR. IF WE ENCOUNTERED AN ERROR, THEN WE LET THE USER KNOW AND MOVE TO THE
                        ' NEXT TRACKING NUMBER
                        ' PULL INFO NODE FROM LOOPED EXTRACTION
                        piCurrentNumber = piValidNumbers(iNumbers)
                        iNumbers += 1

                        Response.Packages(iii).TrackingNumberValue = sTrackingNumbers(iii)
                        If piCurrentNumber.SelectNodes("./Error/Description").Count Then
                            Response.Packages(iii).ErrorMessageValue = TrackingHelpers.UnescapeXml(piCurrentNumber.SelectSingleNode("./Error/Description").InnerText)
                            Response.Packages(iii).ProcessedFlag = False
                        Else
                            ' LOAD BACK LOCATION INFO THROUGH USPS RESPONSE
                            If piCurrentNumber.SelectNodes("./TrackSummary").Count Then
                                Response.Packages(iii).TrackingSummaryValue = TrackingHelpers.UnescapeXml(piCurrentNumber.SelectSingleNode("./TrackSummary").InnerText)
                            End If

                            piValidLocations = piCurrentNumber.SelectNodes("./TrackDetail")
                            If piValidLocations.Count Then
                                ReDim Response.Packages(iii).TrackingDetailItems(piValidLocations.Count - 1)
                            End If

                            For i As Integer = 0 To piValidLocations.Count - 1
                                Response.Packages(iii).TrackingDetailItems(i) = TrackingHelpers.UnescapeXml(piValidLocations(i).InnerText)
                            Next
                        End If

                    End If

                Next
            Catch ex As Exception
                TransResponse.IsError = True
                TransResponse.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' PERFORMS GENERIC HOUSE KEEPING FOR A USPS TRACKING REQUEST
    ''' </summary>
    ''' <param name="TransResponse"></param>
    ''' <remarks></remarks>
    Private Sub CheckForUSPSError(ByVal TransResponse As TrackingContext)
        ' LOOKS FOR A MAJOR USPS ERROR
        If TransResponse.IsError = False AndAlso ( _
            TransResponse.XMLResponse.SelectNodes("./Error").Count) Then
            TransResponse.IsError = True
            If TransResponse.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
                TransResponse.TransactionErrorMessage = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"
            Else
                TransResponse.TransactionErrorMessage = TransResponse.XMLResponse.SelectSingleNode("./Error/Description").InnerText
            End If
        End If
    End Sub

End Class

''' <summary>
''' HANDLES PERFORMING TRACKFIELD REQUESTS (BASICALLY WE CAN SAY THIS CLASS
''' IS FOR THOSE WHO REALLY KNOW THEIR PACKAGES DELIVERY STATUS)
''' </summary>
''' <remarks></remarks>
Friend Class FieldTrackRequestProcessor

    ''' <summary>
    ''' MAX ALLOWABLE TRACKING NUMBERS BY USPS IN ANY GIVEN TRACKCONFIRM REQUEST
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cMaxNumberTracking As Integer = 10

    ''' <summary>
    ''' TEXT UTILIZED AS ROOT TO ALL ERRORS GENERATED BY THIS CLASS
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cUSPS_CLASS_ROOT As String = "USPS TRACKING SERVICE"


    ''' <summary>
    ''' TRACKFIELD TEST REQUEST USPS URL TO POST TO
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cTestEndPoint As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=TrackV2&XML="

    ''' <summary>
    ''' PROD REQUEST USPS URL TO POST TO
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cEndPoint As String = "http://production.shippingapis.com/ShippingAPI.dll?API=TrackV2&XML="

    ''' <summary>
    ''' STRIPS OUT EXCESS CHARACTERS THAT ARE NOT ALLOWED FOR TRACKING NUMBERS BY USPS
    ''' </summary>
    ''' <param name="sData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateTrackingNumber(ByRef sData As String) As Boolean
        If IsNothing(sData) Then
            sData = ""
        End If
        sData = sData.ToUpper.Replace(" ", "")
        TrackingHelpers.SanitizeForXml(sData)

        If sData = "" Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' ENSURES THAT ONLY THE MANDATED NUMBER OF TRACKING NUMBERS ARE PART OF THE
    ''' REQUEST
    ''' </summary>
    ''' <param name="sTrackingNumbers"></param>
    ''' <remarks></remarks>
    Private Sub ValidateArray(ByRef sTrackingNumbers() As String)

        ' ONLY 10 TRACKING NUMBERS ALLOWED AT A TIME BY USPS, AUTOMATICALLY REMOVE ANY EXCESS
        ' NUMBERS IF MORE THEN 10 ARE SUPPLIED
        If sTrackingNumbers.Length > cMaxNumberTracking Then

            ' COPIES OVER THE FIRST 10 TRACKING NUMBERS IF THIS ODD CASE OCCURES
            Dim sBuffer(cMaxNumberTracking - 1) As String
            For i As Integer = 0 To sBuffer.Length - 1
                sBuffer(i) = sTrackingNumbers(i)
            Next
            sTrackingNumbers = sBuffer
        Else

            ' IF NOT MORE THEN 10 STRAIGHT COPY OVER
            sTrackingNumbers = sTrackingNumbers.Clone()
        End If
    End Sub

    ''' <summary>
    ''' VALIDATES THAT THE ARRAY OF SENT TRACKING NUMBERS DONT CONTAIN ANY INVALID OR MALFORMED
    ''' TRACKING NUMBERS
    ''' </summary>
    ''' <param name="sTrackingNumbers"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateTrackingNumbers(ByRef sTrackingNumbers() As String) As Boolean

        ' STORE TOTAL ERRORS FOR HOUSEKEEPING
        Dim iInvalidEntries As Integer = 0

        If IsNothing(sTrackingNumbers) Then
            ReDim sTrackingNumbers(-1)
            Return False
        End If

        ValidateArray(sTrackingNumbers)

        ' VALIDATES EACH TRACKING NUMBER
        For i As Integer = 0 To sTrackingNumbers.Length - 1
            If Not ValidateTrackingNumber(sTrackingNumbers(i)) Then
                iInvalidEntries += 1
            End If
        Next

        ' ALL TRACKING NUMBERS INVALID
        If iInvalidEntries = sTrackingNumbers.Length Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' USED TO GENERATE PROPER REQUEST XML
    ''' </summary>
    ''' <param name="TransResponse"></param>
    ''' <param name="sTrackingNumbers"></param>
    ''' <param name="LicenseData"></param>
    ''' <param name="bTestFlag"></param>
    ''' <remarks></remarks>
    Private Sub GenerateRequestXML(ByVal TransResponse As TrackingContext, ByVal sTrackingNumbers() As String, ByVal LicenseData As LicenseInfo, ByVal bTestFlag As Boolean)

        If bTestFlag = True Then
            ' BUILD OUT REQUEST XML
            TransResponse.RequestBuilder.Append(cTestEndPoint)
        Else
            ' BUILD OUT REQUEST XML
            TransResponse.RequestBuilder.Append(cEndPoint)
        End If
        TransResponse.RequestBuilder.Append("<TrackFieldRequest USERID=""" & LicenseData.USPSUserID & """>" & vbCrLf)
        For i As Integer = 0 To sTrackingNumbers.Length - 1
            If Not sTrackingNumbers(i) = "" Then
                TransResponse.RequestBuilder.Append("<TrackID ID=""" & sTrackingNumbers(i) & """></TrackID>")
            End If
        Next
        TransResponse.RequestBuilder.Append("</TrackFieldRequest>")
    End Sub

    ''' <summary>
    ''' INITIALIZES THE INTERNAL VALUES IN THE RESPONSE CLASS object
    ''' </summary>
    ''' <param name="TransResponse"></param>
    ''' <param name="Response"></param>
    ''' <param name="sTrackingNumbers"></param>
    ''' <remarks></remarks>
    Private Sub BuildErrorResponse(ByVal TransResponse As TrackingContext, ByRef Response As USPSFieldTrackingResponse, ByVal sTrackingNumbers() As String)

        Response = New USPSFieldTrackingResponse
        Response.ErrorText = TransResponse.TransactionErrorMessage

        ' IF EXPLICIT ERROR WAS ENCOUNTERED, CREATE ONE ARRAY ITEM PER TRACKING NUMBER TO HOLD THIS ERROR
        If Not sTrackingNumbers.Length = 0 Then
            ReDim Response.Packages(sTrackingNumbers.Length - 1)

            ' ALTERNATIVELY POPULATE RESPONSE OBJECT TO OUTSOURCE ERROR INFORMATION FOR THE USER
            ' THROUGH THE RESPONSE ARRAY
            For ii As Integer = 0 To sTrackingNumbers.Length - 1
                Response.Packages(ii) = New FieldPackage
                Response.Packages(ii).TrackingNumberText = sTrackingNumbers(ii)
                Response.Packages(ii).ProcessedFlag = False
            Next

        End If
    End Sub


    ''' <summary>
    ''' MAIN FUNCTION UTILIZED TO PERFORM ALL TRACKFIELD REQUESTS TO USPS
    ''' </summary>
    ''' <param name="sTrackingNumbers"></param>
    ''' <param name="LicenseData"></param>
    ''' <param name="bTestRequest"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ProcessFieldTrackRequest(ByVal sTrackingNumbers() As String, ByVal LicenseData As LicenseInfo, ByVal bTestRequest As Boolean, ByVal UnlockInfo As UnlockManager) As USPSFieldTrackingResponse

        ' KEEPS TRACK OF IMPORTANT DATA RETURNED FROM USPS DURING TRANSACTIONS
        Dim TransResponse As New TrackingContext
        Dim Response As USPSFieldTrackingResponse

        UnlockInfo.RefreshUnlockStatus()

        If Not ValidateTrackingNumbers(sTrackingNumbers) Then
            TransResponse.IsError = True
            TransResponse.TransactionErrorMessage = "INVALID TRACKING NUMBER(S) DETECTED"
        ElseIf Not LicenseData.ValidateUserId(TransResponse.TransactionErrorMessage) Then
            TransResponse.IsError = True
        Else
            If Not UnlockInfo.IsDLLUnlocked Then
                TransResponse.IsError = True
                TransResponse.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
            Else

                ' BUILD OUT THE REQUEST XML
                GenerateRequestXML(TransResponse, sTrackingNumbers, LicenseData, bTestRequest)
                TrackingHelpers.SendGetRequest(TransResponse)
                CheckForUSPSError(TransResponse)

                ' PROCESSES THE RESPONSE OBJECT FROM USPS AND RUNS POST RUN ERROR CHECK
                ExtractResponse(TransResponse, Response, sTrackingNumbers)

            End If
        End If

        ' INSTANTIATE GENERIC ERROR OBJECT FOR OUTSOURCING TO USER
        If TransResponse.IsError Then
            BuildErrorResponse(TransResponse, Response, sTrackingNumbers)

        Else
            Response.Successful = True
        End If

        Response.RequestXml = TransResponse.RequestBuilder.ToString()
        Response.ResponseXml = TransResponse.XMLResponse.OuterXml()
        Return Response

    End Function

    ''' <summary>
    ''' EXTRACTS A FIELDPACKAGE OBJECT FROM THE XMLRESPONSE OBJECT ONCE THE API HAS DETERMINED
    ''' THAT WE ARE DEALING WITH A VALUE RESPONSE (IE. NO ERROR EXISTS)
    ''' </summary>
    ''' <param name="TrackDetailNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ExtractFieldDetail(ByRef TrackDetailNode As XmlNode) As USPSFieldTrackingDetail

        ' INITIALIZES THE RETURN VALUE WITH AVAILABLE DATA FROM THE MAIN LOOP
        Dim FieldDetail As New USPSFieldTrackingDetail

        If TrackDetailNode.SelectNodes("./Event").Count Then
            FieldDetail.ActivityText = TrackDetailNode.SelectSingleNode("./Event").InnerText.Trim()
        End If

        ' SETUP ACTUAL EXTRACTION FOR CURRENT NODE
        If TrackDetailNode.SelectNodes("./EventCity").Count Then
            FieldDetail.CityText = TrackingHelpers.UnescapeXml(TrackDetailNode.SelectSingleNode("./EventCity").InnerText)
        End If

        If TrackDetailNode.SelectNodes("./EventCountry").Count Then
            FieldDetail.CountryText = TrackingHelpers.UnescapeXml(TrackDetailNode.SelectSingleNode("./EventCountry").InnerText)
        End If

        If TrackDetailNode.SelectNodes("./EventState").Count Then
            FieldDetail.StateText = TrackingHelpers.UnescapeXml(TrackDetailNode.SelectSingleNode("./EventState").InnerText)
        End If

        If TrackDetailNode.SelectNodes("./EventZIPCode").Count Then
            FieldDetail.ZipText = TrackingHelpers.UnescapeXml(TrackDetailNode.SelectSingleNode("./EventZIPCode").InnerText)
        End If

        If TrackDetailNode.SelectNodes("./EventDate").Count Then
            FieldDetail.DateText = TrackDetailNode.SelectSingleNode("./EventDate").InnerText.Trim()
        End If

        If TrackDetailNode.SelectNodes("./EventTime").Count Then
            FieldDetail.TimeText = TrackDetailNode.SelectSingleNode("./EventTime").InnerText.Trim()
        End If

        Return FieldDetail
    End Function

    Private Sub ExtractResponse(ByVal TransResponse As TrackingContext, ByRef Response As USPSFieldTrackingResponse, ByRef sTrackingNumbers() As String)

        ' KEEPS TRACK OF TOTAL VALID TRACKING NUMBERS PASSED TO USPS
        Dim iNumbers As Integer = 0

        ' BUILD OUT RESPONSE USING TRACK RESULT XML
        If TransResponse.IsError = False Then
            Response = New USPSFieldTrackingResponse
            ReDim Response.Packages(sTrackingNumbers.Length - 1)

            Dim piValidNumbers As XmlNodeList
            Dim piCurrentNumber As XmlNode

            Dim piCurrentDetailNodes As XmlNodeList
            Dim piCurrentSummaryNodes As XmlNodeList
            Dim piWorkingSummaryNode As XmlNode
            Try
                ' GET A LIST OF ALL THE TRACKING NODES WE DID A PASS AT TRACKING
                piValidNumbers = TransResponse.XMLResponse.SelectNodes("//TrackResponse/TrackInfo")

                For iii As Integer = 0 To sTrackingNumbers.Length - 1
                    Response.Packages(iii) = New FieldPackage

                    ' IF WE DIDN'T ATTEMPT TO TRACK THE NUMBER WE SKIP WITHIN THE LOOP AND
                    ' LET THE USER KNOW BY PROPER MESSAGE
                    If sTrackingNumbers(iii) = "" Then
                        Response.Packages(iii).ErrorMessageValue = "INVALID TRACKING NUMBER"
                        Response.Packages(iii).ProcessedFlag = False

                    Else
                        ' IF WE DID ATTEMPT A "SUCCESSFUL" TRACK, THEN WE MUST DETERMINE IF WE GOT THE PROPER RESPONSE OR
                        ' IF WE ENCOUNTERED AN ERROR. IF WE ENCOUNTERED AN ERROR, THEN WE LET THE USER KNOW AND MOVE TO THE
                        ' NEXT TRACKING NUMBER

                        ' PULL INFO NODE FROM LOOPED EXTRACTION
                        piCurrentNumber = piValidNumbers(iNumbers)
                        iNumbers += 1

                        Response.Packages(iii).TrackingNumberText = sTrackingNumbers(iii)
                        If piCurrentNumber.SelectNodes("./Error/Description").Count Then
                            Response.Packages(iii).ErrorMessageValue = TrackingHelpers.UnescapeXml(piCurrentNumber.SelectSingleNode("./Error/Description").InnerText)
                            Response.Packages(iii).ProcessedFlag = False
                        Else

                            If piCurrentNumber.SelectNodes("./GuaranteedDeliveryDate").Count Then
                                Response.PackageData(iii).GuaranteedDeliveryDateValue = piCurrentNumber.SelectSingleNode("./GuaranteedDeliveryDate").InnerText.Trim()
                            End If

                            ' CONTAINS A SELECTION OF VERY HELPFUL BUT SOMEWHAT LIMITED PACKAGE DELIVERY STATUS INFO
                            piCurrentSummaryNodes = piCurrentNumber.SelectNodes("./TrackSummary")
                            If piCurrentSummaryNodes.Count Then
                                piWorkingSummaryNode = piCurrentSummaryNodes(0)
                                If piWorkingSummaryNode.SelectNodes("./Name").Count Then
                                    Response.Packages(iii).SignedForByNameValue = TrackingHelpers.UnescapeXml(piWorkingSummaryNode.SelectSingleNode("./Name").InnerText)
                                End If
                                If piWorkingSummaryNode.SelectNodes("./AuthorizedAgent").Count Then
                                    If piWorkingSummaryNode.SelectSingleNode("./AuthorizedAgent").InnerText.Trim().ToUpper() = "TRUE" Then
                                        Response.Packages(iii).AuthorizedAgentFlag = True
                                    End If
                                End If
                                If piWorkingSummaryNode.SelectNodes("./FirmName").Count Then
                                    Response.Packages(iii).FirmNameValue = TrackingHelpers.UnescapeXml(piWorkingSummaryNode.SelectSingleNode("./FirmName").InnerText)
                                End If
                                Response.Packages(iii).TrackingSummaryDetailsValue = ExtractFieldDetail(piWorkingSummaryNode)
                            End If


                            piCurrentDetailNodes = piCurrentNumber.SelectNodes("./TrackDetail")
                            If piCurrentDetailNodes.Count Then
                                ReDim Response.Packages(iii).TrackingDetailItems(piCurrentDetailNodes.Count - 1)
                            End If

                            ' CREATES AN ARRAY OF TRACKDETAIL OBJECTS EACH DESCRIBING ANOTHER DETAIL OF
                            ' THE PACKAGE OVER THE COURSE OF IT'S REAL WORLD DELIVERY
                            For ii As Integer = 0 To piCurrentDetailNodes.Count - 1
                                Response.Packages(iii).TrackingDetailItems(ii) = ExtractFieldDetail(piCurrentDetailNodes(ii))
                            Next

                        End If

                    End If

                Next

            Catch ex As Exception
                TransResponse.IsError = True
                TransResponse.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM USPS"
            End Try

        End If

    End Sub


    Private Sub CheckForUSPSError(ByVal TransResponse As TrackingContext)

        ' LOOKS FOR A MAJOR USPS ERROR
        If TransResponse.IsError = False AndAlso ( _
        TransResponse.XMLResponse.SelectNodes("./Error").Count) Then
            TransResponse.IsError = True
            If TransResponse.XMLResponse.SelectNodes("./Error/Description").Count = 0 Then
                TransResponse.TransactionErrorMessage = "THERE WAS AN ERROR, BUT NO DESCRIPTION CAN BE FOUND"
            Else
                TransResponse.TransactionErrorMessage = TransResponse.XMLResponse.SelectSingleNode("./Error/Description").InnerText
            End If
        End If
    End Sub


End Class

''' <summary>
''' RECEIVES THE RESPONSE FROM THE TRACKFIELD REQUEST OBJECT. STORES RAW INFORMATION ABOUT THE
''' PACKAGES STATUS, THIS OBJECT DOES NOT FORMAT ANY DELIVERY STATUS INFO. CLIENTS ARE ENCOURAGED
''' TO USE TRACKFIELD ONLY IF THEY HAVE AN EXCEPTIONAL REASON WHY CONFIRMREQUEST METHODS ARE NOT
''' ACCEPTABLE. IN ALL OTHER SCENARIOS CONFIRMREQUEST IS ENCOURAGED (IS MORE OR LESS AS EASY TO USE)
''' AND OFFERS THE SAME PERK'S AS TRACKFIELD OBJECT
''' </summary>
''' <remarks></remarks>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class USPSFieldTrackingResponse


    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE THE STRING VERSION OF THE XML PASSED BACK BY THE USPS
    ''' FOR THE ENTIRE REQUEST
    ''' </summary>
    ''' <remarks></remarks>
    Friend ResponseXml As String = ""

    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE THE TRANSACTION ERROR MESSAGE FOR THIS OBJECT
    ''' </summary>
    ''' <remarks></remarks>
    Friend ErrorText As String = ""

    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE WHETHER OR NOT THIS ENTIRE TRANSACTION WAS SUCCESSFUL
    ''' </summary>
    ''' <remarks></remarks>
    Friend Successful As Boolean = False


    ''' <summary>
    ''' INSTANCE ARRAY MEMBER TO STORE THE PACKAGES RETURNED IN THIS TRANSACTION
    ''' </summary>
    ''' <remarks></remarks>
    Friend Packages As FieldPackage() = New FieldPackage() {}

    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE THE STRING VERSION OF THE XML SENT AS A RESULT OF THIS REQUEST
    ''' FOR THE ENTIRE REQUEST
    ''' </summary>
    ''' <remarks></remarks>
    Friend RequestXml As String = ""


    ''' <summary>
    ''' THE RESPONSE XML RECEIVED FROM USPS FOR THE ENTIRE REQUEST IS NOT REQUIRED FOR NORMAL DEVELOPMENT.
    ''' HOWEVER IT'S MADE AVAILABLE HERE FOR DEBUGGING PURPOSES.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            Return ResponseXml
        End Get
    End Property

    ''' <summary>
    ''' THE REQUEST XML SENT TO USPS FOR THE ENTIRE REQUEST IS NOT REQUIRED FOR NORMAL DEVELOPMENT.
    ''' HOWEVER IT'S MADE AVAILABLE HERE FOR DEBUGGING PURPOSES.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RequestXMLDoc() As String
        Get
            Return RequestXml
        End Get
    End Property

    ''' <summary>
    ''' ARRAY HOLDING XML DATA FOR VARIOUS PACKAGES IN THE TRACKFIELD RESPONSE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PackageData() As FieldPackage()
        Get
            Return Packages
        End Get
    End Property

    ''' <summary>
    ''' DENOTES WHETHER OR NOT THIS REQUEST WAS SUCCESSFUL, IF NOT THEN TRANSACTIONERRORMESSAGE HAS
    ''' VALUABLE INFORMATION FOR YOU ABOUT THE TRANSACTION ERROR.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            Return Successful
        End Get
    End Property

    ''' <summary>
    ''' IF THE TRANSACTIONSUCCESSFUL FLAG IS SET TO FALSE, THEN THERE WAS AN ERROR WITH AT
    ''' LEAST ONE PORTION OF YOUR REQUEST. CATCH THE ERROR MESSAGE HERE.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            Return ErrorText
        End Get
    End Property

End Class

''' <summary>
''' DETAIL CONTAINER USED TO STORE DETAILED DELIVERY INFO CONTAINED IN THE USPS FIELD
''' TRACKING RESPONSE. AN ARRAY OF FIELD PACKAGES IS MANDATED IF THE STATUS IS RETURNED
''' CORRECTLY. AN EXAMPLE OF WHERE A FIELDPACKAGE OBJECT WILL CONTAIN AN ARRAY OF FIELD
''' TRACKER OBJECTS IS DURING AN OUT-FOR-DELIVERY STATUS.
''' </summary>
''' <remarks></remarks>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class USPSFieldTrackingDetail

    ''' <summary>
    ''' RETURN EVENT DATE FROM USPS. GENERALLY IN MM/DD/YYYY FORMAT
    ''' </summary>
    ''' <remarks></remarks>
    Friend DateText As String = ""

    ''' <summary>
    ''' RETURN EVENT TIME FROM USPS. GENERALLY IN HH:MI FORMAT
    ''' </summary>
    ''' <remarks></remarks>
    Friend TimeText As String = ""

    ''' <summary>
    ''' RETURN AGENT THAT IS CURRENTLY IN CONTROL OF DELIVERY OF THE PACKAGE. GENERALLY
    ''' A STRING VALUE.
    ''' </summary>
    ''' <remarks></remarks>
    Friend ActivityText As String = ""

    ''' <summary>
    ''' RETURN COUNTRY THAT DESCRIBES THE LOCATION OF THE PACKAGE
    ''' </summary>
    ''' <remarks></remarks>
    Friend CountryText As String = ""

    ''' <summary>
    ''' RETURN CITY THAT DESCRIBES THE LOCATION OF THE PACKAGE
    ''' </summary>
    ''' <remarks></remarks>
    Friend CityText As String = ""

    ''' <summary>
    ''' RETURN STATE THAT DESCRIBES THE LOCATION OF THE PACKAGE
    ''' </summary>
    ''' <remarks></remarks>
    Friend StateText As String = ""

    ''' <summary>
    ''' RETURN ZIP CODE THAT DESCRIBES THE CURRENT LOCATION OF THE PACKAGE
    ''' </summary>
    ''' <remarks></remarks>
    Friend ZipText As String = ""

    ''' <summary>
    ''' RETURN EVENT DATE FROM USPS. GENERALLY IN MM/DD/YYYY FORMAT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventDate() As String
        Get
            Return DateText
        End Get
    End Property


    ''' <summary>
    ''' RETURN EVENT TIME FROM USPS. GENERALLY IN HH:MI FORMAT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventTime() As String
        Get
            Return TimeText
        End Get
    End Property


    ''' <summary>
    ''' RETURN AGENT THAT IS CURRENTLY IN CONTROL OF DELIVERY OF THE PACKAGE. GENERALLY
    ''' A STRING VALUE.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventActivity() As String
        Get
            Return ActivityText
        End Get
    End Property


    ''' <summary>
    ''' RETURN CITY THAT DESCRIBES THE LOCATION OF THE PACKAGE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventCity() As String
        Get
            Return CityText
        End Get
    End Property

    ''' <summary>
    ''' RETURN STATE THAT DESCRIBES THE LOCATION OF THE PACKAGE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventState() As String
        Get
            Return StateText
        End Get
    End Property

    ''' <summary>
    ''' RETURN ZIP CODE THAT DESCRIBES THE CURRENT LOCATION OF THE PACKAGE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventZipCode() As String
        Get
            Return ZipText
        End Get
    End Property

    ''' <summary>
    ''' RETURN COUNTRY THAT DESCRIBES THE LOCATION OF THE PACKAGE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventCountry() As String
        Get
            Return CountryText
        End Get
    End Property

End Class

''' <summary>
''' MANAGES THE UNLOCK STATE OF THIS COMPONENT
''' </summary>
''' <remarks></remarks>
Friend Class UnlockManager

    ''' <summary>
    ''' NAME OF THE KEY RESOURCE USED TO DECRYPT STORED UNLOCK KEYS
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cPrivateKey As String = "PR.xml"

    ''' <summary>
    ''' NAME OF THE KEY RESOURCE USED TO ENCRYPT UNLOCK KEYS
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cPublicKey As String = "PU.xml"

    ''' <summary>
    ''' BASE64 VALUE APPENDED TO A KEY BEFORE IT IS HASHED
    ''' </summary>
    ''' <remarks></remarks>
    Private HashAddition As String


    ''' <summary>
    ''' IF THIS VALUE IS FALSE THE COMPONENT WAS UNLOCKED WITH A PERMANENT KEY
    ''' </summary>
    ''' <remarks></remarks>
    Private bNagCheck As Boolean = True

    ''' <summary>
    ''' DENOTES WHETHER THE DLL HAS BEEN UNLOCKED OR NOT
    ''' </summary>
    ''' <remarks></remarks>
    Private IsUnlocked As Boolean = False

    ''' <summary>
    ''' HOLDS THE RECORD REGISTRY LOCATION THAT UNLOCK KEY IS STORED UNDER
    ''' </summary>
    ''' <remarks></remarks>
    Private RegistryPath As String

    ''' <summary>
    ''' COUNTS CALLS SO THE REGISTRY KEY IS REREAD ON EVERY FIFTH CALL
    ''' </summary>
    ''' <remarks></remarks>
    Private DelayedProcessingCount As Integer = 0

    ''' <summary>
    ''' SERIALIZES THE PERIODIC REGISTRY CHECK ACROSS THREADS
    ''' </summary>
    ''' <remarks></remarks>
    Private RegistryHandle As New Mutex

    ''' <summary>
    ''' CREATES AN INSTANCE OF THIS OBJECT AND STORES THE HASHADDITION AND REGISTRY PATH
    ''' VALUES PASSED FROM THE OBJECT ABOVE
    ''' </summary>
    ''' <param name="HashAddition"></param>
    ''' <param name="RegistryPath"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal HashAddition As String, ByVal RegistryPath As String)
        Me.RegistryPath = RegistryPath
        Me.HashAddition = HashAddition
    End Sub

    ''' <summary>
    ''' AUTOMATIC EXPIRATION CHECK FOR 30 DAY EXPIRED KEYS
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RefreshUnlockStatus()
        RegistryHandle.WaitOne()

        Try
            If Me.IsUnlocked AndAlso Me.bNagCheck Then
                DelayedProcessingCount += 1
                If DelayedProcessingCount Mod 5 = 0 Then
                    DelayedProcessingCount = 0

                    Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegistryPath, False)
                    If IsNothing(RegKey) Then
                        bNagCheck = True
                        IsUnlocked = False
                    Else
                        Dim UnlockKey As String = RegKey.GetValue("KEY")
                        If UnlockKey = "" Then
                            Me.bNagCheck = True
                            Me.IsUnlocked = False
                        Else
                            If Date.Now > Convert.ToDateTime(DecodeKey(UnlockKey)).AddDays(30) Then
                                Me.IsUnlocked = False
                                Me.bNagCheck = True
                            ElseIf Date.Now < Convert.ToDateTime(DecodeKey(UnlockKey)) Then
                                Me.IsUnlocked = False
                                Me.bNagCheck = True
                            End If
                        End If

                    End If

                End If
            End If
        Catch ex As Exception
            IsUnlocked = False
            bNagCheck = True
        Finally
            RegistryHandle.ReleaseMutex()
        End Try
    End Sub


    ''' <summary>
    ''' READS AN XML FILE FROM THE RESOURCESTREAM
    ''' </summary>
    ''' <param name="EncryptionKey"></param>
    ''' <param name="AssemblyReference"></param>
    ''' <remarks></remarks>
    Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, ByVal AssemblyReference As String)
        Try

            Dim AssemblyName As String = Assembly.GetExecutingAssembly.GetName.Name.ToString
            Dim ResourceStream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(AssemblyName & "." & AssemblyReference)
            Dim XmlStream As New StreamReader(ResourceStream)
            EncryptionKey = XmlStream.ReadToEnd()
            XmlStream.Close()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' RETURNS WHETHER OR NOT THIS COMPONENT IS UNLOCKED
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return IsUnlocked
        End Get
    End Property

    ''' <summary>
    ''' CHECKS THE SUPPLIED KEY AND ANY TRIAL KEY STORED IN THE REGISTRY
    ''' </summary>
    ''' <param name="sKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function VerifyUnlockKey(ByVal sKey As String) As Boolean

        Dim mySHA1 As New SHA1CryptoServiceProvider
        bNagCheck = True
        IsUnlocked = False
        Try
            If IsNothing(sKey) Then
                Return False
            End If
            sKey = sKey.Trim()
            If sKey = "" Then
                Return False
            End If

            ' CODE THAT HELPS SEPERATE THE NAGCHECK VALUE
            Dim sHashBuilder() As String = sKey.Split(New Char() {"_"c})

            If sHashBuilder.Length = 2 Then
                If Convert.ToBase64String(mySHA1.ComputeHash(Encoding.UTF8.GetBytes(sHashBuilder(0) & Encoding.ASCII.GetString(Convert.FromBase64String(Me.HashAddition))))) = sHashBuilder(1) Then
                    bNagCheck = False
                    IsUnlocked = True
                    Exit Try
                End If
            End If

            Dim RegistryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Me.RegistryPath, False)
            If Not IsNothing(RegistryKey) Then
                Dim UnlockKey As String = RegistryKey.GetValue("KEY")
                If Not UnlockKey = "" Then
                    Dim DateCheck As Date = Date.Now()
                    If DateCheck < Convert.ToDateTime(Me.DecodeKey(UnlockKey)).AddDays(30) Then
                        IsUnlocked = True
                        bNagCheck = True
                    End If
                End If
            End If

        Catch ex As Exception
            bNagCheck = True
            IsUnlocked = False
        End Try
        Return IsUnlocked
    End Function

    ''' <summary>
    ''' DECRYPTS AN ENCRYPTED VALUE USING RSA
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DecodeKey(ByVal Data As String) As String

        Dim DataRSA As New RSACryptoServiceProvider
        Dim PrivateKey As String
        Const PrivateConstant As String = "PR.xml"
        InitializeEncryptionKey(PrivateKey, PrivateConstant)
        DataRSA.FromXmlString(PrivateKey)
        Return Encoding.ASCII.GetString(DataRSA.Decrypt(Convert.FromBase64String(Data), False))

    End Function


    ''' <summary>
    ''' ENCODES VALUES USING RSA
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EncodeKey(ByVal Data As String) As String

        Dim DataRSA As New RSACryptoServiceProvider
        Dim PublicKey As String
        InitializeEncryptionKey(PublicKey, cPublicKey)
        DataRSA.FromXmlString(PublicKey)
        Return Convert.ToBase64String(DataRSA.Encrypt(Encoding.ASCII.GetBytes(Data), False))

    End Function

End Class

''' <summary>
''' HOLDS CONNECTION LEVEL INFORMATION AND REQUEST/RESPONSE LEVEL INFORMATION FOR ANY
''' USPS REQUEST. ALLOWS US TO ABSTRACT THESE OPERATIONS OUT OF THE MAIN REQUEST OBJECTS
''' </summary>
''' <remarks></remarks>
Friend Class TrackingContext

    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE THE STRINGBUILDER OBJECT USED TO BUILD THE REQUEST
    ''' STRING DURING ANY TRANSACTION
    ''' </summary>
    ''' <remarks></remarks>
    Private sRequestStringBuilder As New StringBuilder

    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE STATUS INFORMATION REGARDING WHETHER OR NOT THERE WAS
    ''' AN ERROR IN ANY DEVICE OR SUB-SYSTEM OF THE COMPONENT
    ''' </summary>
    ''' <remarks></remarks>
    Private bError As Boolean = False

    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE THE XML RESPONSE OBJECT RECEIVED BY USPS REGARDLESS
    ''' OF THE REQUEST OR RESPONSE BEING MADE
    ''' </summary>
    ''' <remarks></remarks>
    Private xmlDoc As New XmlDocument

    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE THE ERROR MESSAGE FOR THE ENTIRETY OF THE CONNECTION
    ''' ATTEMPT IF ONE OR MORE ERRORS ARE DETECTED
    ''' </summary>
    ''' <remarks></remarks>
    Private sError As String = ""

    ''' <summary>
    ''' INSTANCE MEMBER USED TO STORE THE ERROR CODE IN THE ADDITION TO THE ERROR MESSAGE DETAILING
    ''' AN ERROR THAT HAS OCCURED DURING ANY TRANSACTION
    ''' </summary>
    ''' <remarks></remarks>
    Private sServerErrorCode As String = ""

    ''' <summary>
    ''' USED TO STORE THE STRING BUILDER OBJECT FOR PERFORMING TRANSACTIONS
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RequestBuilder() As StringBuilder
        Get
            Return sRequestStringBuilder
        End Get
        Set(ByVal Value As StringBuilder)
            sRequestStringBuilder = Value
        End Set
    End Property

    ''' <summary>
    ''' USED TO STORE THE STATUS OF ATRANSACTION IF IT'S FAILED AT ANY LEVEL
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsError() As Boolean
        Get
            Return bError
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                bError = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' USED TO STORE THE ACTUAL XML RESPONSE/REQUEST FOR ALL TRANSACTIONS
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XMLResponse() As XmlDocument
        Get
            Return xmlDoc
        End Get
        Set(ByVal Value As XmlDocument)
            If Not IsNothing(Value) Then
                xmlDoc = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' USED TO STORE GENERIC ERROR MESSAGES THAT IS USUALLY DISPLAYED TO CLIENT CODE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TransactionErrorMessage() As String
        Get
            Return sError
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                sError = Value.Trim().ToUpper()
            End If
        End Set
    End Property


    ''' <summary>
    ''' USED TO STORE THE NUMERIC VALUE PROVIDED BY USPS THROUGH THE XMLRESPONSE OBJECT FOR
    ''' MALFORMED REQUEST
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TransactionErrorCode() As String
        Get
            Return sServerErrorCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                sServerErrorCode = Value.Trim()
            End If
        End Set
    End Property

End Class
