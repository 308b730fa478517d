Imports Microsoft.Win32

Public Class GetPassTests
    <Fact>
    Public Sub PasswordEnteredInTheDialogIsStoredEncodedUnderMaster()
        Dim rw As New RegistryWorker("TormeLio\RenriRel")
        Using dlg As New GetPass
            ' Show runs first, so whatever the dialog sets up when it is shown is in place before
            ' the text is typed and the button clicked.
            dlg.Show()
            dlg.Controls.Find("TextBox1", True)(0).Text = "geheim"
            CType(dlg.Controls.Find("Button1", True)(0), Button).PerformClick()
        End Using
        Dim stored = CStr(Registry.CurrentUser.OpenSubKey("Software\TormeLio\RenriRel").GetValue("master"))
        Dim enc As New Encryption
        Assert.Equal("0d2cf9c88b12993acc5ff8bc4981f156fbb81fab841579aa", rw.ReadC("master", "")) ' the value .NET stores
        ' The value ReadC returns has to go through decodeString twice to give back the typed
        ' password.
        Assert.Equal("geheim", enc.decodeString(enc.decodeString(rw.ReadC("master", ""))))
        ' ReadC hands back something other than the raw string stored under master.
        Assert.NotEqual(rw.ReadC("master", ""), stored)
    End Sub

    <Fact>
    Public Sub WhatSaveCStoresReadCGivesBack()
        Dim rw As New RegistryWorker("TormeLio\RenriRel")
        rw.SaveC("lf", 41)
        ' ReadC's value plus 1 is saved again, so 41 becomes 42.
        rw.SaveC("lf", rw.ReadC("lf", 0) + 1)
        Assert.Equal(42, CInt(rw.ReadC("lf", "0")))
        ' GetUserCount reads the same lf value.
        Assert.Equal(42, rw.GetUserCount())
    End Sub
End Class
