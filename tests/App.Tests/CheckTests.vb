Imports EarthSoft.EDP

Public Class CheckTests
    <Fact>
    Public Sub OrganizationAllowsOneDataRow()
        Dim d = New TestDelivery().
            Add("Organization", "Organization_ID=ORG1", "OrganizationIdentifier=Q").
            Add("Organization", "Organization_ID=ORG2", "OrganizationIdentifier=R").Open()
        Assert.Empty(TestDelivery.Codes(d, "Organization", 0))
        Assert.Equal({19}, TestDelivery.Codes(d, "Organization", 1))
        Assert.Equal("Maximum number of rows is 1.", d.Handler.ErrorMessage(EddErrors.ExpectedComment))
    End Sub
End Class
