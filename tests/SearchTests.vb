''' <summary>
''' Checks which seeded members SearchMember returns for each kind of criterion, through a Search
''' helper that fills every positional argument with a blank default and returns the first names
''' found. MemberIDList is a field passed to each call, and the tests read the IDs it holds after a
''' search. Criteria combine, so adding one that fails empties the result.
''' </summary>
<Collection("Database")>
Public Class SearchTests

    Private ReadOnly Db As DatabaseFixture
    Private ReadOnly CRM As New CRMModule
    ''' <summary>
    ''' After a search this holds "-1" followed by the IDs found, for example "-1,1", and only "-1"
    ''' when nobody matches.
    ''' </summary>
    Private MemberIDList As String

    Public Sub New(ByVal Fixture As DatabaseFixture)
        Db = Fixture
    End Sub

    ''' <summary>
    ''' Groups and Provinces are comma strings turned into boxes of selected items; OptionIDs,
    ''' Numeric and DateRule split on ";", one entry per search column, and "" gives one empty
    ''' entry; StaffID defaults to 1.
    ''' </summary>
    Private Function Search(Optional ByVal Groups As String = "", Optional ByVal Code As String = "", Optional ByVal FirstName As String = "", Optional ByVal LastName As String = "", Optional ByVal Telephone As String = "", Optional ByVal Mobile As String = "", Optional ByVal GenderValue As Integer = 0,
                            Optional ByVal AgeSel As Integer = 0, Optional ByVal FromAge As String = "", Optional ByVal ToAge As String = "", Optional ByVal SelMonth As String = "", Optional ByVal SelYear As String = "", Optional ByVal SelMonth1 As String = "", Optional ByVal SelYear1 As String = "", Optional ByVal SelMonth2 As String = "", Optional ByVal SelYear2 As String = "",
                            Optional ByVal OptionIDs As String = "", Optional ByVal Numeric As String = "", Optional ByVal DateRule As String = "", Optional ByVal Provinces As String = "", Optional ByVal City As String = "", Optional ByVal ExpireRange As Integer = 0, Optional ByVal OnlyNotExpire As Boolean = False, Optional ByVal StaffID As Integer = 1) As String
        Dim GroupBox As ListBox = If(Groups = "", Chosen(), Chosen(Groups.Split(","c)))
        Dim ProvinceBox As ListBox = If(Provinces = "", Chosen(), Chosen(Provinces.Split(","c)))
        Return Names(CRM.SearchMember(MemberIDList, GroupBox, Code, FirstName, LastName, Telephone, Mobile, GenderValue, "", AgeSel, FromAge, ToAge, SelMonth, SelYear, SelMonth1, SelYear1, SelMonth2, SelYear2,
                                      OptionIDs.Split(";"c), Numeric.Split(";"c), DateRule.Split(";"c), StaffID, ProvinceBox, City, ExpireRange, OnlyNotExpire, 0, Db.Connection))
    End Function

    <Fact>
    Public Sub FindsByTextFieldsAndListsTheIDs()
        ' Lower-case fragments are expected to match: "m00" finds M001, and "ann" finds Anna.
        Assert.Equal("Anna", Search(Code:="m00", FirstName:="ann", LastName:="smi", Telephone:="0211", Mobile:="0811", City:="spring"))
        Assert.Equal("-1,1", MemberIDList)
        ' The first name matches Anna but the city doesn't, so nobody is returned.
        Assert.Equal("", Search(FirstName:="ann", City:="shelby"))
    End Sub

    <Fact>
    Public Sub FindsByGroupsProvincesAndGenderAndNobodyWithoutCriteria()
        Assert.Equal("Anna,Bob,Carl", Search(Groups:="-1"))
        Assert.Equal("Bob", Search(Groups:="3"))
        ' GenderValue 1 keeps Bob and Carl, the two listed as M in the member list.
        Assert.Equal("Bob,Carl", Search(Groups:="-1", GenderValue:=1))
        Assert.Equal("Bob", Search(Provinces:="2"))
        ' With no criteria at all, nobody is returned.
        Assert.Equal("", Search())
        Assert.Equal("-1", MemberIDList)
    End Sub

    <Fact>
    Public Sub HeadOfficeLeavesOutMembersWithoutUpdateDate()
        ' With HeadOrBranch 1, Bob is left out; the Finally block puts 0 back so the shared data
        ' stays as seeded.
        Db.Execute("UPDATE Property SET HeadOrBranch=@p0 WHERE PropertyID=1", 1)
        Try
            Assert.Equal("Anna,Carl", Search(Groups:="-1"))
        Finally
            Db.Execute("UPDATE Property SET HeadOrBranch=@p0 WHERE PropertyID=1", 0)
        End Try
    End Sub

    <Fact>
    Public Sub FindsByUserDefinedSearchColumns()
        Assert.Equal("Anna", Search(OptionIDs:="1"))
        ' Commas inside one entry mean any of those options: 1 finds Anna, and 1 or 2 adds Bob.
        Assert.Equal("Anna,Bob", Search(OptionIDs:="1,2"))
        ' The numeric rule is a comparison written as text; DateRule below uses the same literal
        ' form as FormatDate.
        Assert.Equal("Anna", Search(Numeric:=">= 100"))
        Assert.Equal("", Search(Numeric:=">= 100", OptionIDs:="2"))
        Assert.Equal("Carl", Search(DateRule:="< { d '2020-01-01' }"))
        'Staff 3 searches two option fields and two numeric fields, one criterion each, split by ";"
        Assert.Equal("", Search(StaffID:=3, OptionIDs:="1;1,2", Numeric:=";"))
        ' Staff 3 has two numeric columns, and both rules must hold: ">= 1000" fails Anna.
        Assert.Equal("Anna", Search(StaffID:=3, OptionIDs:=";", Numeric:=">= 100;>= 1"))
        Assert.Equal("", Search(StaffID:=3, OptionIDs:=";", Numeric:=">= 1000;>= 1"))
    End Sub

    <Fact>
    Public Sub FindsByExpiryAndBirthDates()
        ' A range of 10 days takes in Anna, whose expiry is ten days ahead, while 9 leaves her
        ' out.
        Assert.Equal("Anna,Bob", Search(ExpireRange:=10))
        Assert.Equal("Bob", Search(ExpireRange:=9))
        Assert.Equal("Anna", Search(ExpireRange:=10, OnlyNotExpire:=True))
        Assert.Equal("Anna,Carl", Search(OnlyNotExpire:=True))
        ' Bob's age is worked out from the year alone, 1985.
        Dim BobsAge As String = (Year(Date.Now) - 1985).ToString
        Assert.Equal("Bob", Search(AgeSel:=1, FromAge:=BobsAge, ToAge:=BobsAge))
        ' AgeSel 1 is an age range, 2 a birth month or year, and 3 a span between month/year
        ' pairs, where a month-only or year-only span also works.
        Assert.Equal("Anna", Search(AgeSel:=2, SelMonth:="5"))
        Assert.Equal("Bob", Search(AgeSel:=2, SelYear:="1985"))
        Assert.Equal("Anna", Search(AgeSel:=3, SelMonth1:="3", SelYear1:="1985", SelMonth2:="5", SelYear2:="1990"))
        Assert.Equal("Bob", Search(AgeSel:=3, SelMonth1:="2", SelYear1:="1985", SelMonth2:="4", SelYear2:="1990"))
        Assert.Equal("Bob", Search(AgeSel:=3, SelMonth1:="1", SelMonth2:="4"))
        Assert.Equal("Anna", Search(AgeSel:=3, SelYear1:="1986", SelYear2:="1990"))
    End Sub

    <Fact>
    Public Sub SearchMemberFromIDListsOnlyListedMembersInShownGroups()
        ' Members 4 and 5 are left out of the result.
        Assert.Equal("Anna,Bob", Names(CRM.SearchMemberFromID("1,2,4,5", 0, Db.Connection)))
    End Sub

End Class
