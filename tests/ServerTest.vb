' Test helper: a fresh MSDEServer stand-in on a free loopback port for each test, and MSDEManagers that
' begin behind the licence check by the test's own call.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class ServerTest
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Protected ReadOnly Server As MSDEServer.Server

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Server = New MSDEServer.Server(0, Folder, "sapw", "TESTDOM\tester")
    End Sub

    Protected ReadOnly Property DataSource As String
        Get
            Return "127.0.0.1," & Server.Port
        End Get
    End Property

    ''' <summary>
    ''' MSDEManager's message boxes are modal: a timer on the calling test's thread closes each one.
    ''' </summary>
    Protected Shared Sub CloseMessageBoxes()
        Dim tmrClose As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tmrClose.Tick, Sub()
                                      For Each frmOpen As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                                          If frmOpen.Text = "MSDE Manager" Then
                                              frmOpen.Close()
                                              Exit For
                                          End If
                                      Next
                                  End Sub
        tmrClose.Start()
    End Sub

    ''' <summary>
    ''' The test's own way past the licence check: an evaluation licence that ends in 30 days.
    ''' </summary>
    Protected Shared Function Licensed() As MSDEManager
        CloseMessageBoxes()
        Dim mgrNew As New MSDEManager
        Dim flgFields As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(MSDEManager).GetField("mboolLicensed", flgFields).SetValue(mgrNew, True)
        GetType(MSDEManager).GetField("mdatExpiryDate", flgFields).SetValue(mgrNew, Today.AddDays(30))
        Return mgrNew
    End Function

    ''' <summary>
    ''' Catches what Action raises as a Visual Basic caller does, so that Err is cleared afterwards as it
    ''' is in such a program.
    ''' </summary>
    Protected Shared Sub AssertRaised(ByVal Action As Action)
        Try
            Action()
        Catch ex As Exception
            Return
        End Try
        Assert.Fail("Nothing was raised")
    End Sub

    Protected Function ConnectedAsSa() As MSDEManager
        Dim mgrSa As MSDEManager = Licensed()
        mgrSa.ConnectSQL(DataSource, "sa", "sapw")
        Return mgrSa
    End Function
End Class
