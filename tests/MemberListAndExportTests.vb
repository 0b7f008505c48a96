''' <summary>
''' Checks the member-list rows that GenMemberData builds from a SearchMember result, and the SMS
''' export DataSet from SMSXMLData, against the seeded members Anna, Bob and Carl. The Export helper
''' builds the page controls once, so each case varies only the send-date mode, date column,
''' direction, days and coupon settings. The expected values lean on dates relative to today, such
''' as an expiry ten days ahead and coupons valid thirty days, so the seed must set them that way.
''' </summary>
<Collection("Database")>
Public Class MemberListAndExportTests

    Private ReadOnly Db As DatabaseFixture
    Private ReadOnly CRM As New CRMModule

    Public Sub New(ByVal Fixture As DatabaseFixture)
        Db = Fixture
    End Sub

    <Fact>
    Public Sub MemberListShowsEachMemberAndCountsMailsAndMobiles()
        Dim MemberIDList As String = ""
        Dim MEmailList As String = ""
        Dim ValidEmail As Integer = 0
        Dim MobileList As String = ""
        Dim MobileCount As String = "0"
        ' Group "-1" takes in every group, as the group search test shows with all three members.
        Dim Found As DataTable = CRM.SearchMember(MemberIDList, Chosen("-1"), "", "", "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", {""}, {""}, {""}, 1, Chosen(), "", 0, False, 0, Db.Connection)
        Dim List As DataTable = CRM.GenMemberData(MEmailList, ValidEmail, MobileList, MobileCount, Found, Db.Connection)
        Dim Anna As DataRow = List.Rows(0), Bob As DataRow = List.Rows(1), Carl As DataRow = List.Rows(2)

        Assert.Equal("1,2,3", Names(List, "#"))
        Assert.Equal("M001", Anna("Code"))
        ' Bob's code comes back wrapped in a red font tag, while Anna's is bare.
        Assert.Equal("<font color=""red"">M002</font>", Bob("Code"))
        Assert.Contains("member_stat.aspx?MemberID=1'", Anna("Name"))
        Assert.Contains("Anna Smith<br><a href=""mailto:anna@example.com"">anna@example.com</a>", Anna("Name"))
        ' Bob's address is HTML-encoded in the link, yet only Anna counts towards ValidEmail and
        ' MEmailList.
        Assert.Contains("Bob Jones<br><a href=""mailto:bob&lt;at&gt;example"">bob&lt;at&gt;example</a>", Bob("Name"))
        Assert.Equal("1 Main Road<br>Floor 2 Springfield<br>Bangkok 10100", Anna("Address"))
        Assert.Equal("F,M,M", Names(List, "Gender"))
        Assert.Equal("Gold,Silver,Gold", Names(List, "Group"))
        Assert.Equal("1990-05-20", Anna("Birthday"))
        ' Year difference minus one before 20 May; for example, on 1 March 2030 the expected value
        ' is 39.
        Assert.Equal((Year(Date.Now) - 1990 - If(Date.Today < New Date(Year(Date.Now), 5, 20), 1, 0)).ToString, Anna("Age"))
        ' Missing values show as "-" for age and "N/A" in Tel and RegExpire.
        Assert.Equal("-", Carl("Age"))
        Assert.Equal("021111<br>0811111111", Anna("Tel"))
        Assert.Equal("N/A<br>N/A", Bob("Tel"))
        Assert.Equal("2020-01-02<br>" & Date.Today.AddDays(10).ToString("yyyy-MM-dd"), Anna("RegExpire"))
        Assert.Equal("2021-06-01<br>N/A", Carl("RegExpire"))
        Assert.Equal(",anna@example.com", MEmailList)
        Assert.Equal(1, ValidEmail)
        ' The list keeps a leading comma and holds members 1 and 3, the two with mobiles;
        ' MobileCount is a string.
        Assert.Equal(",1,3", MobileList)
        Assert.Equal("2", MobileCount)
    End Sub

    ''' <summary>
    ''' SendDate 1, 2 or 3 checks the radio at index SendDate - 1; the fixed date is passed as year
    ''' "2027", month "1", day "31", and the columns -100, -99, 4, 2, 3 go out for members 1 and 3.
    ''' </summary>
    Private Function Export(ByVal SendDate As Integer, ByVal DateColumn As String, ByVal BeforeAfter As String, ByVal Days As String, ByVal CouponType As String, ByVal CouponReuse As Integer) As DataSet
        Dim Radios() As RadioButton = {New RadioButton, New RadioButton, New RadioButton}
        Radios(SendDate - 1).Checked = True
        Return CRM.SMSXMLData("Promo", Choice("2"), Radios(0), Radios(1), Radios(2), Choice(DateColumn), "2027", "1", "31", Choice(BeforeAfter), Days,
                              Chosen("-100", "-99", "4", "2", "3"), Choice(CouponType), CouponReuse, {"C1", "C2"}, "1,3", Db.Connection)
    End Function

    <Fact>
    Public Sub SmsExportListsContactsWithCouponsAndChosenColumns()
        Dim ds As DataSet = Export(1, "-100", "1", "", "10", 0)
        Dim Contact As DataTable = ds.Tables("Contact")

        Assert.Equal("SmartComm", ds.DataSetName)
        ' The Config row reads name, event type, then 0 for send-now; the MultiSchedule column
        ' reads 1 for a fixed date.
        Assert.Equal("Promo,2,0", String.Join(",", ds.Tables("Config").Rows(0).ItemArray))
        ' The fixed fields come first, then the chosen columns in the order chosen: -100 first
        ' name, -99 last name, 4 Nickname, 2 Points, 3 Joined_Club.
        Assert.Equal("MobileNo,SendDate,CouponNo,CouponExpireDate,FirstName,LastName,Nickname,Points,Joined_Club", Names(ds.Tables("Property"), "Name"))
        ' Coupon type 10 expires thirty days from today, SendDate stays empty when sending now,
        ' and Carl's missing Nickname and Points stay blank.
        Assert.Equal("0811111111,,C1," & Date.Today.AddDays(30).ToString("yyyy-MM-dd") & ",Anna,Smith,Annie,150.0000,2021-03-15", String.Join(",", Contact.Rows(0).ItemArray))
        Assert.Equal("0833333333,,C2," & Date.Today.AddDays(30).ToString("yyyy-MM-dd") & ",Carl,Brown,,,2019-07-01", String.Join(",", Contact.Rows(1).ItemArray))
    End Sub

    <Fact>
    Public Sub SmsExportSendDatesAndCouponReuse()
        Dim ThisYear As Integer = Year(Date.Now)
        Dim Fixed As DataSet = Export(2, "-100", "1", "", "10", 0)
        Assert.Equal("2027-01-31,2027-01-31", Names(Fixed.Tables("Contact"), "SendDate"))
        Assert.Equal("1", Names(Fixed.Tables("Config"), "MultiSchedule"))
        ' Mode 3 with birthday, before ("-1"), 2 days: Anna's 20 May gives 18 May of this year;
        ' Carl has no birthday, so his date is empty.
        Assert.Equal(ThisYear.ToString & "-05-18,", Names(Export(3, "-100", "-1", "2", "10", 0).Tables("Contact"), "SendDate"))
        ' With date column 3, after 3 days, the stored year is kept: 2021-03-15 gives 2021-03-18
        ' and 2019-07-01 gives 2019-07-04.
        Assert.Equal("2021-03-18,2019-07-04", Names(Export(3, "3", "1", "3", "10", 0).Tables("Contact"), "SendDate"))
        ' Reuse 1 hands C1 to both contacts instead of C1 and C2.
        Assert.Equal("C1,C1", Names(Export(1, "-100", "1", "", "10", 1).Tables("Contact"), "CouponNo"))
        Dim NoCoupon As DataSet = Export(1, "-100", "1", "", "0", 0)
        Assert.False(NoCoupon.Tables("Contact").Columns.Contains("CouponNo"))
    End Sub

End Class
