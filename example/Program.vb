' EXAMPLE OF A PROGRAM THAT CALLS THE USPSTRACKINGTOOL LIBRARY THROUGH USPSTRACKINGSERVICE

Module Program

    ''' <summary>
    ''' Expects the USPS user ID, the unlock key, the proxy as host:port, and then one or more
    ''' tracking numbers. Fewer than four arguments prints usage and returns 1; otherwise it returns
    ''' 0 after both lookups.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("USAGE: USPSTrackingExample USERID KEY PROXYHOST:PORT TRACKINGNUMBER [TRACKINGNUMBER ...]")
            Return 1
        End If

        Dim oService As New USPSTrackingService()
        ' The part before the colon is the proxy host, and CInt parses the part after it as the
        ' port.
        Dim saProxy As String() = args(2).Split(":"c)
        oService.USPSUserID = args(0)
        oService.ProxyEnabled = True
        oService.ProxyAddress = saProxy(0)
        oService.ProxyPort = CInt(saProxy(1))
        ' The unlock result is not checked here. A locked service still answers, but every
        ' transaction fails with its not-unlocked message.
        oService.UnlockComponent(args(1))
        Console.WriteLine("UNLOCKED: " & oService.IsUnlocked & "  VERSION: " & oService.Version)
        ' Every argument from the fourth on is a tracking number, and the same array feeds both
        ' requests.
        Dim saNumbers As String() = args.Skip(3).ToArray()

        Dim oTrack As USPSTrackingResponse = oService.TrackRequest(saNumbers)
        Console.WriteLine("TRACKREQUEST: " & If(oTrack.TransactionSuccessful, "SUCCESSFUL", oTrack.TransactionErrorMessage))
        For Each oPackage As Package In oTrack.PackageData
            ' Each package prints its summary when processed, or its own error message otherwise.
            Console.WriteLine(oPackage.TrackingNumber & ": " & If(oPackage.PackageProcessedSuccessfully, oPackage.TrackingSummary, oPackage.PackageErrorMessage))
            For Each sDetail As String In oPackage.TrackingDetails
                Console.WriteLine("    " & sDetail)
            Next
        Next

        Dim oField As USPSFieldTrackingResponse = oService.TrackFieldRequest(saNumbers)
        Console.WriteLine("TRACKFIELDREQUEST: " & If(oField.TransactionSuccessful, "SUCCESSFUL", oField.TransactionErrorMessage))
        For Each oPackage As FieldPackage In oField.PackageData
            ' In the field response the summary is a structured event, so it goes through
            ' DescribeEvent like the details.
            Console.WriteLine(oPackage.TrackingNumber & ": " & If(oPackage.PackageProcessedSuccessfully, DescribeEvent(oPackage.TrackingSummaryDetails), oPackage.PackageErrorMessage))
            For Each oDetail As USPSFieldTrackingDetail In oPackage.TrackingDetails
                Console.WriteLine("    " & DescribeEvent(oDetail))
            Next
        Next
        Return 0
    End Function

    Private Function DescribeEvent(ByVal oDetail As USPSFieldTrackingDetail) As String
        ' Joins the seven fields in this order with single spaces. Trim drops the spaces left by
        ' empty outer fields, such as an empty country, but an empty inner field still leaves a
        ' double space.
        Return String.Join(" ", oDetail.EventDate, oDetail.EventTime, oDetail.EventActivity, oDetail.EventCity, oDetail.EventState, oDetail.EventZipCode, oDetail.EventCountry).Trim()
    End Function

End Module
