''' <summary>
''' Checks the per-staff choice of search columns: UDDForDynamic offers those of a type not yet
''' chosen, while AddUDDForDynamic, SelUDDForDynamic and DelUDDForDynamic keep the chosen ones in
''' MemberSearchColumn with an Ordering. It also checks option lists, the export field lists and
''' coupon lookups. The setup test deletes what it adds, so the shared database ends as seeded.
''' </summary>
<Collection("Database")>
Public Class SetUpAndCouponTests

    Private ReadOnly Db As DatabaseFixture
    Private ReadOnly CRM As New CRMModule

    Public Sub New(ByVal Fixture As DatabaseFixture)
        Db = Fixture
    End Sub

    <Fact>
    Public Sub SearchColumnsAreChosenOnceAndRenumbered()
        ' Staff 2 starts with nothing chosen, so every column of each type is offered.
        Assert.Equal("Colour,Hobby", Names(CRM.UDDForDynamic(2, 1, Db.Connection), "UDDName"))
        Assert.Equal("Points,Visits", Names(CRM.UDDForDynamic(2, 2, Db.Connection), "UDDName"))
        Assert.Equal("Joined Club", Names(CRM.UDDForDynamic(2, 3, Db.Connection), "UDDName"))
        CRM.AddUDDForDynamic(2, 1, 1, Db.Connection)
        CRM.AddUDDForDynamic(2, 1, 6, Db.Connection)
        ' Adding 1 again makes no second row: the chosen list stays Hobby (1), Colour (6).
        CRM.AddUDDForDynamic(2, 1, 1, Db.Connection)
        Assert.Equal("Hobby,Colour", Names(CRM.SelUDDForDynamic(2, 1, Db.Connection), "UDDName"))
        Assert.Equal("", Names(CRM.UDDForDynamic(2, 1, Db.Connection), "UDDName"))
        Assert.Equal("1,2", Orderings())
        ' Deleting Hobby moves Colour's Ordering from 2 to 1.
        CRM.DelUDDForDynamic(2, 1, 1, Db.Connection)
        Assert.Equal("Colour", Names(CRM.SelUDDForDynamic(2, 1, Db.Connection), "UDDName"))
        Assert.Equal("1", Orderings())
        ' Removing Colour leaves staff 2 as seeded for the other tests.
        CRM.DelUDDForDynamic(2, 1, 6, Db.Connection)
    End Sub

    Private Function Orderings() As String
        Dim rs As New DataTable
        ' Ordering is read straight from the table through the fixture.
        rs.Load(Db.Command("SELECT Ordering FROM MemberSearchColumn WHERE StaffID=@p0 ORDER BY Ordering", 2).ExecuteReader())
        Return Names(rs, "Ordering")
    End Function

    <Fact>
    Public Sub ListsOptionsAndTheFieldsTheExportUses()
        Assert.Equal("Chess,Golf", Names(CRM.UDDOption(1, Db.Connection), "OptionName"))
        ' Type 0 lists every export field by name, while type 1 lists only Joined Club.
        Assert.Equal("Joined Club,Nickname,Points,Visits", Names(CRM.UDDForDynamicAll(0, Db.Connection), "UDDName"))
        Assert.Equal("Joined Club", Names(CRM.UDDForDynamicAll(1, Db.Connection), "UDDName"))
    End Sub

    <Fact>
    Public Sub CouponLookUps()
        ' -1 lists every coupon type, and 10 lists only its own.
        Assert.Equal("Birthday Coupon,Welcome Coupon", Names(CRM.GetCouponInfo(-1, Db.Connection), "VoucherTypeName"))
        Assert.Equal("Birthday Coupon", Names(CRM.GetCouponInfo(10, Db.Connection), "VoucherTypeName"))
        ' Used coupon numbers come back as a comma list, and "" is returned for a type with none
        ' and for 0.
        Assert.Equal("100,102", CRM.GetUsedCoupon(10, Db.Connection))
        Assert.Equal("", CRM.GetUsedCoupon(14, Db.Connection))
        Assert.Equal("", CRM.GetUsedCoupon(0, Db.Connection))
        Assert.Equal(1, CRM.GetCouponRange(10, Db.Connection).Rows.Count)
    End Sub

End Class
