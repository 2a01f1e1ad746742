' The page's jobs through the served site, on tests/data.sql
Public Class PageTests
    ''' <summary>
    ''' English (LangID 2), staff 1 and role 1 are the defaults most tests open the page with.
    ''' </summary>
    Private Const Query As String = "LangID=2&StaffID=1&StaffRoleID=1&InvenID=1"
    ''' <summary>
    ''' Expected dates are computed from today at run time, like the page's own defaults.
    ''' </summary>
    Private ReadOnly d0 As Date = Date.Today

    Private Function Search(page As SitePage, dateFrom As Date, dateTo As Date, ParamArray fields As String()) As String
        ' Posts the date fields for the range, btnSearch as the event target and the caller's
        ' extra name and value pairs, and returns the response body.
        Return page.Post(SitePage.Dates(dateFrom, dateTo).Concat({"__EVENTTARGET", "btnSearch"}).Concat(fields).ToArray)
    End Function

    <Fact>
    Public Sub OpenShowsLabelsDatesGroupsInventoriesAndEmptyTable()
        Dim page As New SitePage(Query)
        Assert.Contains(">Search</button>", page.Html)
        Assert.Contains("<span id=""lblInventoryGroup"">Inventory group</span>", page.Html)
        ' The RdoDocs day list opens on day 1, while the RdoDues day list opens on today's day.
        Assert.Matches("RdoDocs_DdlDay"">\s*<option selected=""selected"" value=""1"">", page.Html)
        Assert.Contains("<option selected=""selected"" value=""" & d0.Day & """>" & d0.Day & "</option>", Regex.Match(page.Html, "RdoDues_DdlDay.*?</select>", RegexOptions.Singleline).Value)
        Assert.Contains(">Main stores</label>", page.Html)
        Assert.Contains(">Branch two</label>", page.Html)
        ' Before any search, the result table is rendered with an empty body.
        Assert.Contains("<tbody></tbody>", page.Inner("responseText"))
        Assert.Contains("<div>Somchai  Jaidee</div>", page.Html)
    End Sub

    <Fact>
    Public Sub OpenFollowsLanguageRoleAndDateLists()
        Dim thai As New SitePage("LangID=1&StaffID=1&StaffRoleID=1&InvenID=1")
        Assert.Contains(">ค้นหา</button>", thai.Html)
        ' In Thai the year option shows the year plus 543 while its value stays Gregorian. Month
        ' options carry their number as value.
        Assert.Contains("<option selected=""selected"" value=""" & d0.Year & """>" & (d0.Year + 543) & "</option>", thai.Html)
        Assert.Contains("<option value=""2"">กุมภาพันธ์</option>", thai.Html)
        ' An unknown LangID is expected to show the Thai label text.
        Dim unknownLang As New SitePage("LangID=3&StaffID=1&StaffRoleID=1&InvenID=1")
        Assert.Contains("<span id=""lblInventoryGroup"">กลุ่มคลัง</span>", unknownLang.Html)
        ' Role 2 is offered only Branch one, and under role 1 the Old store inventory is never
        ' offered.
        Dim role2 As New SitePage("LangID=2&StaffID=1&StaffRoleID=2&InvenID=1")
        Assert.Contains(">Branch one</label>", role2.Html)
        Assert.DoesNotContain("Main stores", role2.Html)
        Assert.DoesNotContain("Branch two", role2.Html)
        Assert.DoesNotContain("Old store", New SitePage(Query).Html)
    End Sub

    <Fact>
    Public Sub TickingGroupsReloadsTheirInventoriesAndKeepsTicks()
        Dim page As New SitePage(Query)
        ' Posting group checkbox 1 ticked with value 2 reloads the inventory list from that group
        ' and keeps the posted inventory ticks; select-all is ticked with them.
        page.Post("__EVENTTARGET", "chkbInventoryGroup$1", "chkbInventoryGroup$1", "2", "chkbInventory$1", "2", "chkbInventory$2", "3")
        Assert.DoesNotContain("Head office", page.Html)
        Assert.Contains("name=""chkbInventory$0"" checked=""checked"" value=""2""", page.Html)
        Assert.Contains("name=""chkbInventory$1"" checked=""checked"" value=""3""", page.Html)
        Assert.Contains("name=""chkSelectAllInventory"" checked=""checked""", page.Html)
        ' Posting again without any ticked group leaves no inventory checkboxes.
        page.Post("__EVENTTARGET", "chkbInventoryGroup$1")
        Assert.DoesNotContain("chkbInventory$", page.Html)
    End Sub

    <Fact>
    Public Sub StaffInfoShowsNameOrNothing()
        Assert.Contains("<div>Somchai  Jaidee</div>", New SitePage(Query).Html)
        ' StaffID 99 has no staff row, so StaffInfo returns False and the name block stays empty.
        Assert.Contains("<div></div>", New SitePage("LangID=2&StaffID=99&StaffRoleID=1&InvenID=1").Html)
    End Sub

    <Fact>
    Public Sub SearchShowsWeeklyReport()
        Dim page As New SitePage(Query & "&ID=15301")
        ' Inventories 1 and 2 are ticked over the last seven days, and the heading names both in
        ' tick order.
        Search(page, d0.AddDays(-7), d0, "chkbInventory$0", "1", "chkbInventory$1", "2")
        Dim today As String = d0.ToString("dd MMMM yyyy", Globalization.CultureInfo.GetCultureInfo("en-US"))
        Assert.Equal("<b>Stock card compared with weekly stock count from " & today & " to " & today & " inventory Head office, Branch one</b>", page.Inner("ResultSearchText"))
        Assert.Matches("^Created on \d\d/\d\d/\d{4} \d\d:\d\d:\d\d$", page.Inner("lblCreateReportDate"))
        Dim table As String = page.Inner("responseText")
        ' The count column heading carries the count date, today.
        Assert.Contains(">Stock count (" & d0.ToString("dd/MM/yyyy") & ") </th>", table)
        Assert.Contains("<b>Group :Food</b></td></tr><tr class=""row0"" ><td style=""text-align:left;"" colspan=""22""><b>Dept :Meat</b>", table)
        Assert.Contains(">M001</td>", table)
        Dim pork As String = Regex.Replace(Regex.Match(table, "M001.*?</tr>").Value, "<[^>]*>", " ")
        ' Head office's block matches the ReportTests figures for M001 at today's count (18
        ' expected, 16 counted, -40 %), and Branch one's block follows.
        Assert.Matches("^M001\s+Pork\s+kg\s+5.00\s+0.00\s+5.00\s+0.00\s+18.00\s+16.00\s+-2.00\s+-40.00\s+-40.00\s+7.00\s+0.00\s+0.00\s+0.00\s+10.00\s+9.00\s+-1.00\s+0.00\s+0.00\s+$", pork)
    End Sub

    <Fact>
    Public Sub SearchShowsSummaryAndShortReports()
        Dim page As New SitePage(Query & "&ID=1")
        ' Only inventory 1, with the short report option, which drops stock card columns such as
        ' In stock.
        Search(page, d0.AddDays(-7), d0, "chkbInventory$0", "1", "chkDisplayShortReport", "on")
        Assert.StartsWith("<b>Summary of stock card compared with stock count from " & d0.AddDays(-7).ToString("dd MMMM yyyy", Globalization.CultureInfo.GetCultureInfo("en-US")), page.Inner("ResultSearchText"))
        Dim table As String = page.Inner("responseText")
        Assert.DoesNotContain(">In stock</th>", table)
        Dim pork As String = Regex.Replace(Regex.Match(table, d0.AddDays(-7).ToString("dd/MM/yyyy") & "</td><td style=""text-align:left;"">M001.*?</tr>").Value, "<[^>]*>", " ")
        ' The row of the count seven days ago keeps only the two percentages, 10.00 and 8.33, the
        ' same as in ReportTests.
        Assert.Matches("^\S+\s+M001\s+Pork\s+kg\s+10.00\s+8.33\s+$", pork)
        Assert.Contains(d0.ToString("dd/MM/yyyy") & "</td><td style=""text-align:left;"">M001", table)
    End Sub

    <Fact>
    Public Sub SearchShowsNoReportForHarmlessMistakes()
        Dim page As New SitePage(Query)
        ' With no inventory ticked, no report heading is produced.
        Search(page, d0.AddDays(-7), d0)
        Assert.Equal("", page.Inner("ResultSearchText"))
        ' A range two years back has no count, which gives the report's own message.
        Search(page, d0.AddYears(-2), d0.AddYears(-2), "chkbInventory$0", "1")
        Assert.Equal("There is no stock count of these inventories between the dates.", page.Inner("msgResponse"))
        Using objCnn As MySqlConnection = ReportTests.Connect()
            Dim errorCount As New MySqlCommand("SELECT COUNT(*) FROM errorlog", objCnn)
            Dim before As Long = errorCount.ExecuteScalar
            ' Day 31 with month 2 is not a date. The failure adds exactly one errorlog row, and no
            ' report is shown.
            page.Post("__EVENTTARGET", "btnSearch", "chkbInventory$0", "1", "RdoDocs_DdlDay", "31", "RdoDocs_DdlMonth", "2")
            Assert.Equal(before + 1, CLng(errorCount.ExecuteScalar))
        End Using
        Assert.Equal("", page.Inner("ResultSearchText"))
    End Sub

    <Fact>
    Public Sub PagePostShowsReportForItsList()
        ' Html is emptied so the post carries no earlier form fields; ddlDisplay and
        ' selInventoryID alone choose the report.
        Dim page As New SitePage(Query & "&ID=15301") With {.Html = ""}
        page.Post("ddlDisplay", "1", "selInventoryID", "2, 1")
        ' The heading lists the inventories in the posted order, 2 before 1.
        Assert.EndsWith("inventory Branch one, Head office</b>", page.Inner("ResultSearchText"))
        Assert.Contains(">M001</td>", page.Inner("responseText"))
        page.Html = ""
        ' A list with a non-numeric id gives no report heading.
        page.Post("ddlDisplay", "1", "selInventoryID", "1, x")
        Assert.Equal("", page.Inner("ResultSearchText"))
    End Sub

    <Fact>
    Public Sub ExportAfterSearchSendsTheShownReport()
        Dim page As New SitePage(Query & "&ID=15301")
        Search(page, d0.AddDays(-7), d0, "chkbInventory$0", "1", "chkbInventory$1", "2")
        Dim header As String = page.Inner("ResultSearchText"), table As String = page.Inner("responseText")
        ' The export's first and last cells hold exactly the heading and table shown by the
        ' search.
        Dim file As String = page.Post("__EVENTTARGET", "btnExportExcel")
        ' The file name ends in a twelve-digit stamp and .xls.
        Assert.Matches("^attachment; filename=GHCompareStockCardWeeklyStockCount_\d{12}\.xls$", page.Response.Content.Headers.GetValues("Content-Disposition").Single)
        Assert.StartsWith("<table><tr><td align=""center"">" & header & "</td></tr><tr><td align=""left"">Created on ", file)
        Assert.EndsWith("<td>" & table & "</td></tr></table>", file)
    End Sub

    <Fact>
    Public Sub ExportWithoutSearchComputesTheReport()
        Dim page As New SitePage(Query & "&ID=15301")
        ' Dates and ticks are posted with the export itself, so the report is computed without a
        ' prior search.
        Dim file As String = page.Post(SitePage.Dates(d0.AddDays(-7), d0).Concat({"__EVENTTARGET", "btnExportExcel", "chkbInventory$0", "1"}).ToArray)
        Assert.StartsWith("<table><tr><td align=""center""><b>Stock card compared with weekly stock count from ", file)
        Dim pork As String = Regex.Replace(Regex.Match(file, "M001.*?</tr>").Value, "<[^>]*>", " ")
        ' Only one inventory is ticked, so the M001 row ends after Head office's figures.
        Assert.Matches("^M001\s+Pork\s+kg\s+5.00\s+0.00\s+5.00\s+0.00\s+18.00\s+16.00\s+-2.00\s+-40.00\s+-40.00\s+$", pork)
        Assert.EndsWith("</tfoot></table></td></tr></table>", file)
    End Sub
End Class
