''' <summary>
''' Checks that each cached report's CreateReport yields the matching report type, and that the
''' typed section and parameter properties on that object resolve to items carrying the expected
''' names. The CType casts throw InvalidCastException when CreateReport gives another type, which
''' fails the test before any assertion runs.
''' </summary>
Public Class ReportTests

    <Fact>
    Public Sub CachedReportsGiveTheirLayoutsSectionsAndParametersByPosition()
        Dim pv As PayVoucher = CType(New CachedPayVoucher().CreateReport(), PayVoucher)
        Assert.Equal("GroupHeaderSection3", pv.GroupHeaderSection3.Name)
        Assert.Equal("GroupHeaderSection2", pv.GroupHeaderSection2.Name)
        Assert.Equal("Section5", pv.Section5.Name)
        ' Parameter properties carry a Parameter_ prefix, but the assertion expects the bare
        ' parameter name.
        Assert.Equal("LoginID", pv.Parameter_LoginID.Name)

        Dim ralrarex As PayVoucherRALRAREX = CType(New CachedPayVoucherRALRAREX().CreateReport(), PayVoucherRALRAREX)
        Assert.Equal("GroupHeaderSection3", ralrarex.GroupHeaderSection3.Name)
        Assert.Equal("GroupFooterSection1", ralrarex.GroupFooterSection1.Name)
        Assert.Equal("PVID", ralrarex.Parameter_PVID.Name)

        Dim accounts As StaffAccounts = CType(New CachedStaffAccounts().CreateReport(), StaffAccounts)
        Assert.Equal("Section5", accounts.Section5.Name)
        Assert.Equal("GroupID", accounts.Parameter_GroupID.Name)

        Dim leave As StaffLeaveTransaction = CType(New CachedStaffLeaveTransaction().CreateReport(), StaffLeaveTransaction)
        Assert.Equal("Section5", leave.Section5.Name)
        Assert.Equal("Year", leave.Parameter_Year.Name)
    End Sub
End Class
