Imports System.Text.RegularExpressions
Imports BackOfficeClass.Configuration

''' <summary>
''' Serves the member CRM pages. It builds member search filters as SQL fragments, turns member rows
''' into HTML display tables, assembles the SMS export DataSet, and maintains each staff member's
''' list of dynamic search columns in MemberSearchColumn.
''' </summary>
Public Class CRMModule

    ''' <summary>
    ''' Every query in the class goes through this helper. List returns the result as a DataTable
    ''' and sqlExecute runs statements that return no rows. Each SQL string is concatenated in place
    ''' before the call.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Supplies the date strings that several queries embed. CurrentDate, FormatDate and
    ''' FormatDateTime results are spliced into SQL or HTML as they are, with no quotes added here,
    ''' so the format they return is exactly what the query or page receives.
    ''' </summary>
    Private DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime

    ''' <summary>
    ''' Builds a DataSet named SmartComm with three tables: Config (one row of event settings),
    ''' Property (one row describing each Contact column) and Contact (one row per member).
    ''' Parameters typed Object are late-bound controls, and the code reads their Checked,
    ''' SelectedItem.Value and Items members. MemberMobileIDList is a comma-separated list of
    ''' MemberIDs placed directly inside an IN clause, such as the MobileList that GenMemberData
    ''' collects.
    ''' </summary>
    Public Function SMSXMLData(ByVal EventName As String, ByVal EventType As Object, ByVal RadioSendDate1 As Object, ByVal RadioSendDate2 As Object, ByVal RadioSendDate3 As Object, ByVal DateColumn As Object, ByVal SendDate_Year As String, ByVal SendDate_Month As String, ByVal SendDate_Day As String, ByVal BeforeAfter As Object, ByVal ScheduleDateValue As String, ByVal SelColListSMS As Object, ByVal CouponType As Object, ByVal CouponReuse As Integer, ByVal CouponList() As String, ByVal MemberMobileIDList As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataSet
        Dim SelNo, Param, ParamNo As Integer
        Dim rsm, rsc, rsd, rsCfg As DataTable
        Dim SendDateValue As String
        Dim rsHis As DataTable
        Dim StrSQL, StrSQL1, CouponEx As String
        Dim TmpDate, BDay, TmpDate2, TmpDate3 As DateTime
        Dim tmpInt As Integer
        Dim BirthDate As DateTime
        Dim trow As DataRow
        Dim nfi As System.Globalization.DateTimeFormatInfo
        Dim ds As DataSet
        Dim rsCoupon As DataTable
        ' The invariant culture keeps every "yyyy-MM-dd" string in this method on Gregorian
        ' digits, whatever the thread culture is.
        nfi = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat

        ds = New DataSet
        rsCfg = New DataTable
        rsc = New DataTable
        rsd = New DataTable

        ' The coupon lookup runs first because its row count decides whether the CouponNo and
        ' CouponExpireDate columns exist at all. Only the first returned row is consulted for the
        ' expiry date.
        rsCoupon = GetCouponInfo(CouponType.SelectedItem.Value, objCnn)

        'create config table and record
        rsCfg.Columns.Add("EventName", Type.GetType("System.String"))
        rsCfg.Columns.Add("EventType", Type.GetType("System.String"))
        rsCfg.Columns.Add("MultiSchedule", Type.GetType("System.Int32"))
        ' MultiSchedule is 0 when RadioSendDate1 is checked and 1 in every other case, including
        ' when the fixed-date or dynamic-date option is chosen.
        trow = rsCfg.NewRow
        trow.Item("EventName") = EventName
        trow.Item("EventType") = EventType.SelectedItem.Value.ToString
        If RadioSendDate1.Checked = True Then
            trow.Item("MultiSchedule") = 0
        Else
            trow.Item("MultiSchedule") = 1
        End If
        rsCfg.Rows.Add(trow)

        'create property table and record
        rsc.Columns.Add("Name", Type.GetType("System.String"))
        rsc.Columns.Add("Label", Type.GetType("System.String"))
        rsc.Columns.Add("List", Type.GetType("System.Int32"))
        rsc.Columns.Add("Param", Type.GetType("System.Int32"))
        ' Every Property row describes one Contact column by Name. MobileNo always comes first
        ' with List=1 and Param=1.
        trow = rsc.NewRow
        trow.Item("Name") = "MobileNo"
        trow.Item("Label") = "Mobile Number"
        trow.Item("List") = 1
        trow.Item("Param") = 1
        rsc.Rows.Add(trow)

        'create Contact filed
        rsd.Columns.Add("MobileNo", Type.GetType("System.String"))

        ' Both branches add the same SendDate column to Contact. Only the Property row's List flag
        ' differs: 0 when RadioSendDate1 is checked, 1 otherwise.
        If RadioSendDate1.Checked = True Then
            trow = rsc.NewRow
            trow.Item("Name") = "SendDate"
            trow.Item("Label") = "Send Date"
            trow.Item("List") = 0
            trow.Item("Param") = 0
            rsc.Rows.Add(trow)
            rsd.Columns.Add("SendDate", Type.GetType("System.String"))
        Else
            trow = rsc.NewRow
            trow.Item("Name") = "SendDate"
            trow.Item("Label") = "Send Date"
            trow.Item("List") = 1
            trow.Item("Param") = 0
            rsc.Rows.Add(trow)
            rsd.Columns.Add("SendDate", Type.GetType("System.String"))
        End If

        ' CouponEx stays "" when there are no coupons or when the first coupon's ExpireDate is not
        ' a date. The member loop tests it before writing CouponExpireDate, a column that exists
        ' only in the second case.
        CouponEx = ""
        If rsCoupon.Rows.Count > 0 Then
            trow = rsc.NewRow
            trow.Item("Name") = "CouponNo"
            trow.Item("Label") = "Coupon Number"
            trow.Item("List") = 1
            trow.Item("Param") = 1
            rsc.Rows.Add(trow)
            rsd.Columns.Add("CouponNo", Type.GetType("System.String"))

            If IsDate(rsCoupon.Rows(0).Item("ExpireDate")) Then
                Dim CouponExpireDate As DateTime
                trow = rsc.NewRow
                trow.Item("Name") = "CouponExpireDate"
                trow.Item("Label") = "Coupon Expire Date"
                trow.Item("List") = 1
                trow.Item("Param") = 1
                rsc.Rows.Add(trow)
                rsd.Columns.Add("CouponExpireDate", Type.GetType("System.String"))
                CouponExpireDate = rsCoupon.Rows(0).Item("ExpireDate")
                CouponEx = CouponExpireDate.ToString("yyyy-MM-dd", nfi)
            End If
        End If

        ' A positive item value is a UDDID, and zero or below is a built-in code from -100 to -96.
        ' A user-defined name has its spaces replaced by underscores, so "Join Date" becomes
        ' column "Join_Date". The member loop rebuilds that same name to address the cell. Only
        ' UDD types 1, 2 and 5 get a Contact column, but a Property row is added for every item.
        For SelNo = 0 To SelColListSMS.Items.Count - 1
            trow = rsc.NewRow
            If SelColListSMS.Items(SelNo).Value > 0 Then 'user define field
                rsHis = objDB.List("select * from UserDefineData where UDDID=" & SelColListSMS.Items(SelNo).Value.ToString, objCnn)
                trow.Item("Name") = Replace(rsHis.Rows(0).Item("UDDName"), " ", "_")
                Select Case rsHis.Rows(0).Item("UDDTypeID")
                    Case 1
                        rsd.Columns.Add(Replace(rsHis.Rows(0).Item("UDDName"), " ", "_"), Type.GetType("System.String"))
                    Case 2
                        rsd.Columns.Add(Replace(rsHis.Rows(0).Item("UDDName"), " ", "_"), Type.GetType("System.String"))
                    Case 5
                        rsd.Columns.Add(Replace(rsHis.Rows(0).Item("UDDName"), " ", "_"), Type.GetType("System.String"))
                End Select
            Else 'build-in field
                Select Case SelColListSMS.Items(SelNo).Value
                    Case -100
                        trow.Item("Name") = "FirstName"
                        rsd.Columns.Add("FirstName", Type.GetType("System.String"))
                    Case -99
                        trow.Item("Name") = "LastName"
                        rsd.Columns.Add("LastName", Type.GetType("System.String"))
                    Case -98
                        trow.Item("Name") = "Birthday"
                        rsd.Columns.Add("Birthday", Type.GetType("System.String"))
                    Case -97
                        trow.Item("Name") = "Expiration"
                        rsd.Columns.Add("Expiration", Type.GetType("System.String"))
                    Case -96
                        trow.Item("Name") = "Note"
                        rsd.Columns.Add("Note", Type.GetType("System.String"))
                End Select
            End If
            trow.Item("Label") = SelColListSMS.Items(SelNo).Text
            trow.Item("List") = 1
            trow.Item("Param") = 1
            rsc.Rows.Add(trow)
        Next

        'create contact record
        rsm = objDB.List("select m.* from Members m where m.Deleted=0 AND m.MemberID IN (" & MemberMobileIDList & ")", objCnn)
        ' BDay is reused across members. Every dynamic-date branch reassigns it before reading it,
        ' so one member's value never reaches the next member's send date.
        BDay = New DateTime(1, 1, 1)
        SendDateValue = ""
        For SelNo = 0 To rsm.Rows.Count - 1
            ' Param multiplies ScheduleDateValue, so its sign sets the direction of the shift.
            ' With Param -1 and ScheduleDateValue "3", tmpInt is -3 and DateAdd moves the stored
            ' date three days earlier.
            Param = BeforeAfter.SelectedItem.Value
            trow = rsd.NewRow
            trow.Item("MobileNo") = rsm.Rows(SelNo).Item("MemberMobile")
            ' When CouponReuse is 0, member n gets CouponList(n). Members past the end of the list
            ' get no CouponNo and keep DBNull. Any other CouponReuse value gives every member
            ' CouponList(0).
            If rsCoupon.Rows.Count > 0 Then
                If CouponReuse = 0 Then
                    If SelNo < CouponList.Length Then
                        trow.Item("CouponNo") = CouponList(SelNo)
                    End If
                Else
                    trow.Item("CouponNo") = CouponList(0)
                End If
                If CouponEx <> "" Then
                    trow.Item("CouponExpireDate") = CouponEx
                End If
            End If
            'Update the current date
            If RadioSendDate2.Checked = True Then
                'fixed date
                TmpDate2 = New DateTime(SendDate_Year, SendDate_Month, SendDate_Day)
                ' Fixed-date mode gives every member the same date. The year, month and day
                ' strings are converted implicitly by New DateTime, so an invalid combination such
                ' as month "13" throws.
                trow.Item("SendDate") = TmpDate2.ToString("yyyy-MM-dd", nfi)
            ElseIf RadioSendDate3.Checked = True Then
                'dynamic data 
                If DateColumn.SelectedItem.Value = -100 Then 'birthday
                    ' Birthday mode shifts the stored birthday by Param*ScheduleDateValue days and
                    ' then moves it into the current year. For example, a birthday on 5 March
                    ' shifted by -2 becomes 3 March, and SendDate becomes the current year's 3
                    ' March. A non-numeric ScheduleDateValue is treated as no shift.
                    If IsDate(rsm.Rows(SelNo).Item("MemberBirthDay")) Then
                        If IsNumeric(ScheduleDateValue) Then
                            If CInt(ScheduleDateValue) = 0 Then
                                BDay = rsm.Rows(SelNo).Item("MemberBirthDay")
                            Else
                                tmpInt = Param * CInt(ScheduleDateValue)
                                BDay = DateAdd("d", tmpInt, rsm.Rows(SelNo).Item("MemberBirthDay")) 'calculate the day before/after
                            End If
                        Else
                            BDay = rsm.Rows(SelNo).Item("MemberBirthDay")
                        End If

                        ' A 29 February result is moved to 28 February of the current year, even
                        ' in a leap year. This keeps New DateTime from throwing in non-leap years.
                        If Month(BDay) = 2 And Day(BDay) = 29 Then
                            TmpDate = New DateTime(Year(Date.Now), 2, 28)
                            trow.Item("SendDate") = TmpDate.ToString("yyyy-MM-dd", nfi)
                        Else
                            TmpDate2 = New DateTime(Year(Date.Now), Month(BDay), Day(BDay))
                            trow.Item("SendDate") = TmpDate2.ToString("yyyy-MM-dd", nfi)
                        End If
                    Else
                        ' SendDateValue is never reassigned after being set to "", so members
                        ' without a usable date get an empty SendDate.
                        trow.Item("SendDate") = SendDateValue 'blank
                    End If
                ElseIf DateColumn.SelectedItem.Value = -99 Then 'Expire
                    ' Expiration mode follows the birthday rules: optional day shift, year
                    ' replaced by the current year, and 29 February mapped to 28 February.
                    If IsDate(rsm.Rows(SelNo).Item("MemberExpiration")) Then
                        If IsNumeric(ScheduleDateValue) Then
                            If CInt(ScheduleDateValue) = 0 Then
                                BDay = rsm.Rows(SelNo).Item("MemberExpiration")
                            Else
                                tmpInt = Param * CInt(ScheduleDateValue)
                                BDay = DateAdd("d", tmpInt, rsm.Rows(SelNo).Item("MemberExpiration")) 'calculate the day before/after
                            End If
                        Else
                            BDay = rsm.Rows(SelNo).Item("MemberExpiration")
                        End If
                        If Month(BDay) = 2 And Day(BDay) = 29 Then
                            TmpDate = New DateTime(Year(Date.Now), 2, 28)
                            trow.Item("SendDate") = TmpDate.ToString("yyyy-MM-dd", nfi)
                        Else
                            TmpDate3 = New DateTime(Year(Date.Now), Month(BDay), Day(BDay))
                            trow.Item("SendDate") = TmpDate3.ToString("yyyy-MM-dd", nfi)
                        End If
                    Else
                        trow.Item("SendDate") = SendDateValue 'blank
                    End If
                Else
                    ' Any other DateColumn value is treated as a UDDID of a member date field.
                    ' Unlike the two built-in cases, the shifted stored date keeps its own year.
                    StrSQL1 = "select * from UserDefineValue a, UserDefineData b where a.UDDID=b.UDDID AND a.UDDID=" + DateColumn.SelectedItem.Value + " AND MemberStaffID=" + rsm.Rows(SelNo).Item("MemberID").ToString + " AND a.MemberOrStaff=b.MemberOrStaff AND a.MemberOrStaff=1"
                    rsHis = objDB.List(StrSQL1, objCnn)
                    If rsHis.Rows.Count > 0 Then 'dynamic UserDefine Data
                        If IsDate(rsHis.Rows(0).Item("UDVDate")) Then
                            If IsNumeric(ScheduleDateValue) Then
                                If CInt(ScheduleDateValue) = 0 Then
                                    TmpDate = rsHis.Rows(0).Item("UDVDate")
                                Else
                                    tmpInt = Param * CInt(ScheduleDateValue)
                                    TmpDate = DateAdd("d", tmpInt, rsHis.Rows(0).Item("UDVDate")) 'calculate the day before/after
                                End If
                            Else
                                TmpDate = rsHis.Rows(0).Item("UDVDate")
                            End If
                            trow.Item("SendDate") = TmpDate.ToString("yyyy-MM-dd", nfi)
                        Else
                            trow.Item("SendDate") = SendDateValue 'blank
                        End If
                    Else
                        rsHis = objDB.List("select * from UserDefineData where UDDID=" + DateColumn.SelectedItem.Value, objCnn)
                        ' A member with no stored value for the chosen date field gets a blank
                        ' send date.
                        trow.Item("SendDate") = SendDateValue 'blank
                    End If
                End If
            Else
                trow.Item("SendDate") = SendDateValue 'blank
            End If
            ' Fills the selected columns for this member. Each user-defined column costs one query
            ' per member, and one more query when the member has no stored value.
            For ParamNo = 0 To SelColListSMS.Items.Count - 1
                If SelColListSMS.Items(ParamNo).Value > 0 Then 'user define field
                    StrSQL = "select * from UserDefineValue a, UserDefineData b where a.UDDID=b.UDDID AND a.UDDID=" + SelColListSMS.Items(ParamNo).Value + " AND MemberStaffID=" + rsm.Rows(SelNo).Item("MemberID").ToString + " AND a.MemberOrStaff=b.MemberOrStaff AND a.MemberOrStaff=1"
                    rsHis = objDB.List(StrSQL, objCnn)
                    If rsHis.Rows.Count > 0 Then
                        ' The UDD type selects the source column: type 1 uses UDVText, type 2 uses
                        ' UDVValue as text, and type 5 uses UDVDate formatted as yyyy-MM-dd.
                        Select Case rsHis.Rows(0).Item("UDDTypeID")
                            Case 1
                                trow.Item(Replace(rsHis.Rows(0).Item("UDDName"), " ", "_")) = rsHis.Rows(0).Item("UDVText")
                            Case 2
                                trow.Item(Replace(rsHis.Rows(0).Item("UDDName"), " ", "_")) = rsHis.Rows(0).Item("UDVValue").ToString
                            Case 5
                                TmpDate3 = rsHis.Rows(0).Item("UDVDate")
                                trow.Item(Replace(rsHis.Rows(0).Item("UDDName"), " ", "_")) = TmpDate3.ToString("yyyy-MM-dd", nfi)
                        End Select
                    Else
                        ' With no stored value, the field's name is read from UserDefineData so
                        ' the matching Contact cell can be found and set to "".
                        rsHis = objDB.List("select * from UserDefineData where UDDID=" + SelColListSMS.Items(ParamNo).Value, objCnn)
                        trow.Item(Replace(rsHis.Rows(0).Item("UDDName"), " ", "_")) = ""
                    End If
                Else 'build-in field
                    Select Case SelColListSMS.Items(ParamNo).Value
                        Case -100
                            ' Built-in columns turn DBNull into "", so no Contact cell for a
                            ' selected built-in field is left null.
                            If Not IsDBNull(rsm.Rows(SelNo).Item("MemberFirstName")) Then
                                trow.Item("FirstName") = rsm.Rows(SelNo).Item("MemberFirstName")
                            Else
                                trow.Item("FirstName") = ""
                            End If
                        Case -99
                            If Not IsDBNull(rsm.Rows(SelNo).Item("MemberLastName")) Then
                                trow.Item("LastName") = rsm.Rows(SelNo).Item("MemberLastName")
                            Else
                                trow.Item("LastName") = ""
                            End If
                        Case -98
                            If Not IsDBNull(rsm.Rows(SelNo).Item("MemberBirthDay")) Then
                                BirthDate = rsm.Rows(SelNo).Item("MemberBirthDay")
                                trow.Item("Birthday") = BirthDate.ToString("yyyy-MM-dd", nfi)
                            Else
                                trow.Item("Birthday") = ""
                            End If
                        Case -97
                            If Not IsDBNull(rsm.Rows(SelNo).Item("MemberExpiration")) Then
                                ' Expiration is stored in its string column without the yyyy-MM-dd
                                ' formatting that Birthday receives, so its text comes from the
                                ' DataColumn's own conversion.
                                trow.Item("Expiration") = rsm.Rows(SelNo).Item("MemberExpiration")
                            Else
                                trow.Item("Expiration") = ""
                            End If
                        Case -96
                            If Not IsDBNull(rsm.Rows(SelNo).Item("MemberAdditional")) Then
                                trow.Item("Note") = rsm.Rows(SelNo).Item("MemberAdditional")
                            Else
                                trow.Item("Note") = ""
                            End If
                    End Select
                End If
            Next
            rsd.Rows.Add(trow)
        Next
        ' If the DataSet is serialized with WriteXml, these names become the root element and the
        ' per-row element names. Consumers that read by name depend on them staying as they are.
        ds.DataSetName = "SmartComm"
        rsCfg.TableName = "Config"
        ds.Tables.Add(rsCfg)
        rsc.TableName = "Property"
        ds.Tables.Add(rsc)
        rsd.TableName = "Contact"
        ds.Tables.Add(rsd)
        Return ds
    End Function

    ''' <summary>
    ''' Lists undeleted user-defined fields with UDDPropID 1 or 3, less the excluded types. Type 1
    ''' keeps only type 5 (date fields). Type 0 keeps 1, 2 and 5, the same types SMSXMLData can
    ''' place in Contact. Any other value excludes type 0, leaving types 1 to 5.
    ''' </summary>
    Public Function UDDForDynamicAll(ByVal Type As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim ExceptDataType As String = "0"

        If Type = 1 Then
            ExceptDataType = "1,2,3,4"
        ElseIf Type = 0 Then
            ExceptDataType = "3,4,6"
        End If
        Return objDB.List("SELECT * FROM UserDefineData WHERE Deleted=0 AND UDDTypeID IN (1,2,3,4,5) AND UDDPropID IN (1,3) AND UDDTypeID NOT IN (" & ExceptDataType & ") ORDER BY UDDName", objCnn)
    End Function

    ''' <summary>
    ''' Converts member rows into an HTML-ready display table with numbered rows. It also appends to
    ''' four ByRef accumulators, always prefixing a comma, so callers must initialize them.
    ''' MobileList collects MemberIDs, not phone numbers, for members with a non-null mobile.
    ''' MobileCount is a String incremented numerically, so it must start as a numeric string such
    ''' as "0".
    ''' </summary>
    Public Function GenMemberData(ByRef MEmailList As String, ByRef ValidEmail As Integer, ByRef MobileList As String, ByRef MobileCount As String, ByVal dtTable As DataTable, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim Row As Integer
        Dim StringAdd As String
        Dim StringAdd1 As String
        Dim BirthdayField As String
        Dim AgeField As String
        Dim GenderField As String
        Dim FullNameField As String
        Dim CodeField As String
        Dim GroupField As String
        Dim AddressField As String
        Dim TelField As String
        Dim TelNo As String
        Dim RegExpire As String
        Dim MyField As String
        Dim Age As Integer
        Dim MyColumn As DataColumn
        Dim MyRow As DataRow
        Dim dtLocal As DataTable

        FullNameField = "Name"
        CodeField = "Code"
        GroupField = "Group"
        AddressField = "Address"
        TelField = "Tel"
        GenderField = "Gender"
        BirthdayField = "Birthday"
        AgeField = "Age"

        ' The "#" column is read-only and unique. It receives Row+1 when each row is created,
        ' giving a 1-based sequence.
        dtLocal = New DataTable("MemberDataTable")
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.Int32")
        MyColumn.ColumnName = "#"
        MyColumn.ReadOnly = True
        MyColumn.Unique = True

        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = CodeField
        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = FullNameField
        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = AddressField
        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = GenderField
        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = GroupField
        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = BirthdayField
        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = AgeField
        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = TelField
        dtLocal.Columns.Add(MyColumn)
        MyColumn = New DataColumn
        MyColumn.DataType = System.Type.GetType("System.String")
        MyColumn.ColumnName = "RegExpire"
        dtLocal.Columns.Add(MyColumn)

        RegExpire = ""
        Dim expression As String = "^[\w-]+(?:\.[\w-]+)*@(?:[\w-]+\.)+[a-zA-Z]{2,7}$"
        Dim Today As Date = Date.Now.Date
        For Row = 0 To dtTable.Rows.Count - 1
            MyField = WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberFirstName") & " " & dtTable.Rows(Row).Item("MemberLastName"))
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberEmail")) Then
                MyField += "<br><a href=""mailto:" + WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberEmail")) + """>" + WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberEmail")) + "</a>"
            End If
            MyRow = dtLocal.NewRow
            MyRow.Item("#") = Row + 1
            MyRow.Item(CodeField) = WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberCode"))
            ' A code is wrapped in red when the member's expiration is strictly earlier than
            ' today's date with the time removed, so a member expiring today is not marked.
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberExpiration")) Then
                If dtTable.Rows(Row).Item("MemberExpiration") < Today Then
                    MyRow.Item(CodeField) = "<font color=""red"">" + WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberCode")) + "</font>"
                End If
            End If
            ' The Name cell is a JavaScript link that opens member_stat.aspx for this MemberID in
            ' a sized popup window. MyField already holds the encoded name and the optional mailto
            ' line.
            MyRow.Item(FullNameField) = "<a href=""JavaScript: newWindow = window.open( '../members/member_stat.aspx?MemberID=" & dtTable.Rows(Row).Item("MemberID").ToString & "', '', 'width=950,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & MyField & "</a>"
            ' The address is built from up to three parts: Address1, then "<br>" plus Address2 and
            ' City if they are not blank, then "<br>" plus Province and ZIP if they are not blank.
            ' For example, Address1 "1 Main" with only City "Springfield" gives "1 Main<br>
            ' Springfield".
            StringAdd = ""
            StringAdd1 = ""
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberAddress1")) Then
                StringAdd = StringAdd + WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberAddress1"))
            End If
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberAddress2")) Then
                StringAdd1 = StringAdd1 + WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberAddress2"))
            End If
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberCity")) Then
                StringAdd1 += " " + WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberCity"))
            End If
            If Trim(StringAdd1) <> "" Then
                StringAdd = StringAdd & "<br>" & StringAdd1
            End If
            StringAdd1 = ""
            If Not IsDBNull(dtTable.Rows(Row).Item("ProvinceName")) Then
                StringAdd1 = StringAdd1 + dtTable.Rows(Row).Item("ProvinceName")
            End If
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberZipCode")) Then
                StringAdd1 += " " + WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberZipCode"))
            End If
            If Trim(StringAdd1) <> "" Then
                StringAdd = StringAdd & "<br>" & StringAdd1
            End If

            MyRow.Item(AddressField) = StringAdd
            MyRow.Item(GroupField) = dtTable.Rows(Row).Item("MemberGroupName")
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberBirthDay")) Then
                ' Age is the difference in years, reduced by one if this year's birthday is still
                ' ahead. For someone born in October, checked in June 24 years later, Age starts
                ' at 24 and drops to 23.
                Age = Year(Now) - Year(dtTable.Rows(Row).Item("MemberBirthDay"))
                If DateAdd("yyyy", Age, dtTable.Rows(Row).Item("MemberBirthDay")) > Now Then
                    Age = Age - 1
                End If
                MyRow.Item(BirthdayField) = DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(Row).Item("MemberBirthDay")), "DateOnly")
                MyRow.Item(AgeField) = Age.ToString
            Else
                MyRow.Item(BirthdayField) = "-"
                MyRow.Item(AgeField) = "-"
            End If

            ' Only trimmed addresses that match the pattern are appended to MEmailList and counted
            ' in ValidEmail. Invalid addresses still appear as a mailto link in the Name cell.
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberEmail")) Then
                If Regex.IsMatch(Trim(dtTable.Rows(Row).Item("MemberEmail")), expression) Then
                    MEmailList = MEmailList & "," & Trim(dtTable.Rows(Row).Item("MemberEmail"))
                    ValidEmail = ValidEmail + 1
                End If
            End If
            ' The Tel cell always shows two lines, telephone and then mobile, with "N/A" for each
            ' one that is missing. Having any non-null mobile is enough to add the member to
            ' MobileList and MobileCount.
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberTelephone")) Then
                TelNo = WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberTelephone"))
            Else
                TelNo = "N/A"
            End If
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberMobile")) Then
                TelNo += "<br>" + WebUtility.HtmlEncode(dtTable.Rows(Row).Item("MemberMobile"))
                MobileList = MobileList & "," & dtTable.Rows(Row).Item("MemberID").ToString
                MobileCount = MobileCount + 1
            Else
                TelNo = TelNo & "<br>N/A"
            End If
            MyRow.Item(TelField) = TelNo
            ' The RegExpire cell shows InputDate over MemberExpiration, with "N/A" for each
            ' missing date.
            If Not IsDBNull(dtTable.Rows(Row).Item("InputDate")) Then
                RegExpire = DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(Row).Item("InputDate")), "DateOnly")
            Else
                RegExpire = "N/A"
            End If
            If Not IsDBNull(dtTable.Rows(Row).Item("MemberExpiration")) Then
                RegExpire = RegExpire & "<br>" & DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(Row).Item("MemberExpiration")), "DateOnly")
            Else
                RegExpire = RegExpire & "<br>N/A"
            End If
            MyRow.Item("RegExpire") = RegExpire

            ' A MemberGender of 1 maps to "M" and 2 maps to "F". Every other value shows as "N".
            If dtTable.Rows(Row).Item("MemberGender") = 1 Then
                MyRow.Item(GenderField) = "M"
            ElseIf dtTable.Rows(Row).Item("MemberGender") = 2 Then
                MyRow.Item(GenderField) = "F"
            Else
                MyRow.Item(GenderField) = "N"
            End If
            dtLocal.Rows.Add(MyRow)
        Next
        Return dtLocal
    End Function

    ''' <summary>
    ''' Uses the same SELECT shape as SearchMember, so the result suits GenMemberData, but filters
    ''' only by an ID list and a language. OrderByParam is never assigned here, so the first-name,
    ''' last-name ordering always applies. An empty MemberIDList adds no ID filter.
    ''' </summary>
    Public Function SearchMemberFromID(ByVal MemberIDList As String, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strSQL, StrSQL1, OrderByParam, CodeOrder As String

        ' CodeOrder is an extra numeric column cast from MemberCode, so callers can sort codes
        ' numerically instead of as text.
        CodeOrder = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"

        If Trim(OrderByParam) = "" Then
            OrderByParam = " ORDER BY MemberFirstName,MemberLastName"
        End If
        If MemberIDList <> "" Then
            StrSQL1 = StrSQL1 & " AND a.MemberID IN (" & MemberIDList & ")"
        End If
        If LangID > 0 Then
            StrSQL1 = StrSQL1 & " AND (p.LangID=" & LangID.ToString & " OR p.LangID is NULL)"
        End If

        ' Testing b.Deleted and b.MemberGroupID in WHERE removes members without a matching group
        ' row, as well as groups with an ID of 1 or below. The province LEFT JOIN still keeps
        ' members without a province.
        strSQL = "SELECT " & CodeOrder & ",a.*,b.*,p.ProvinceName FROM Members a LEFT OUTER JOIN MemberGroup b ON a.MemberGroupID=b.MemberGroupID LEFT OUTER JOIN Provinces p ON a.MemberProvince=p.ProvinceID WHERE a.Deleted=0 AND b.Deleted=0 AND b.MemberGroupID>1 " & StrSQL1 & " " & OrderByParam
        Return objDB.List(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' Returns activated, unsold vouchers with TypeID 4 or 5 that have no expiry or expire on or
    ''' after CurrentDate, ordered by type name. A negative VoucherTypeID returns every voucher
    ''' type, while 0 filters to type 0. SMSXMLData only looks at whether rows exist and at the
    ''' first row's ExpireDate.
    ''' </summary>
    Public Function GetCouponInfo(ByVal VoucherTypeID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strSQL, StrSQL1, StrDate As String

        StrSQL1 = ""
        StrDate = DateTimeUtil.CurrentDate
        If VoucherTypeID >= 0 Then
            StrSQL1 = StrSQL1 & " AND a.VoucherTypeID=" & VoucherTypeID.ToString
        End If

        strSQL = "select *  from VoucherDetail a where a.Deleted=0 AND a.Activated=1 AND a.TypeID IN (4,5) AND a.SoldVoucher=0 AND (a.ExpireDate is NULL OR ExpireDate >= " & StrDate & " ) " & StrSQL1 & " Order By a.VoucherTypeName"
        Return objDB.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns the used VoucherIDs of one type through GetDBList. A VoucherTypeID of 0 or below
    ''' returns "" without querying.
    ''' </summary>
    Public Function GetUsedCoupon(ByVal VoucherTypeID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        If VoucherTypeID > 0 Then
            'get current use no. of vouchers
            Return objDB.GetDBList("select VoucherID from Vouchers where Used=1 AND VoucherTypeID=" & VoucherTypeID.ToString, "VoucherID", objCnn)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' A VoucherTypeID of 0 or below reaches End Function without a Return, so the caller receives
    ''' Nothing instead of a DataTable.
    ''' </summary>
    Public Function GetCouponRange(ByVal VoucherTypeID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim StrSQL1 As String
        If VoucherTypeID > 0 Then
            StrSQL1 = "select * from VoucherRange where VoucherTypeID=" & VoucherTypeID.ToString
            Return objDB.List(StrSQL1, objCnn)
        End If
    End Function


    ''' <summary>
    ''' Appends AND clauses to StrSQL1 for each filter that was filled in, then runs one member
    ''' query. Through the ByRef MemberIDList it also returns the found IDs as "-1,id,id...", a list
    ''' that always has at least one entry and can be placed in an IN clause, for example for
    ''' SearchMemberFromID.
    ''' </summary>
    Public Function SearchMember(ByRef MemberIDList As String, ByVal MemberGroup As Object, ByVal MemberCode As String, ByVal MemberFirstName As String, ByVal MemberLastName As String, ByVal MemberTelephone As String, ByVal MemberMobile As String, ByVal GenderValue As Integer, ByVal OrderByParam As String, ByVal AgeSel As Integer, ByVal FromAge As String, ByVal ToAge As String, ByVal SelMonth As String, ByVal SelYear As String, ByVal SelMonth1 As String, ByVal SelYear1 As String, ByVal SelMonth2 As String, ByVal SelYear2 As String, ByVal DynamicString() As String, ByVal DynamicNumericString() As String, ByVal DynamicDateString() As String, ByVal StaffID As Integer, ByVal ProvinceGroup As Object, ByVal MemberCity As String, ByVal ExpireRange As Integer, ByVal OnlyNotExpire As Boolean, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strSQL, StrSQL1, CodeOrder, GroupID, ProvinceSel, MemberDynamicString, MemberDynamicList As String
        Dim i, tmpFromAge, tmpToAge, tmpInt As Integer
        Dim trs, rs As DataTable
        Dim _BackOfficeSettings As CPreferences
        Dim rsProperty As DataTable
        Dim StrDate, Exclude1, Exclude2 As String
        Dim tmpDate1, tmpDate2 As DateTime
        Dim nfi As System.Globalization.DateTimeFormatInfo
        Dim j As Integer
        Dim SearchCode, SearchCode1 As String
        Dim trs1 As DataTable
        Dim DateString As String

        nfi = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat

        StrSQL1 = ""
        CodeOrder = "CAST(MemberCode AS UNSIGNED INTEGER) AS CodeOrder"
        If Trim(OrderByParam) = "" Then
            OrderByParam = " ORDER BY MemberFirstName,MemberLastName"
        End If

        'get group id
        GroupID = ""
        ' Selected group values are wrapped with 0 on both ends. Selecting 3 and 5 gives ",3,5",
        ' then "0,3,5,0". The padding means ",-1," is found even when -1 is the first or last
        ' selection, and a -1 selection turns off the group filter.
        For i = 0 To MemberGroup.Items.Count - 1
            If MemberGroup.Items(i).Selected = True Then
                GroupID = GroupID & "," & MemberGroup.Items(i).Value.ToString
            End If
        Next
        If Trim(GroupID) <> "" Then
            GroupID = "0" & GroupID & "," & "0"
        End If

        ProvinceSel = ""
        ' Only positive province values count. Selecting 7 and 9 gives "-1,7,9", so the IN list
        ' starts with a value no real province matches.
        For i = 0 To ProvinceGroup.Items.Count - 1
            If ProvinceGroup.Items(i).Selected = True Then
                If ProvinceGroup.Items(i).Value > 0 Then
                    ProvinceSel = ProvinceSel & "," & ProvinceGroup.Items(i).Value.ToString
                End If
            End If
        Next
        If Trim(ProvinceSel) <> "" Then
            ProvinceSel = "-1" & ProvinceSel
            StrSQL1 = StrSQL1 & " AND a.MemberProvince IN (" & ProvinceSel & ")"
        End If

        MemberDynamicString = ""

        'Start to perform search process for Dynamic field (Option/Check Box)
        tmpInt = 0
        ' DynamicString(i) is paired by index with the i-th DataType 1 search column in Ordering
        ' order, so the caller's array must follow the same order and be at least as long. Each
        ' filled entry adds an OR'ed (UDDID, OptionID list) condition. A member then passes only
        ' if the count of distinct matched UDDIDs reaches tmpInt, so with two filled fields a
        ' member needs a match in both.
        trs1 = objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " AND b.DataType=1 " & " ORDER BY Ordering", objCnn)
        For i = 0 To trs1.Rows.Count - 1
            If Trim(DynamicString(i)) <> "" Then
                If tmpInt = 0 Then
                    MemberDynamicString = MemberDynamicString & " AND ( (UDDID=" & trs1.Rows(i).Item("UDDID").ToString & " AND OptionID IN (" & DynamicString(i) & ") )"
                Else
                    MemberDynamicString = MemberDynamicString & " OR (UDDID=" & trs1.Rows(i).Item("UDDID").ToString & " AND OptionID IN (" & DynamicString(i) & ") )"
                End If
                tmpInt = tmpInt + 1
            End If
        Next
        If Trim(MemberDynamicString) <> "" Then
            MemberDynamicString = MemberDynamicString & " ) "
            trs = objDB.List("SELECT MemberStaffID AS MemberID, count(DISTINCT UDDID) AS TotalRecord FROM UserDefineValue WHERE MemberOrStaff=1 " & MemberDynamicString & " group by MemberStaffID", objCnn)
            MemberDynamicList = ""
            For i = 0 To trs.Rows.Count - 1
                If trs.Rows(i).Item("TotalRecord") >= tmpInt Then
                    MemberDynamicList = MemberDynamicList & "," & trs.Rows(i).Item("MemberID").ToString
                End If
            Next
            If Trim(MemberDynamicList) <> "" Then
                StrSQL1 = StrSQL1 & " AND a.MemberID IN (0" & MemberDynamicList & ")"
            Else
                ' When no member satisfies all option filters, "0=1" forces an empty result
                ' instead of dropping the filter.
                StrSQL1 = StrSQL1 & " AND 0=1"
            End If
        End If
        ' End performed search process for Dynamic field (Option/Check Box)

        'Start searching process for Dynamic field (Numeric)
        MemberDynamicList = ""
        SearchCode = ""
        SearchCode1 = ""
        tmpInt = 0
        ' Each filled numeric field appends DynamicNumericString(i) straight after "UDVValue", so
        ' the entry must be a comparison fragment. Queries are chained: each one is limited to the
        ' IDs the previous one returned. If the first query returns "0,4,9", the second adds "AND
        ' MemberStaffID IN (0,4,9)". An empty earlier result makes later queries use "0=1".
        trs1 = objDB.List("SELECT * FROM MemberSearchColumn b WHERE b.StaffID=" & StaffID.ToString & " AND b.DataType=2 " & " ORDER BY Ordering", objCnn)
        For i = 0 To trs1.Rows.Count - 1
            If DynamicNumericString(i) <> "" Then
                SearchCode = " AND (UDDID=" & trs1.Rows(i).Item("UDDID").ToString & " AND UDVValue " & DynamicNumericString(i) & ")"
                If MemberDynamicList <> "" Then
                    SearchCode1 = " AND MemberStaffID IN (" & MemberDynamicList & ")"
                ElseIf tmpInt > 0 Then
                    SearchCode1 = " AND 0=1"
                End If
                SearchCode = "select MemberStaffID As MemberID FROM UserDefineValue WHERE MemberOrStaff=1 AND HistoryGroupID=0 " & SearchCode & SearchCode1
                rs = objDB.List(SearchCode, objCnn)
                MemberDynamicList = ""
                For j = 0 To rs.Rows.Count - 1
                    MemberDynamicList = MemberDynamicList & "," & rs.Rows(j).Item("MemberID").ToString
                Next
                If MemberDynamicList <> "" Then
                    MemberDynamicList = "0" & MemberDynamicList
                End If

                tmpInt = tmpInt + 1
            End If
        Next
        ' tmpInt counts the numeric filters used. If any were used, the final chained list becomes
        ' the member filter, and an empty list gives no rows.
        If tmpInt > 0 Then
            If MemberDynamicList <> "" Then
                StrSQL1 = StrSQL1 & " AND a.MemberID IN (" & MemberDynamicList & ")"
            Else
                StrSQL1 = StrSQL1 & " AND 0=1"
            End If
        End If
        'End searching process for Dynamic field (Numeric)

        'Start searching process for Dynamic field (Date field)
        MemberDynamicList = ""
        SearchCode = ""
        SearchCode1 = ""
        tmpInt = 0
        ' Date fields use the same chained intersection as the numeric fields, comparing UDVDate
        ' with the fragment in DynamicDateString(i) for search columns of DataType 3.
        trs1 = objDB.List("SELECT * FROM MemberSearchColumn b WHERE b.StaffID=" & StaffID.ToString & " AND b.DataType=3 " & " ORDER BY Ordering", objCnn)
        For i = 0 To trs1.Rows.Count - 1
            If DynamicDateString(i) <> "" Then
                SearchCode = " AND (UDDID=" & trs1.Rows(i).Item("UDDID").ToString & " AND UDVDate " & DynamicDateString(i) & ")"
                If MemberDynamicList <> "" Then
                    SearchCode1 = " AND MemberStaffID IN (" & MemberDynamicList & ")"
                ElseIf tmpInt > 0 Then
                    SearchCode1 = " AND 0=1"
                End If
                SearchCode = "select MemberStaffID As MemberID FROM UserDefineValue WHERE MemberOrStaff=1 AND HistoryGroupID=0 " & SearchCode & SearchCode1
                trs = objDB.List(SearchCode, objCnn)
                MemberDynamicList = ""
                For j = 0 To trs.Rows.Count - 1
                    MemberDynamicList = MemberDynamicList & "," & trs.Rows(j).Item("MemberID").ToString
                Next
                If MemberDynamicList <> "" Then
                    MemberDynamicList = "0" & MemberDynamicList
                End If

                tmpInt = tmpInt + 1
            End If
        Next
        If tmpInt > 0 Then
            If MemberDynamicList <> "" Then
                StrSQL1 = StrSQL1 & " AND a.MemberID IN (" & MemberDynamicList & ")"
            Else
                StrSQL1 = StrSQL1 & " AND 0=1"
            End If
        End If
        'End searching process for Dynamic field (Date field)

        _BackOfficeSettings = New CPreferences
        ' When the first PropertyInfo row has HeadOrBranch equal to 1, members without an
        ' UpdateDate are left out.
        rsProperty = _BackOfficeSettings.PropertyInfo(1, objCnn)
        If rsProperty.Rows(0).Item("HeadOrBranch") = 1 Then
            StrSQL1 = StrSQL1 & " AND a.UpdateDate is not NULL "
        End If

        ' The text filters are substring LIKE matches. Backslashes are doubled and single quotes
        ' are doubled before trimming, so O'Neil becomes '%O''Neil%'.
        If Trim(MemberCode) <> "" Then
            StrSQL1 = StrSQL1 & " AND a.MemberCode LIKE '%" & Trim(Replace(Replace(MemberCode, "\", "\\"), "'", "''")) & "%'"
        End If
        If Trim(MemberFirstName) <> "" Then
            StrSQL1 = StrSQL1 & " AND a.MemberFirstName LIKE '%" & Trim(Replace(Replace(MemberFirstName, "\", "\\"), "'", "''")) & "%'"
        End If
        If Trim(MemberLastName) <> "" Then
            StrSQL1 = StrSQL1 & " AND a.MemberLastName LIKE '%" & Trim(Replace(Replace(MemberLastName, "\", "\\"), "'", "''")) & "%'"
        End If
        If Trim(MemberTelephone) <> "" Then
            StrSQL1 = StrSQL1 & " AND a.MemberTelephone LIKE '%" & Trim(Replace(Replace(MemberTelephone, "\", "\\"), "'", "''")) & "%'"
        End If
        If Trim(MemberMobile) <> "" Then
            StrSQL1 = StrSQL1 & " AND a.MemberMobile LIKE '%" & Trim(Replace(Replace(MemberMobile, "\", "\\"), "'", "''")) & "%'"
        End If
        If Trim(MemberCity) <> "" Then
            StrSQL1 = StrSQL1 & " AND a.MemberCity LIKE '%" & Trim(Replace(Replace(MemberCity, "\", "\\"), "'", "''")) & "%'"
        End If
        If LangID > 0 Then
            StrSQL1 = StrSQL1 & " AND (p.LangID=" & LangID.ToString & " OR p.LangID is NULL)"
        End If

        If GenderValue <> 0 Then
            StrSQL1 = StrSQL1 & " AND a.MemberGender=" & GenderValue.ToString
        End If
        If Trim(GroupID) <> "" Then
            ' No group clause is added when "-1" was among the selected groups. The group filter
            ' then depends only on the fixed b.MemberGroupID>1 condition.
            If GroupID.IndexOf(",-1,") = -1 Then
                StrSQL1 = StrSQL1 & " AND a.MemberGroupID IN (" & GroupID & ")"
            End If
        End If

        ' DateString wraps today's date in the ODBC escape form { d 'yyyy-MM-dd' } for the
        ' not-expired test below.
        StrDate = Date.Now.ToString("yyyy-MM-dd", nfi)
        DateString = "{ d '" & StrDate & "' }"
        ' The cutoff is today plus ExpireRange+1 days, passed through FormatDate, which drops the
        ' time. With ExpireRange 30, members whose expiration falls before day 31 are included,
        ' which also covers members already expired, because there is no lower bound.
        If ExpireRange > 0 Then
            tmpDate1 = DateAdd("d", ExpireRange + 1, Date.Now)
            StrDate = DateTimeUtil.FormatDate(Day(tmpDate1), Month(tmpDate1), Year(tmpDate1))
            StrSQL1 = StrSQL1 & " AND ( (a.MemberExpiration is not NULL AND a.MemberExpiration < " & StrDate & "))"
        End If

        If OnlyNotExpire = True Then
            StrSQL1 = StrSQL1 & " AND ( (a.MemberExpiration is not NULL AND a.MemberExpiration >= " & DateString & ") Or a.MemberExpiration is NULL)"
        End If

        ' The age filter works by birth year, not exact birthday. In current year Y, FromAge 20
        ' and ToAge 30 keep birthdays from 1 January of Y-30 up to, but not including, 1 January
        ' of Y-19, which means birth years Y-30 through Y-20.
        If AgeSel = 1 Then      'age selected
            If IsNumeric(FromAge) And IsNumeric(ToAge) Then
                tmpDate1 = New DateTime(Year(Date.Now), 1, 1, 0, 0, 0)
                tmpDate2 = New DateTime(Year(Date.Now), 1, 1, 0, 0, 0)
                tmpFromAge = 1 - CInt(FromAge)
                tmpToAge = 0 - CInt(ToAge)
                tmpDate1 = DateAdd("yyyy", tmpFromAge, tmpDate1)
                tmpDate2 = DateAdd("yyyy", tmpToAge, tmpDate2)
                Exclude1 = DateTimeUtil.FormatDate(Day(tmpDate1), Month(tmpDate1), Year(tmpDate1))
                Exclude2 = DateTimeUtil.FormatDate(Day(tmpDate2), Month(tmpDate2), Year(tmpDate2))
                ' FormatDate signals failure by returning "InvalidDate". If either bound fails,
                ' the age clause is skipped instead of adding a broken condition.
                If Trim(Exclude1) <> "InvalidDate" And Trim(Exclude2) <> "InvalidDate" Then
                    StrSQL1 = StrSQL1 & " AND (a.MemberBirthDay >= " & Exclude2 & " AND a.MemberBirthDay < " & Exclude1 & ")"
                End If
            End If
        ElseIf AgeSel = 2 Then      'Month / Year
            ' Month and year are independent. Either can be given alone, and both must be numeric
            ' to be used.
            If IsNumeric(SelMonth) Then
                StrSQL1 = StrSQL1 & " AND MONTH(a.MemberBirthDay)=" & SelMonth
            End If
            If IsNumeric(SelYear) Then
                StrSQL1 = StrSQL1 & " AND YEAR(a.MemberBirthDay)=" & SelYear
            End If
        ElseIf AgeSel = 3 Then      'From Date To Date
            ' The full range runs from the first day of month1/year1 up to, but not including, the
            ' first day of the month after month2/year2. Month 3 of Y1 to month 5 of Y2 becomes >=
            ' 1 March Y1 and < 1 June Y2. With only months, or only years, an inclusive MONTH() or
            ' YEAR() range is used instead.
            If IsNumeric(SelMonth1) And IsNumeric(SelMonth2) And IsNumeric(SelYear1) And IsNumeric(SelYear2) Then
                tmpDate1 = New DateTime(SelYear1, SelMonth1, 1, 0, 0, 0)
                tmpDate2 = New DateTime(SelYear2, SelMonth2, 1, 0, 0, 0)
                tmpDate2 = DateAdd("m", 1, tmpDate2)
                Exclude1 = DateTimeUtil.FormatDate(Day(tmpDate1), Month(tmpDate1), Year(tmpDate1))
                Exclude2 = DateTimeUtil.FormatDate(Day(tmpDate2), Month(tmpDate2), Year(tmpDate2))
                If Trim(Exclude1) <> "InvalidDate" And Trim(Exclude2) <> "InvalidDate" Then
                    StrSQL1 = StrSQL1 & " AND (a.MemberBirthDay >= " & Exclude1 & " AND a.MemberBirthDay < " & Exclude2 & ")"
                End If
            ElseIf IsNumeric(SelMonth1) And IsNumeric(SelMonth2) Then
                StrSQL1 = StrSQL1 & " AND ( MONTH(a.MemberBirthDay)>=" & SelMonth1 & " AND MONTH(a.MemberBirthDay)<=" & SelMonth2 & ")"
            ElseIf IsNumeric(SelYear1) And IsNumeric(SelYear2) Then
                StrSQL1 = StrSQL1 & " AND ( YEAR(a.MemberBirthDay)>=" & SelYear1 & " AND YEAR(a.MemberBirthDay)<=" & SelYear2 & ")"
            End If
        End If

        ' If no filter was added at all and "-1" was not selected as a group, "0=1" makes the
        ' search return no members instead of the whole table.
        If Trim(StrSQL1) = "" And GroupID.IndexOf(",-1,") = -1 Then
            StrSQL1 = " And 0=1"
        End If

        strSQL = "SELECT " & CodeOrder & ",a.*,b.*,p.ProvinceName FROM Members a LEFT OUTER JOIN MemberGroup b ON a.MemberGroupID=b.MemberGroupID LEFT OUTER JOIN Provinces p ON a.MemberProvince=p.ProvinceID WHERE a.Deleted=0 AND b.Deleted=0 AND b.MemberGroupID>1 " & StrSQL1 & " " & OrderByParam

        rs = objDB.List(strSQL, objCnn)

        ' The "-1" prefix means MemberIDList is "-1" when nothing is found, which can still be
        ' used inside IN (...).
        MemberIDList = ""
        For i = 0 To rs.Rows.Count - 1
            MemberIDList = MemberIDList & "," & rs.Rows(i).Item("MemberID").ToString
        Next
        MemberIDList = "-1" & MemberIDList
        Return rs

    End Function

    '****************************************
    Public Function UDDForDynamic(ByVal StaffID As Integer, ByVal DataType As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim rs As DataTable
        Dim i As Integer
        Dim UDDID As String
        Dim TypeList As String

        ' Returns user-defined fields of one type that this staff member has not yet chosen as
        ' search columns under any DataType. The loop builds ",5,8", Right then removes the
        ' leading comma to give "5,8", and with no chosen fields UDDID becomes "0" so that NOT IN
        ' (0) stays valid SQL.
        rs = objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.Deleted=0 AND a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " ORDER BY Ordering", objCnn)
        For i = 0 To rs.Rows.Count - 1
            UDDID = UDDID & "," & rs.Rows(i).Item("UDDID").ToString
        Next
        If Trim(UDDID) = "," Or Trim(UDDID) = "" Then
            UDDID = "0"
        Else
            UDDID = Right(UDDID, Len(UDDID) - 1) 'trim the first comma
        End If


        'only get Option/Check Box, Number, Currency, Decimal and Date field
        TypeList = "3,4"
        ' DataType 2 lists type 2 fields and DataType 3 lists type 5 fields. Any other value,
        ' including DataType 1 used for the option filters in SearchMember, lists types 3 and 4.
        If DataType = 2 Then
            TypeList = "2"
        ElseIf DataType = 3 Then
            TypeList = "5"
        End If
        Return objDB.List("SELECT * FROM UserDefineData WHERE Deleted=0 AND UDDTypeID IN (" & TypeList & ") AND UDDPropID IN (1,3) AND UDDID NOT IN (" & UDDID & ") ORDER BY UDDName", objCnn)

    End Function

    ''' <summary>
    ''' Returns a field's options ordered by name. Their OptionID values make up the comma lists
    ''' SearchMember expects in DynamicString.
    ''' </summary>
    Public Function UDDOption(ByVal UDDID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Return objDB.List("SELECT * FROM UserDefineOption WHERE UDDID=" & UDDID.ToString & " ORDER BY OptionName", objCnn)
    End Function

    Public Function SelUDDForDynamic(ByVal StaffID As Integer, ByVal DataType As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        ' Returns a staff member's chosen columns of one DataType in Ordering order. SearchMember
        ' uses this order to pair search columns with the entries of its filter arrays.
        Return objDB.List("SELECT a.* FROM UserDefineData a, MemberSearchColumn b WHERE a.Deleted=0 AND a.UDDID=b.UDDID AND b.StaffID=" & StaffID.ToString & " AND DataType=" & DataType.ToString & " ORDER BY Ordering", objCnn)
    End Function

    ''' <summary>
    ''' Adds a column only if this staff/UDDID pair is not already present under any DataType. The
    ''' new row gets Ordering 100 so it sorts after the renumbered 1..n rows, and the loop then
    ''' renumbers that DataType's rows: 1,2,3,100 becomes 1,2,3,4. Always returns True.
    ''' </summary>
    Public Function AddUDDForDynamic(ByVal StaffID As Integer, ByVal DataType As Integer, ByVal UDDID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim rs As DataTable
        Dim i, SetOrdering As Integer

        rs = objDB.List("SELECT * FROM MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND UDDID=" & UDDID.ToString, objCnn)

        'Check did the record exist or not
        If rs.Rows.Count = 0 Then
            objDB.sqlExecute("insert into MemberSearchColumn (StaffID,DataType,UDDID,Ordering) values (" & StaffID.ToString & "," & DataType.ToString & "," & UDDID.ToString & ",100)", objCnn)
            rs = objDB.List("select * from MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND DataType=" & DataType.ToString & " order by ordering", objCnn)
            For i = 0 To rs.Rows.Count - 1
                SetOrdering = i + 1
                objDB.sqlExecute("update MemberSearchColumn set Ordering=" & SetOrdering.ToString & " where StaffID=" & rs.Rows(i).Item("StaffID").ToString & " AND UDDID=" & rs.Rows(i).Item("UDDID").ToString, objCnn)
            Next
        End If
        Return True

    End Function

    ''' <summary>
    ''' Deletes the staff/UDDID pair and then renumbers the remaining rows of the given DataType to
    ''' close the gap, so 1,3,4 becomes 1,2,3. Always returns True, even when nothing was deleted.
    ''' </summary>
    Public Function DelUDDForDynamic(ByVal StaffID As Integer, ByVal DataType As Integer, ByVal UDDID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim rs As DataTable
        Dim i, SetOrdering As Integer

        objDB.sqlExecute("DELETE FROM MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND UDDID=" & UDDID.ToString, objCnn)

        rs = objDB.List("select * from MemberSearchColumn WHERE StaffID=" & StaffID.ToString & " AND DataType=" & DataType.ToString & " order by ordering", objCnn)
        For i = 0 To rs.Rows.Count - 1
            SetOrdering = i + 1
            objDB.sqlExecute("update MemberSearchColumn set Ordering=" & SetOrdering.ToString & " where StaffID=" & rs.Rows(i).Item("StaffID").ToString & " AND UDDID=" & rs.Rows(i).Item("UDDID").ToString, objCnn)
        Next
        Return True

    End Function

End Class
