Public Class LicenceTests
    Inherits ServerTest

    <Fact>
    Public Sub DemoPasswordNoLongerLicensesAndConnectingIsRefused()
        CloseMessageBoxes()
        Dim mgrNew As New MSDEManager
        Assert.Equal("Copyright 2004 Sample Author - Sample Software - Build 040203", mgrNew.About)
        mgrNew.LicenseePassword = "demo"
        Assert.Equal("Expired License or License Password not yet set", mgrNew.LicenseeName)
        Try
            mgrNew.ConnectSQL(DataSource, "sa", "sapw")
            Assert.Fail("ConnectSQL was not refused")
        Catch ex As Exception When Not TypeOf ex Is Xunit.Sdk.XunitException
            Assert.Equal(vbObjectError + 513, Err.Number)
            Assert.Equal("Licensee Password not yet set.", Err.Description)
        End Try
        Assert.False(mgrNew.IsConnected)
    End Sub

    <Fact>
    Public Sub AnyOtherPasswordClearsALicence()
        Dim mgrLicensed As MSDEManager = Licensed()
        Assert.StartsWith("Evaluation only to ", mgrLicensed.LicenseeName)
        mgrLicensed.LicenseePassword = "other"
        Assert.Equal("Expired License or License Password not yet set", mgrLicensed.LicenseeName)
    End Sub
End Class
