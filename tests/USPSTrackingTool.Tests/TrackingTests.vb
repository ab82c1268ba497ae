''' <summary>
''' THE TRACKING JOBS, RUN THROUGH THE STAND-IN WEB TOOLS SERVER WITH THE LIBRARY'S OWN PROXY SETTINGS
''' </summary>
Public Class TrackingTests
    Implements IClassFixture(Of WebToolsFixture)

    ''' <summary>
    ''' RequestXMLDoc starts with one of these prefixes: the production page for ordinary calls, the
    ''' test page for predefined ones. The server's Listen answers either page name.
    ''' </summary>
    Private Const cLiveUrl As String = "http://production.shippingapis.com/ShippingAPI.dll?API=TrackV2&XML="
    Private Const cTestUrl As String = "http://testing.shippingapis.com/ShippingAPITest.dll?API=TrackV2&XML="

    ''' <summary>
    ''' One server on a free loopback port serves every test in this class through IClassFixture.
    ''' </summary>
    Private moFixture As WebToolsFixture

    Public Sub New(ByVal oFixture As WebToolsFixture)
        moFixture = oFixture
    End Sub

    ''' <summary>
    ''' A SERVICE POINTED AT THE STAND-IN, WITH THE TESTS' OWN UNLOCKED UNLOCKMANAGER IN PLACE
    ''' </summary>
    Private Function NewService(ByVal sUserID As String) As USPSTrackingService
        Dim oService As New USPSTrackingService()
        oService.USPSUserID = sUserID
        oService.ProxyEnabled = True
        ' All requests go to the local WebToolsServer as a proxy. Its prefix accepts any host, so
        ' production and test host names both reach it.
        oService.ProxyAddress = "127.0.0.1"
        oService.ProxyPort = moFixture.Port
        Dim oUnlock As UnlockManager = NewUnlockManager()
        Assert.True(oUnlock.VerifyUnlockKey(ComputeKey("TESTS")))
        ' Reflection swaps the private moDLLUnlock for an unlocked manager, so no real key is
        ' needed. This breaks if that field is renamed.
        GetType(USPSTrackingService).GetField("moDLLUnlock", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(oService, oUnlock)
        Return oService
    End Function

    <Fact>
    Public Sub TrackRequestReadsEachPackage()
        ' The inputs are a known number, an unknown one, a blank, and a lower-case number with
        ' spaces.
        Dim oResponse As USPSTrackingResponse = NewService("TESTUSER01").TrackRequest(New String() {"EJ958083578US", "XX000000000US", "", " ej9580 88694 us"})
        Assert.True(oResponse.TransactionSuccessful)
        Dim oPackages As Package() = oResponse.PackageData
        ' Each input yields a package, the blank one included, in input order.
        Assert.Equal(4, oPackages.Length)

        Assert.True(oPackages(0).PackageProcessedSuccessfully)
        Assert.Equal("EJ958083578US", oPackages(0).TrackingNumber)
        ' The summary is the newest event, rendered by WriteShipment as text, time, date and the
        ' non-empty place parts.
        Assert.Equal("DELIVERED at 10:14 am on June 2, 2026 in DES MOINES IA 50309.", oPackages(0).TrackingSummary)
        Assert.Equal(New String() {"OUT FOR DELIVERY at 7:02 am on June 2, 2026 in DES MOINES IA 50309.", "ACCEPTANCE at 4:40 pm on June 1, 2026 in OMAHA NE 68108."}, oPackages(0).TrackingDetails)

        Assert.False(oPackages(1).PackageProcessedSuccessfully)
        ' Per-package server errors keep their case, unlike transaction errors, which come back
        ' upper-cased.
        Assert.Equal("No record of item XX000000000US was found.", oPackages(1).PackageErrorMessage)
        Assert.False(oPackages(2).PackageProcessedSuccessfully)
        ' A blank number gets the library's own message and is apparently never sent.
        Assert.Equal("INVALID TRACKING NUMBER", oPackages(2).PackageErrorMessage)

        ' The number was upper-cased and its spaces removed before lookup.
        Assert.Equal("EJ958088694US", oPackages(3).TrackingNumber)
        Assert.Equal("NOTICE LEFT at 11:07 am on May 30, 2026 in WILMINGTON DE 19801.", oPackages(3).TrackingSummary)

        Assert.StartsWith(cLiveUrl & "<TrackRequest USERID=""TESTUSER01"">", oResponse.RequestXMLDoc)
        Assert.Contains("<TrackID ID=""EJ958088694US""></TrackID>", oResponse.RequestXMLDoc)
        Assert.Contains("<TrackInfo ID=""XX000000000US"">", oResponse.ResponseXMLDoc)
    End Sub

    <Fact>
    Public Sub TrackFieldRequestReadsFieldDetails()
        Dim oResponse As USPSFieldTrackingResponse = NewService("TESTUSER01").TrackFieldRequest(New String() {"EJ958083578US", "EJ958088694US"})
        Assert.True(oResponse.TransactionSuccessful)
        Dim oDelivered As FieldPackage = oResponse.PackageData(0)
        Assert.Equal("June 3, 2026", oDelivered.GuaranteedDeliveryDate)
        Assert.Equal("J SMITH", oDelivered.SignedForByName)
        Assert.False(oDelivered.AuthorizedAgent)
        Dim oSummary As USPSFieldTrackingDetail = oDelivered.TrackingSummaryDetails
        ' EventActivity comes from the Event element. A missing Country attribute reads as an
        ' empty string.
        Assert.Equal({"DELIVERED", "June 2, 2026", "10:14 am", "DES MOINES", "IA", "50309", ""}, {oSummary.EventActivity, oSummary.EventDate, oSummary.EventTime, oSummary.EventCity, oSummary.EventState, oSummary.EventZipCode, oSummary.EventCountry})
        Assert.Equal(2, oDelivered.TrackingDetails.Length)
        Assert.Equal("ACCEPTANCE", oDelivered.TrackingDetails(1).EventActivity)
        Assert.Equal("OMAHA", oDelivered.TrackingDetails(1).EventCity)

        Dim oNotice As FieldPackage = oResponse.PackageData(1)
        ' The ampersand survives the XML escaping and parsing on both sides.
        Assert.Equal("ACME & CO", oNotice.FirmName)
        Assert.Equal("R JONES", oNotice.SignedForByName)
        Assert.True(oNotice.AuthorizedAgent)
        ' No GuaranteedDeliveryDate element was sent for this shipment, so the property is empty
        ' rather than Nothing.
        Assert.Equal("", oNotice.GuaranteedDeliveryDate)
        Assert.Equal("ARRIVAL AT UNIT", oNotice.TrackingDetails(0).EventActivity)
    End Sub

    <Fact>
    Public Sub PreDefinedTestRequestsGoToTheTestServer()
        Dim oService As USPSTrackingService = NewService("TESTUSER01")
        ' ProxyConfig is shared, so ProxyDomain is set only for these four calls and cleared
        ' before the test ends.
        oService.ProxyDomain = "TESTDOMAIN"
        Dim oConfirm1 As USPSTrackingResponse = oService.PreDefinedTestRequestTrackConfirm1()
        Dim oConfirm2 As USPSTrackingResponse = oService.PreDefinedTestRequestTrackConfirm2()
        Dim oField1 As USPSFieldTrackingResponse = oService.PreDefinedTestRequestTrackField1()
        Dim oField2 As USPSFieldTrackingResponse = oService.PreDefinedTestRequestTrackField2()
        oService.ProxyDomain = ""

        For Each sRequest As String In {oConfirm1.RequestXMLDoc, oConfirm2.RequestXMLDoc, oField1.RequestXMLDoc, oField2.RequestXMLDoc}
            Assert.StartsWith(cTestUrl, sRequest)
        Next
        Assert.Equal("DELIVERED at 10:14 am on June 2, 2026 in DES MOINES IA 50309.", oConfirm1.PackageData(0).TrackingSummary)
        Assert.Equal("NOTICE LEFT at 11:07 am on May 30, 2026 in WILMINGTON DE 19801.", oConfirm2.PackageData(0).TrackingSummary)
        Assert.Equal("DELIVERED", oField1.PackageData(0).TrackingSummaryDetails.EventActivity)
        Assert.Equal("ACME & CO", oField2.PackageData(0).FirmName)
    End Sub

    <Fact>
    Public Sub ServerAndConnectionErrorsAndTheTenNumberLimit()
        Dim oStranger As USPSTrackingService = NewService("NOBODY")
        ' An unregistered user gets the server's root Error, reported upper-cased as the
        ' transaction message.
        Assert.Equal("AUTHORIZATION FAILURE. THE USER ID IS NOT REGISTERED.", oStranger.TrackRequest("EJ958083578US").TransactionErrorMessage)
        Assert.Equal("AUTHORIZATION FAILURE. THE USER ID IS NOT REGISTERED.", oStranger.TrackFieldRequest("EJ958083578US").TransactionErrorMessage)

        Dim oService As USPSTrackingService = NewService("TESTUSER01")
        ' Twelve numbers are sent, and only the first ten come back as packages.
        Dim saMany As String() = Enumerable.Repeat("EJ958083578US", 12).ToArray()
        Assert.Equal(10, oService.TrackRequest(saMany).PackageData.Length)
        Assert.Equal(10, oService.TrackFieldRequest(saMany).PackageData.Length)

        ' FreePort returns a port that was just released, so the connection fails.
        oService.ProxyPort = FreePort()
        Dim oResponse As USPSTrackingResponse = oService.TrackRequest("EJ958083578US")
        Assert.False(oResponse.TransactionSuccessful)
        Assert.Equal("ERROR COMMUNICATING WITH USPS", oResponse.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub PostsSendTextWithNonAsciiCharacters()
        ' THE POSTS GO STRAIGHT TO THE STAND-IN, NOT THROUGH A PROXY AN EARLIER TEST LEFT SET
        TrackingHelpers.ProxyConfig.ProxyEnabled = False
        ' Each post helper must encode the non-ASCII É and get a parseable answer back.
        For Each sCarrier As String In {"UPS", "DHL"}
            Dim oTransaction As New TrackingContext()
            oTransaction.RequestBuilder.Append("API=TrackV2&XML=<TrackRequest USERID=""TESTUSER01""><TrackID ID=""É1""></TrackID></TrackRequest>")
            Dim sUrl As String = "http://127.0.0.1:" & moFixture.Port & "/ShippingAPI.dll"
            If sCarrier = "UPS" Then TrackingHelpers.PostToUps(oTransaction, sUrl) Else TrackingHelpers.PostToDhl(oTransaction, sUrl)
            Assert.False(oTransaction.IsError, sCarrier & ": " & oTransaction.TransactionErrorMessage)
            ' The server reads API and XML only from the query string. A posted body therefore
            ' gets the root Error answer, which is expected here, since only transport and parsing
            ' are checked.
            Assert.Equal("Error", oTransaction.XMLResponse.DocumentElement.Name)
        Next
    End Sub

End Class
