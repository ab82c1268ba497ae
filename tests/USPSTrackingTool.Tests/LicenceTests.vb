''' <summary>
''' THE LICENCE CHECK, THE CHECKS MADE BEFORE IT AND THE SERVICE SETTINGS
''' </summary>
Public Class LicenceTests

    ''' <summary>
    ''' A locked service must refuse bad keys, yet it still returns one failed package per number.
    ''' Here two numbers give two failed packages.
    ''' </summary>
    <Fact>
    Public Sub LockedServiceRefusesKeysAndTracking()
        Dim oService As New USPSTrackingService()
        oService.USPSUserID = "TESTUSER01"
        ' Nothing, an empty key and a key without a valid hash part are all rejected, and the
        ' service stays locked.
        Assert.False(oService.UnlockComponent(Nothing))
        Assert.False(oService.UnlockComponent(""))
        Assert.False(oService.UnlockComponent("ABC_xyz"))
        Assert.False(oService.IsUnlocked)

        Dim oTrack As USPSTrackingResponse = oService.TrackRequest(New String() {"EJ958083578US", "EJ958088694US"})
        Assert.False(oTrack.TransactionSuccessful)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", oTrack.TransactionErrorMessage)
        Assert.Equal(2, oTrack.PackageData.Length)
        Assert.All(oTrack.PackageData, Sub(oPackage) Assert.False(oPackage.PackageProcessedSuccessfully))

        Dim oField As USPSFieldTrackingResponse = oService.TrackFieldRequest(New String() {"EJ958083578US", "EJ958088694US"})
        Assert.False(oField.TransactionSuccessful)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", oField.TransactionErrorMessage)
        Assert.Equal(2, oField.PackageData.Length)
        Assert.All(oField.PackageData, Sub(oPackage) Assert.False(oPackage.PackageProcessedSuccessfully))
    End Sub

    <Fact>
    Public Sub UnlockManagerChecksKeyAgainstHashAddition()
        ' The manager uses the tests' own hash addition, so ComputeKey yields a key it accepts for
        ' the name TESTS.
        Dim oUnlock As UnlockManager = NewUnlockManager()
        Assert.True(oUnlock.VerifyUnlockKey(ComputeKey("TESTS")))
        Assert.True(oUnlock.IsDLLUnlocked)
        ' The name is right but the hash part does not match. This fails and also clears
        ' IsDLLUnlocked, so a bad key re-locks a manager that was unlocked.
        Assert.False(oUnlock.VerifyUnlockKey("TESTS_" & Convert.ToBase64String(New Byte(19) {})))
        Assert.False(oUnlock.IsDLLUnlocked)
        Assert.False(oUnlock.VerifyUnlockKey(""))
    End Sub

    <Fact>
    Public Sub UserIdAndTrackingNumbersAreCheckedBeforeTheLicence()
        Dim oService As New USPSTrackingService()
        ' The service is both locked and without a user ID, yet the user-ID message wins, so the
        ' user ID is checked first.
        Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", oService.TrackRequest("EJ958083578US").TransactionErrorMessage)
        Assert.Equal("INVALID USPS USER ID IN LICENSE OBJECT", oService.TrackFieldRequest("EJ958083578US").TransactionErrorMessage)

        oService.USPSUserID = "TESTUSER01"
        ' Blank, whitespace-only and Nothing entries are all unusable. When no entry is usable,
        ' the whole transaction fails rather than individual packages.
        Dim saEmpty As String() = {"", "  ", Nothing}
        Assert.Equal("INVALID TRACKING NUMBER(S) DETECTED", oService.TrackRequest(saEmpty).TransactionErrorMessage)
        Assert.Equal("INVALID TRACKING NUMBER(S) DETECTED", oService.TrackFieldRequest(saEmpty).TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub ConnectionTimeoutKeepsItsRangeAndVersionIsMajorMinor()
        Dim oService As New USPSTrackingService()
        ' Accepted timeouts run from 5 to 100. Out-of-range values such as 4 and 101 are ignored,
        ' and the previous 100 stays.
        oService.ConnectionTimeout = 5
        Assert.Equal(5, oService.ConnectionTimeout)
        oService.ConnectionTimeout = 100
        oService.ConnectionTimeout = 4
        Assert.Equal(100, oService.ConnectionTimeout)
        oService.ConnectionTimeout = 101
        Assert.Equal(100, oService.ConnectionTimeout)
        ' The timeout is shared by all requests, per TestSupport, so this final 60 carries into
        ' later tests.
        oService.ConnectionTimeout = 60

        Dim oVersion As Version = GetType(USPSTrackingService).Assembly.GetName().Version
        Assert.Equal(oVersion.Major & "." & oVersion.Minor, oService.Version)
    End Sub

End Class
