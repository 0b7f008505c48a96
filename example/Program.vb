'Does a member search page's part: search by first name, show the list, export the members with a mobile for SMS.
Module Program

    ''' <summary>
    ''' Uses the first argument as the connection string when one is given, otherwise a local
    ''' default, and uses the second argument as the first-name search text, which is empty when
    ''' absent.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim objCnn As New MySqlConnection(If(args.Length > 0, args(0), "server=localhost;user id=crm;password=crm;database=crm;SslMode=None"))
        Dim CRM As New CRMModule
        ' GenMemberData fills MEmailList, ValidEmail, MobileList and MobileCount, as the tests
        ' check after the call, so they start out empty or zero.
        Dim MemberIDList As String = ""
        Dim MEmailList As String = ""
        Dim ValidEmail As Integer = 0
        Dim MobileList As String = ""
        Dim MobileCount As String = "0"
        Dim NoColumns() As String = {}

        ' The connection is opened once here, and every CRM call below shares it.
        objCnn.Open()
        ' Only the first-name position carries a value; the other criteria are blank, zero, empty
        ' boxes or empty arrays.
        Dim Found As DataTable = CRM.SearchMember(MemberIDList, New ListBox, "", If(args.Length > 1, args(1), ""), "", "", "", 0, "", 0, "", "", "", "", "", "", "", "", NoColumns, NoColumns, NoColumns, 0, New ListBox, "", 0, False, 0, objCnn)
        Dim MemberList As DataTable = CRM.GenMemberData(MEmailList, ValidEmail, MobileList, MobileCount, Found, objCnn)
        For Each MyRow As DataRow In MemberList.Rows
            Console.WriteLine(String.Join(" | ", MyRow.ItemArray))
        Next
        Console.WriteLine("Members: " & MemberList.Rows.Count & ", valid e-mails: " & ValidEmail & ", mobiles: " & MobileCount)

        ' These controls give the inputs SMSXMLData reads: send now, an after/before choice, the
        ' first and last name columns, the SMS event, the birthday date column and no coupon.
        Dim SendNow As New RadioButton With {.Checked = True}
        Dim BeforeAfter As New DropDownList
        BeforeAfter.Items.Add(New ListItem("After", "1"))
        BeforeAfter.Items.Add(New ListItem("Before", "-1"))
        Dim Columns As New ListBox
        Columns.Items.Add(New ListItem("First Name", "-100"))
        Columns.Items.Add(New ListItem("Last Name", "-99"))
        Dim EventType As New DropDownList
        EventType.Items.Add(New ListItem("SMS", "1"))
        Dim DateColumn As New DropDownList
        DateColumn.Items.Add(New ListItem("Birthday", "-100"))
        Dim CouponType As New DropDownList
        CouponType.Items.Add(New ListItem("No coupon", "0"))
        ' MobileList comes back with a leading comma, for example ",1,3", so the "0" prefix makes
        ' "0,1,3", a list that starts with a value.
        Dim Export As DataSet = CRM.SMSXMLData("Example", EventType, SendNow, New RadioButton, New RadioButton, DateColumn, "", "", "", BeforeAfter, "0", Columns, CouponType, 0, NoColumns, "0" & MobileList, objCnn)
        Console.WriteLine(Export.GetXml())
        objCnn.Close()
    End Sub

End Module
