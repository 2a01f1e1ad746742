Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI.WebControls
Imports POSMySQL
Imports pRoMiSeLanguage
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports MySql.Data.MySqlClient
Imports POSInventoryPOROModule.POSInventoryPOROModule
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Text
Imports POSMySQL.POSControl
Imports System.Globalization
Imports POSDBSQLFront.POSUtilSQL
Imports System.Web.SessionState
Imports POSInventoryStockCardModule

''' <summary>
''' Page that compares stock card movements with stock counts for the inventories ticked on the
''' form, over a chosen date range. It shows the result as an HTML table or streams it as a
''' spreadsheet download. Between postbacks it keeps the chosen inventory IDs in the hidden field
''' selInventoryID. It keeps the last on-screen report markup in
''' Session("GHCompareStockCardResult"), which the export reuses when that value is not empty.
''' </summary>
Public Class Inventory_Stock
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Holds the comma-separated inventory IDs chosen at the last search or export. Page_Load reads
    ''' it back from the posted form when a page number is posted, so the report can be rebuilt
    ''' without reading the checkboxes again.
    ''' </summary>
    Protected WithEvents selInventoryID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lh1 As System.Web.UI.WebControls.Label
    Protected WithEvents lh2 As System.Web.UI.WebControls.Label
    Protected WithEvents lh3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblStockCardHeader As System.Web.UI.WebControls.Label
    Protected WithEvents lblStockCountHeader As System.Web.UI.WebControls.Label
    Protected WithEvents lblInStockAmount As System.Web.UI.WebControls.Label
    Protected WithEvents lblCountAmount As System.Web.UI.WebControls.Label
    Protected WithEvents lblDiffCountAmount As System.Web.UI.WebControls.Label
    Protected WithEvents lblComparePercent As System.Web.UI.WebControls.Label
    Protected WithEvents lblCompareStockAndSalePercent As System.Web.UI.WebControls.Label
    Protected WithEvents lblCompareWasteAndSalePercent As System.Web.UI.WebControls.Label
    Protected WithEvents lblStockCountNote As System.Web.UI.WebControls.Label
    Protected WithEvents lblStockCountDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblInventoryGroup As System.Web.UI.WebControls.Label
    Protected WithEvents chkbInventoryGroup As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents chkInvGroup As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlInventoryGroup As System.Web.UI.WebControls.Panel
    Protected WithEvents lb2 As System.Web.UI.WebControls.Label
    Protected WithEvents chkSelectAllInventory As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkbInventory As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlInventory As System.Web.UI.WebControls.Panel
    Protected WithEvents lb7 As System.Web.UI.WebControls.Label
    Protected WithEvents RdoDocs_DdlDay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDocs_DdlMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDocs_DdlYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lb8 As System.Web.UI.WebControls.Label
    Protected WithEvents RdoDues_DdlDay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDues_DdlMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDues_DdlYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator4 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator5 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator6 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents chkDisplayShortReport As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnSearch As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnExportExcel As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents xButton As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ResultSearchText As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblCreateReportDate As System.Web.UI.WebControls.Label
    Protected WithEvents responseText As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents msgResponse As System.Web.UI.WebControls.Label
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Shared database helper and connection. Page_Load opens the connection before anything else
    ''' runs, every query in the class goes through it, and Page_Unload closes it.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim objCnn As New MySqlConnection
    Private docData As POSInventoryPOROModule.Document_Data
    Dim xUtilsFunc As New POSMySQL.POSControl.UtilityFunction
    Dim formatObject As New POSMySQL.POSControl.FormatClass
    Private Zero As Decimal = 0.0

    Private objInv As POSInventoryPOROModule.POSInventoryPOROModule

    Enum FocusControl
        Initail = -1
        Code = 0
        Amount = 1
        Price = 2
        Unit = 3
        Discount = 4
        isDiscount = 5
        VAT = 6
    End Enum

    ''' <summary>
    ''' Each of the language, staff and role IDs below keeps its default of 2 unless the query
    ''' string supplies a numeric value.
    ''' </summary>
    Dim InvC As CultureInfo
    Dim InvId As Integer = 1
    Dim toInvID As Integer = 0
    Dim langID As Integer = 2
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2

    ''' <summary>
    ''' Set once per request in Page_Load: False only when the query string ID is 15301, True
    ''' otherwise, including when ID is missing. It chooses the title text, whether the first column
    ''' shows a count date or a row number, whether blank separator rows go between materials, and
    ''' whether count dates are added to the stock count headers.
    ''' </summary>
    Private IsForSummaryCompareReport As Boolean

    ''' <summary>
    ''' Holds only the most recently loaded language section. Each ListLangInfo call replaces it, so
    ''' code that reads it by index must first load the section it expects.
    ''' </summary>
    Public ListLangData As New List(Of Language_Data)
    ''' <summary>
    ''' Query-string tail carrying the effective language, staff, role and inventory values, built
    ''' in Page_Load after the overrides are applied.
    ''' </summary>
    Public pms_url As String = ""
    Public msgSave As String = ""
    Public msgApprove As String = ""
    Public msgCancel As String = ""
    Public msgDelete As String = ""
    Dim DocumentTypeID As Integer = 0
    ''' <summary>
    ''' Set to 0 when InvenID is 1 and to 1 for any other InvenID.
    ''' </summary>
    Dim headHQOrBranch As Integer = 0
    Dim checkConHQ As Boolean = True

    Private objDBHQ As New POSMySQL.POSControl.CDBUtil
    Private objCnnHQ As New MySqlConnection
    Dim ReceiveSetting As New ClsWebInventory.PropertyValue_Data
    Dim IPServer As String = ""
    Dim DBName As String = ""

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As System.Web.HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property


#Region "HandlerPage..."
    ''' <summary>
    ''' Runs on every request, including the postback that precedes a button handler. It opens the
    ''' connection first because the language, format and module setup below all query through
    ''' objCnn.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        objCnn = objDB.EstablishConnection

        ' The And here does not short-circuit, but IsNumeric on a missing value returns False, so
        ' a missing parameter still leaves the default in place.
        If (Request.QueryString("LangID") IsNot Nothing And IsNumeric(Request.QueryString("LangID"))) Then
            langID = Request.QueryString("LangID")
        End If
        If (Request.QueryString("StaffID") IsNot Nothing And IsNumeric(Request.QueryString("StaffID"))) Then
            staffID = Request.QueryString("StaffID")
        End If
        If (Request.QueryString("StaffRoleID") IsNot Nothing And IsNumeric(Request.QueryString("StaffRoleID"))) Then
            staffRoleID = Request.QueryString("StaffRoleID")
        End If

        ' Built after the three overrides, so the links carry the values actually in use. InvenID
        ' is copied exactly as received.
        pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID")

        Dim errMsg As String = ""
        Dim listShop As New List(Of ClsWebInventory.Shop_Data)
        ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, listShop, errMsg)

        ' InvenID is converted with no numeric check, unlike the other parameters, so the page
        ' needs a numeric InvenID on every request.
        InvId = CInt(Request.QueryString("InvenID"))

        If (Request.QueryString("InvenID") = 1) Then
            headHQOrBranch = 0
        Else
            headHQOrBranch = 1
        End If

        Dim ID As Integer = 0
        If (Request.QueryString("ID") IsNot Nothing And IsNumeric(Request.QueryString("ID"))) Then
            ID = CInt(Request.QueryString("ID"))
        End If
        ' A missing or non-numeric ID leaves ID at 0, which selects summary mode, the same as any
        ' other value except 15301.
        If (ID = 15301) Then
            IsForSummaryCompareReport = False
        Else
            IsForSummaryCompareReport = True
        End If

        docData = New POSInventoryPOROModule.Document_Data
        ' The module object is built with the effective staff, inventory and language values
        ' worked out above.
        objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)

        ReceiveSetting = ClsWebInventory.Shops.GetPropertyValue(objDB, objCnn)

        ' SetLanguage must run before PrepareColumns and the report builders, because their
        ' headers copy the label texts it sets.
        SetLanguage()
        xUtilsFunc.FormatParam(formatObject, langID, objCnn)

        InvC = New CultureInfo("en-US")

        ' First load only: fill the date dropdowns and select a default range from the first of
        ' the current month to today. On postbacks the user's selections come back with the form
        ' instead.
        If (Me.Page.IsPostBack = False) Then
            ShowYear(0)
            RdoDocs_DdlYear.SelectedValue = Now.Year
            ShowDueYear()
            RdoDues_DdlYear.SelectedValue = Now.Year
            ShowMonth(0)
            RdoDocs_DdlMonth.SelectedValue = Now.Month
            ShowDueMonth()
            RdoDues_DdlMonth.SelectedValue = Now.Month
            ShowDay(0)
            RdoDocs_DdlDay.SelectedValue = 1
            ShowDueDay()
            RdoDues_DdlDay.SelectedValue = Now.Day

            ' Fills the group checkboxes, then the inventory checkboxes for all groups, with
            ' nothing ticked.
            LoadInventoryGroup()

            ' Shows an empty table with just the column headings. It also clears the cached result
            ' so an export before any search builds its data fresh.
            PrepareColumns()
            Session("GHCompareStockCardResult") = ""
        End If

        ' A numeric ddlDisplay in the posted form means a page number was submitted. The report is
        ' rebuilt for the IDs saved in the hidden field, using the current date and display
        ' choices.
        If (Request.Form("ddlDisplay") IsNot Nothing AndAlso IsNumeric(Request.Form("ddlDisplay"))) Then
            Dim selInvID As String = ""

            ' An empty result means the saved list was missing or had a bad entry, and no report
            ' is built.
            selInvID = ParseInventoryIDList(Request.Form("selInventoryID"))
            If (selInvID <> "") Then
                CompareStockCardStockCountData(selInvID, RdoDocs_DdlDay.SelectedValue, RdoDocs_DdlMonth.SelectedValue, RdoDocs_DdlYear.SelectedValue,
                                          RdoDues_DdlDay.SelectedValue, RdoDues_DdlMonth.SelectedValue, RdoDues_DdlYear.SelectedValue, langID, chkDisplayShortReport.Checked)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Normalises a comma-separated ID list to invariant integers joined by ", ". For example, "3,5
    ''' , 7" becomes "3, 5, 7". Any part that is not an integer rejects the whole list and returns
    ''' "". An empty string also returns "", because it splits into one empty part, and so does "3,"
    ''' because of its trailing empty part. A leading sign is accepted, so "-1" passes through.
    ''' </summary>
    Private Function ParseInventoryIDList(idList As String) As String
        If (idList Is Nothing) Then Return ""
        Dim ids As New List(Of String)
        For Each part As String In idList.Split(","c)
            Dim value As Integer
            If (Integer.TryParse(part.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) = False) Then
                Return ""
            End If
            ids.Add(value.ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(", ", ids)
    End Function

    ''' <summary>
    ''' Loads UI texts from Resources\Language02.xml for the current language. Section 1 gives the
    ''' button captions, section 2 the filter labels and section 3 the column headings, each read by
    ''' position in the returned list. Any failure, such as a missing file or a short list, is
    ''' swallowed, and the markup's own texts stay.
    ''' </summary>
    Public Sub SetLanguage()
        Try
            Dim xFile As String = "Language02.xml"
            Dim PathXML As String = Request.PhysicalApplicationPath
            PathXML += "\Resources\"
            PathXML += xFile

            ListLangData = ListLangInfo(10012, 1, -1, langID, PathXML)
            btnSearch.InnerText = ListLangData(0).Lang
            btnExportExcel.InnerText = ListLangData(1).Lang

            ListLangData = ListLangInfo(10012, 2, -1, langID, PathXML)
            lb2.Text = ListLangData(1).Lang
            lb7.Text = ListLangData(6).Lang
            lb8.Text = ListLangData(7).Lang
            ' GetLangText is given an index and a fallback text, so labels stored beyond the usual
            ' entries still get a caption when the entry is absent.
            lblInventoryGroup.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 28, "กลุ่มคลัง")

            ' Section 3 is loaded last, so after this method ListLangData holds the heading texts,
            ' not the section 2 texts the report header needs.
            ListLangData = ListLangInfo(10012, 3, -1, langID, PathXML)
            lh1.Text = ListLangData(0).Lang
            lh2.Text = ListLangData(1).Lang
            lh3.Text = ListLangData(2).Lang
            ' The two leading spaces separate the caption from the checkbox.
            chkDisplayShortReport.Text = "  " & ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 29, "รายงานแบบย่อ")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills the from-year dropdown. Passing 0 adds every year the helper returns. Any other value
    ''' adds only the matching year, so the list stays empty if no year matches.
    ''' </summary>
    Sub ShowYear(selYear As Integer)
        RdoDocs_DdlYear.Items.Clear()
        Dim ls_year As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, 3)
        If (ls_year.Count > 0) Then
            If (selYear = 0) Then
                For i As Integer = 0 To ls_year.Count - 1
                    Dim item As New ListItem
                    item.Text = ls_year(i).Text
                    item.Value = ls_year(i).Value
                    RdoDocs_DdlYear.Items.Add(item)
                Next
            Else
                For i As Integer = 0 To ls_year.Count - 1
                    If (selYear = ls_year(i).Value) Then
                        Dim item As New ListItem
                        item.Text = ls_year(i).Text
                        item.Value = ls_year(i).Value
                        RdoDocs_DdlYear.Items.Add(item)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the to-year dropdown with the full year list from the same source as ShowYear, without
    ''' filtering.
    ''' </summary>
    Sub ShowDueYear()
        RdoDues_DdlYear.Items.Clear()
        Dim ls_year As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, 3)
        If (ls_year.Count > 0) Then
            For i As Integer = 0 To ls_year.Count - 1
                Dim item As New ListItem
                item.Text = ls_year(i).Text
                item.Value = ls_year(i).Value
                RdoDues_DdlYear.Items.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the from-month dropdown. Passing 0 adds all months, and any other value adds only the
    ''' matching month.
    ''' </summary>
    Sub ShowMonth(selMonth As Integer)
        RdoDocs_DdlMonth.Items.Clear()
        Dim ls_month As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)
        If (ls_month.Count > 0) Then
            If (selMonth = 0) Then
                For i As Integer = 0 To ls_month.Count - 1
                    Dim item As New ListItem
                    item.Text = ls_month(i).Text
                    item.Value = ls_month(i).Value
                    RdoDocs_DdlMonth.Items.Add(item)
                Next
            Else
                For i As Integer = 0 To ls_month.Count - 1
                    If (selMonth = ls_month(i).Value) Then
                        Dim item As New ListItem
                        item.Text = ls_month(i).Text
                        item.Value = ls_month(i).Value
                        RdoDocs_DdlMonth.Items.Add(item)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the to-month dropdown with every month the helper returns.
    ''' </summary>
    Sub ShowDueMonth()
        RdoDues_DdlMonth.Items.Clear()
        Dim ls_month As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)
        If (ls_month.Count > 0) Then
            For i As Integer = 0 To ls_month.Count - 1
                Dim item As New ListItem
                item.Text = ls_month(i).Text
                item.Value = ls_month(i).Value
                RdoDues_DdlMonth.Items.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the from-day dropdown. Passing 0 adds all days, and any other value adds only that
    ''' day, leaving the list empty if no day matches.
    ''' </summary>
    Sub ShowDay(selDay As Integer)
        RdoDocs_DdlDay.Items.Clear()
        Dim ls_Day As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)
        If (ls_Day.Count > 0) Then
            If (selDay = 0) Then
                For i As Integer = 0 To ls_Day.Count - 1
                    Dim item As New ListItem
                    item.Text = ls_Day(i).Text
                    item.Value = ls_Day(i).Value
                    RdoDocs_DdlDay.Items.Add(item)
                Next
            Else
                For i As Integer = 0 To ls_Day.Count - 1
                    If (selDay = ls_Day(i).Value) Then
                        Dim item As New ListItem
                        item.Text = ls_Day(i).Text
                        item.Value = ls_Day(i).Value
                        RdoDocs_DdlDay.Items.Add(item)
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the to-day dropdown with every day the helper returns.
    ''' </summary>
    Sub ShowDueDay()
        RdoDues_DdlDay.Items.Clear()
        Dim ls_Day As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)
        If (ls_Day.Count > 0) Then
            For i As Integer = 0 To ls_Day.Count - 1
                Dim item As New ListItem
                item.Text = ls_Day(i).Text
                item.Value = ls_Day(i).Value
                RdoDues_DdlDay.Items.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the staff member's first and last names joined by two spaces, or an empty string
    ''' when the lookup reports failure.
    ''' </summary>
    Public Function StaffInfo(staffId As Integer) As String
        Dim errMsg As String = ""
        Dim stfData As ClsWebInventory.Staff_Data
        Dim stfName As String = ""
        If (ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, staffId, stfData, errMsg) = True) Then
            stfName = stfData.StaffFirstName + "  " + stfData.StaffLastName
        Else
            stfName = ""
        End If
        Return stfName
    End Function


    ''' <summary>
    ''' Closes the connection opened at the start of Page_Load.
    ''' </summary>
    Protected Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Writes an empty four-column table, with No. and the three heading labels, into responseText
    ''' as the initial view. The footer colspan of 4 matches those four columns.
    ''' </summary>
    Private Sub PrepareColumns()
        Dim strBuildData As StringBuilder = New StringBuilder

        strBuildData.Append("<table class=""adminlist"" cellspacing=""1"">")

        strBuildData.Append("<thead>")
        strBuildData.Append("<tr style=""height:30px;"">")

        strBuildData.Append("<th style=""width:2%;"">No.</th>")
        strBuildData.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh1.Text & "</th>")
        strBuildData.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh2.Text & "</th>")
        strBuildData.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh3.Text & "</th>")

        strBuildData.Append("</tr>")
        strBuildData.Append("</thead>")
        strBuildData.Append("<tbody>")
        strBuildData.Append("</tbody>")
        strBuildData.Append("<tfoot>")
        strBuildData.Append("<tr style=""height:25px;"">")
        strBuildData.Append("<td colspan=""4"">")
        strBuildData.Append("<div class=""pagination"">")
        strBuildData.Append("</div>")
        strBuildData.Append("</td>")
        strBuildData.Append("</tr>")
        strBuildData.Append("</tfoot>")
        strBuildData.Append("</table>")

        responseText.InnerHtml = strBuildData.ToString
    End Sub

    ''' <summary>
    ''' Builds the on-screen report. Invalid dates, such as day 31 in a 30-day month, make the Date
    ''' constructor throw. That exception and any module failure are shown in msgResponse and
    ''' logged.
    ''' </summary>
    Private Sub CompareStockCardStockCountData(groupOfInvID As String, dayFrom As Integer, monthFrom As Integer, yearFrom As Integer, dayTo As Integer, monthTo As Integer, yearTo As Integer, langId As Integer, displayShortReport As Boolean)
        Dim compareSTCTReportList As List(Of CompareStock_Report_Data)
        Dim sessionID As String = ""
        Dim stockCardColumnList As New List(Of StockCardColumn_Data)
        sessionID = Session.SessionID

        Dim errorInfo As String = ""
        Dim dateFrom As Date, dateTo As Date
        Dim stockStartDate As Date, stockEndDate As Date
        Try

            ' The day, month and year arrive as dropdown strings and are converted implicitly by
            ' the Integer parameters.
            dateFrom = New Date(yearFrom, monthFrom, dayFrom)
            dateTo = New Date(yearTo, monthTo, dayTo)

            ' Cleared first so a message from an earlier postback does not stay next to a new
            ' result.
            msgResponse.Text = ""
            ' Passes True here, where ExportData passes False. The trailing arguments are passed
            ' for the module to fill: the effective stock end and start dates, the list of stock
            ' card columns and any error text. The renderer relies on all of them.
            compareSTCTReportList = StockCardModule.GH_CompareStockcardAndStockCount_Summary_Report(objDB, objCnn,
                                             IsForSummaryCompareReport, 30, groupOfInvID, dateFrom, dateTo, 0, 0, 0, 0,
                                             True, sessionID, 2, stockEndDate, stockStartDate, stockCardColumnList, errorInfo)
            ' A non-empty errorInfo is shown in place of the table, and nothing is rendered.
            If (errorInfo <> "") Then
                msgResponse.Text = errorInfo
            Else
                CreateOrExportDataCompareStockReport(stockCardColumnList, compareSTCTReportList, langId, groupOfInvID, dateFrom, dateTo, stockStartDate, stockEndDate, displayShortReport, False, HttpContext.Current)
            End If

        Catch ex As Exception
            msgResponse.Text = ex.Message
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(objDB, objCnn, "Compare Stockcard StockCount Error : " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the comparison table. The left side has four fixed columns: number or date, code,
    ''' name and unit. Each inventory then gets a block of stock card columns plus count columns.
    ''' When forExportData is False, the whole table is built and placed in responseText, and the
    ''' title goes to ResultSearchText. When it is True, the markup is written to
    ''' contextForExportData in chunks, flushed after the header rows and after each data row. It
    ''' also decides whether to cache the result in session.
    ''' </summary>
    Private Sub CreateOrExportDataCompareStockReport(stockCardColumnList As List(Of StockCardColumn_Data), compareReportList As List(Of CompareStock_Report_Data), langId As Integer,
                                                     groupOfInvID As String, dateFrom As Date, dateTo As Date, stockStartDate As Date, stockEndDate As Date,
                                                     displayShortReport As Boolean, forExportData As Boolean, contextForExportData As HttpContext)

        Dim keepResultInSession As Boolean
        Dim lastMaterialID As Integer
        Dim groupIsTextNewLine As Boolean
        Dim mmInvCol As Integer
        Dim mmInvColFixed As Integer
        Dim sum_mmInvCol As Integer

        Dim mmInvDate() As DateTime
        Dim mmInvNames As String
        Dim j As Integer
        Dim k As Integer

        Dim pages As Integer
        Dim totalRecords As Integer
        Dim currentPage As Integer = 0
        ' Page resolution: no ddlDisplay field in the form means page 1. Otherwise the form value
        ' is used, then the query string value, if numeric.
        If (Request.Form("ddlDisplay") Is Nothing) Then
            currentPage = 1
        ElseIf (IsNumeric(Request.Form("ddlDisplay"))) Then
            currentPage = Request.Form("ddlDisplay")
        ElseIf (IsNumeric(Request.QueryString("ddlDisplay"))) Then
            currentPage = Request.QueryString("ddlDisplay")
        End If

        ' With 15000 rows per page, most results fit on a single page.
        Dim recordsPerPages As Integer = 15000

        Dim compareStockAndSaleData_Per_Material As CompareStock_Report_Data
        Dim oldCompareStockAndSaleData_Per_Material As CompareStock_Report_Data

        Dim stkData As StockCard_Data
        Dim column As StockCardColumn_Data

        Dim fromRecordsPerPage As Integer
        Dim toRecordsPerPage As Integer

        Dim strBuildData As StringBuilder
        Dim mmInvCode As String()
        Dim headerMsg As String
        Dim wsDateStr As String
        Dim xFile As String
        Dim PathXML As String
        Dim invIDList As String()
        Dim myGlobalDate As New POSMySQL.GlobalFunctions.MyDateTime

        Dim DetailUrl As String

        pages = 0
        toRecordsPerPage = 0
        fromRecordsPerPage = 0
        Dim showColumnRowSpan As Integer = 0
        DetailUrl = ""

        xFile = "Language02.xml"
        PathXML = Request.PhysicalApplicationPath & "\Resources\" & xFile
        ' Reloads section 2 because SetLanguage leaves section 3 in ListLangData. Title entries 22
        ' to 27 used below come from section 2.
        ListLangData = ListLangInfo(10012, 2, -1, langId, PathXML)

        'Prepare column count
        If (displayShortReport = False) Then
            mmInvCol = stockCardColumnList.Count
            mmInvColFixed = 5
            sum_mmInvCol = mmInvCol + mmInvColFixed
        Else
            mmInvCol = 0
            mmInvColFixed = 2
            sum_mmInvCol = mmInvCol + mmInvColFixed
        End If

        '******Loop for prepare Stock Card Header and Stock Count Header
        ReDim mmInvCode(-1)
        ReDim mmInvDate(-1)
        mmInvNames = ""
        ' Inventory codes, count dates and names are taken from the first report row only. The
        ' cell layout therefore assumes every row lists the same inventories in the same order.
        If (compareReportList.Count > 0) Then
            oldCompareStockAndSaleData_Per_Material = compareReportList(0)
            For j = 0 To oldCompareStockAndSaleData_Per_Material.CompareStockPerShopList.Count - 1

                ' Each ReDim Preserve grows the array by one and fills the new last slot.
                ReDim Preserve mmInvDate(mmInvDate.Length)
                mmInvDate(mmInvDate.Length - 1) = oldCompareStockAndSaleData_Per_Material.CompareStockPerShopList(j).StockCountData.StockCountDate

                ReDim Preserve mmInvCode(mmInvCode.Length)
                mmInvCode(mmInvCode.Length - 1) = oldCompareStockAndSaleData_Per_Material.CompareStockPerShopList(j).InventoryCode

                mmInvNames = mmInvNames & oldCompareStockAndSaleData_Per_Material.CompareStockPerShopList(j).InventoryName & ", "
            Next
        End If
        ' With no rows, one placeholder block with a blank code and an empty date is used so the
        ' header still draws one block. Otherwise the block width is multiplied by the inventory
        ' count, for example 8 × 3 = 24. Full-width rows then span that total plus the 4 fixed
        ' columns.
        If (mmInvCode.Length = 0) Then
            ReDim mmInvCode(0)
            mmInvCode(0) = ""

            ReDim mmInvDate(0)
            mmInvDate(0) = Nothing
        Else
            sum_mmInvCol = sum_mmInvCol * mmInvCode.Length
        End If
        If (mmInvNames <> "") Then
            mmInvNames = Mid(mmInvNames, 1, Len(mmInvNames) - 2)
        End If
        '******Loop for prepare Stock Card Header and Stock Count Header

        If (IsForSummaryCompareReport = True) Then
            headerMsg = ListLangData(27).Lang
        Else
            headerMsg = ListLangData(26).Lang
        End If
        headerMsg = headerMsg & " " & ListLangData(22).Lang & " " & myGlobalDate.FormatDateTime(stockStartDate, "dd MMMM yyyy", langId, objCnn) & " " & ListLangData(23).Lang & " " & myGlobalDate.FormatDateTime(stockEndDate, "dd MMMM yyyy", langId, objCnn) & " " & ListLangData(24).Lang & " " & mmInvNames
        ' bold text
        headerMsg = "<b>" & headerMsg & "</b>"
        ' The creation stamp uses the server's current time.
        wsDateStr = ListLangData(25).Lang & " " & Format(Now, "dd/MM/yyyy HH:mm:ss")

        ' The export opens a wrapper table with a title row and a timestamp row, then opens a cell
        ' that holds the report table. That cell is closed at the end of this method.
        If forExportData = True Then
            WriteDataToContextResponse(contextForExportData, "<table><tr><td align=""center"">" & headerMsg & "</td></tr>" _
                                       & "<tr>" _
                                       & "<td align=""left"">" & wsDateStr & "</td></tr><tr>" _
                                       & "<td>")
        Else
            ResultSearchText.InnerHtml = headerMsg
            lblCreateReportDate.Text = wsDateStr
        End If


        'Prepare table header
        strBuildData = New System.Text.StringBuilder

        ' First header row: an empty span over the 4 fixed columns, then each inventory code over
        ' its block width.
        strBuildData.Append("<table class=""adminlist"" cellspacing=""1"">")
        strBuildData.Append("<thead>") 'start THEAD
        strBuildData.Append("<tr style=""height:30px;"">")
        strBuildData.Append("<th colspan=""4""></th>")
        For j = 0 To mmInvCode.Length - 1
            strBuildData.Append("<th style=""text-align:left;"" colspan=""" & mmInvCol + mmInvColFixed & """>" & mmInvCode(j) & "</th>")
        Next
        strBuildData.Append("</tr>")

        ' Second header row, full mode only: a stock card span and a stock count span for each
        ' inventory. Non-summary mode adds that inventory's count date.
        If (displayShortReport = False) Then
            strBuildData.Append("<tr style=""height:30px;"">")
            strBuildData.Append("<th colspan=""4""></th>")
            For j = 0 To mmInvCode.Length - 1

                strBuildData.Append("<th style=""text-align:left;"" colspan=""" & mmInvCol & """>" & lblStockCardHeader.Text & "</th>")

                headerMsg = lblStockCountHeader.Text
                If (IsForSummaryCompareReport = False) Then
                    ' Comparing with Nothing tests against the default Date, so the placeholder
                    ' block from the empty-result case gets no date suffix.
                    If (mmInvDate(j) <> Nothing) Then
                        headerMsg = headerMsg & " (" & Format(mmInvDate(j), "dd/MM/yyyy") & ") "
                    End If
                End If
                strBuildData.Append("<th style=""text-align:left;"" colspan=""" & mmInvColFixed & """>" & headerMsg & "</th>")

            Next
            strBuildData.Append("</tr>")
        End If

        ' Sends the upper header rows. The helper hands back a new builder through ByRef, so later
        ' appends start empty.
        If (forExportData = True) Then
            WriteDataToContextResponseAndClearStringBuilder(contextForExportData, strBuildData)
        End If

        ' Third header row: a count-date or No. column, then code, name and unit. After that come
        ' the headers for each inventory, using ColumnGroupName when langId is 1 and GroupHeader
        ' otherwise. The count and percentage headers follow, or only the two percentages in short
        ' mode.
        strBuildData.Append("<tr style=""height:30px;"">")
        If (IsForSummaryCompareReport = True) Then
            strBuildData.Append("<th style=""width:20%;"">" & lblStockCountDate.Text & "</th>")
        Else
            strBuildData.Append("<th style=""width:2%;"">No.</th>")
        End If
        strBuildData.Append("<th nowrap=""nowrap"" style=""width:8%;"">" & lh1.Text & "</th>")
        strBuildData.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh2.Text & "</th>")
        strBuildData.Append("<th  style=""width:8%;"">" & lh3.Text & "</th>")
        For j = 0 To mmInvCode.Length - 1

            If (displayShortReport = False) Then

                For Each column In stockCardColumnList
                    If (langId = 1) Then
                        headerMsg = column.ColumnGroupName
                    Else
                        headerMsg = column.GroupHeader
                    End If
                    strBuildData.Append("<th style=""width:5%;"">" & headerMsg & "</th>")
                Next

                strBuildData.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblInStockAmount.Text & "</th>")
                strBuildData.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblCountAmount.Text & "</th>")
                strBuildData.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblDiffCountAmount.Text & "</th>")
                strBuildData.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblComparePercent.Text & "</th>")
                strBuildData.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblCompareWasteAndSalePercent.Text & "</th>")

            Else
                strBuildData.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblComparePercent.Text & "</th>")
                strBuildData.Append("<th nowrap=""nowrap"" style=""width:10%;"">" & lblCompareWasteAndSalePercent.Text & "</th>")
            End If
        Next
        strBuildData.Append("</tr>")
        strBuildData.Append("</thead>")
        strBuildData.Append("<tbody>")

        If (forExportData = True) Then
            WriteDataToContextResponseAndClearStringBuilder(contextForExportData, strBuildData)
        End If

        ' The / operator gives a fractional result, so Ceiling rounds partial pages up. With 40000
        ' rows there are 3 pages: page 2 covers rows 15000 to 29999, page 3 covers rows 30000 to
        ' 39999, and page 5 is reduced to 3. With no rows, pages is 0 and the range becomes −15000
        ' to −1, but the Count check below stops that range from being read.
        totalRecords = compareReportList.Count
        pages = CInt(Math.Ceiling(totalRecords / recordsPerPages))
        If (currentPage > pages) Then
            currentPage = pages
            fromRecordsPerPage = (pages - 1) * recordsPerPages
        Else
            fromRecordsPerPage = (currentPage - 1) * recordsPerPages
        End If
        If (currentPage = pages) Then
            toRecordsPerPage = totalRecords - 1
        Else
            toRecordsPerPage = (fromRecordsPerPage + (recordsPerPages - 1))
        End If

        'Prepare Data
        lastMaterialID = 0
        k = 1

        If (compareReportList.Count > 0) Then

            groupIsTextNewLine = False
            For j = fromRecordsPerPage To toRecordsPerPage
                compareStockAndSaleData_Per_Material = compareReportList(j)

                ' Row classes alternate for every emitted row, headings included.
                If (showColumnRowSpan = 0) Then
                    strBuildData.Append("<tr class=""row1"" >")
                    showColumnRowSpan = 1
                Else
                    strBuildData.Append("<tr class=""row0"" >")
                    showColumnRowSpan = 0
                End If

                ' Marker rows: a department ID and material ID both of −1 mark a group heading,
                ' and a material ID of −1 alone marks a department heading. Both span the full
                ' width. k is set to 0, so the increment below numbers the next item 1.
                If (compareStockAndSaleData_Per_Material.MaterialData.MaterialDeptID = -1 And compareStockAndSaleData_Per_Material.MaterialData.MaterialID = -1) Then
                    k = 0
                    strBuildData.Append("<td style=""text-align:left;""  colspan=""" & (sum_mmInvCol + 4) & """><b>Group :" & compareStockAndSaleData_Per_Material.MaterialData.MaterialGroupName & "</b></td>")
                    groupIsTextNewLine = True
                ElseIf (compareStockAndSaleData_Per_Material.MaterialData.MaterialDeptID <> -1 And compareStockAndSaleData_Per_Material.MaterialData.MaterialID = -1) Then
                    k = 0
                    strBuildData.Append("<td style=""text-align:left;"" colspan=""" & (sum_mmInvCol + 4) & """><b>Dept :" & compareStockAndSaleData_Per_Material.MaterialData.MaterialDeptName & "</b></td>")
                    groupIsTextNewLine = True
                Else


                    ' In summary mode, consecutive rows of one material stay together. When the
                    ' material changes after the first row on the page, a blank full-width row is
                    ' inserted first, unless a heading was just printed. In that case the flag is
                    ' only cleared. The separator closes the current row and opens a new one
                    ' without a class.
                    If (IsForSummaryCompareReport = True) Then
                        If (compareStockAndSaleData_Per_Material.MaterialData.MaterialID <> lastMaterialID) Then
                            If (j > fromRecordsPerPage) Then
                                k = 0
                                If (groupIsTextNewLine = False) Then
                                    strBuildData.Append("<td style=""text-align:left;"" colspan=""" & (sum_mmInvCol + 4) & """></td></tr><tr>")
                                Else
                                    groupIsTextNewLine = False
                                End If
                            End If
                        End If
                    End If

                    DetailUrl = "onclick=""JavaScript: newWindow = window.open( '../Inventory/StockCardDetail.aspx?MaterialID=" & compareStockAndSaleData_Per_Material.MaterialData.MaterialID & "&MaterialDeptID=" & compareStockAndSaleData_Per_Material.MaterialData.MaterialDeptID & "&fromDay=" & RdoDocs_DdlDay.SelectedValue & "&fromMonth=" & RdoDocs_DdlMonth.SelectedValue & "&fromYear=" & RdoDocs_DdlYear.SelectedValue & "&toDay=" & RdoDues_DdlDay.SelectedValue & "&toMonth=" & RdoDues_DdlMonth.SelectedValue & "&toYear=" & RdoDues_DdlYear.SelectedValue & "&groupInvID=" & groupOfInvID & "&MaterialCode=" & compareStockAndSaleData_Per_Material.MaterialData.MaterialCode & "&MaterialName=" & compareStockAndSaleData_Per_Material.MaterialData.MaterialName & pms_url & "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"""

                    If (IsForSummaryCompareReport = True) Then
                        strBuildData.Append("<td style=""text-align:center;"">" & Format(compareStockAndSaleData_Per_Material.MaterialData.DocumentDate, "dd/MM/yyyy") & "</td>")
                    Else
                        strBuildData.Append("<td style=""text-align:center;"">" & k & ".</td>")
                    End If
                    strBuildData.Append("<td style=""text-align:left;"">" & compareStockAndSaleData_Per_Material.MaterialData.MaterialCode & "</td>")
                    strBuildData.Append("<td style=""text-align:left;"">" & compareStockAndSaleData_Per_Material.MaterialData.MaterialName.Replace("""", "") & "</td>")
                    strBuildData.Append("<td style=""text-align:left;"">" & compareStockAndSaleData_Per_Material.MaterialData.UnitName & "</td>")

                    ' One block per inventory. Full mode writes each stock card entry, with its
                    ' column name as a tooltip, followed by five count values. Short mode writes
                    ' only the two percentages. The number of StockCardList entries must match
                    ' stockCardColumnList for cells to line up with headers.
                    For m = 0 To compareStockAndSaleData_Per_Material.CompareStockPerShopList.Count - 1
                        If (displayShortReport = False) Then
                            For Each stkData In compareStockAndSaleData_Per_Material.CompareStockPerShopList(m).StockCardList
                                strBuildData.Append("<td style=""text-align:center;"" title=""" & stkData.ColumnName & """>" & stkData.DisplayAmount & "</td>")
                            Next

                            strBuildData.Append("<td style=""text-align:center;"" >" & compareStockAndSaleData_Per_Material.CompareStockPerShopList(m).StockCountData.Display_StockAmount & "</td>")
                            strBuildData.Append("<td style=""text-align:center;"" >" & compareStockAndSaleData_Per_Material.CompareStockPerShopList(m).StockCountData.Display_CountAmount & "</td>")
                            strBuildData.Append("<td style=""text-align:center;"" >" & compareStockAndSaleData_Per_Material.CompareStockPerShopList(m).StockCountData.Display_DiffAmount & "</td>")
                            strBuildData.Append("<td style=""text-align:center;"" >" & compareStockAndSaleData_Per_Material.CompareStockPerShopList(m).StockCountData.Display_CompareWithSaleAmountPercent & "</td>")
                            strBuildData.Append("<td style=""text-align:center;"" >" & compareStockAndSaleData_Per_Material.CompareStockPerShopList(m).StockCountData.Display_CompareWithWasteAndSalePercent & "</td>")
                        Else
                            strBuildData.Append("<td style=""text-align:center;"" >" & compareStockAndSaleData_Per_Material.CompareStockPerShopList(m).StockCountData.Display_CompareWithSaleAmountPercent & "</td>")
                            strBuildData.Append("<td style=""text-align:center;"" >" & compareStockAndSaleData_Per_Material.CompareStockPerShopList(m).StockCountData.Display_CompareWithWasteAndSalePercent & "</td>")
                        End If
                    Next

                    ' Updated only for item rows, so headings do not affect separator placement.
                    lastMaterialID = compareStockAndSaleData_Per_Material.MaterialData.MaterialID
                End If

                strBuildData.Append("</tr>")
                ' k advances after every row, headings included, which is why headings set it to
                ' 0.
                k = k + 1

                ' Each finished row is written and flushed during export, so the whole export is
                ' never held in one string.
                If (forExportData = True) Then
                    WriteDataToContextResponseAndClearStringBuilder(contextForExportData, strBuildData)
                End If
            Next
        End If


        strBuildData.Append("</tbody>")
        strBuildData.Append("<tfoot>")
        strBuildData.Append("<tr style=""height:25px;"">")
        ' The footer spans the same total width as the heading rows.
        strBuildData.Append("<td colspan=""" & sum_mmInvCol + 4 & """>")
        strBuildData.Append("<div class=""pagination"">")
        strBuildData.Append("</div>")
        strBuildData.Append("</td>")
        strBuildData.Append("</tr>")
        strBuildData.Append("</tfoot>")
        strBuildData.Append("</table>")

        ' On screen, the table replaces responseText. During export, the rest is flushed and the
        ' wrapper cell and table opened earlier are closed.
        If (forExportData = False) Then
            responseText.InnerHtml = strBuildData.ToString
        Else
            WriteDataToContextResponseAndClearStringBuilder(contextForExportData, strBuildData)
            WriteDataToContextResponse(contextForExportData, "</td></tr></table>")
        End If
        ' Splitting "3, 5, 7" on "," gives 3 parts. Results with more than 1000 rows for more than
        ' 20 inventories are not cached, and export runs never cache. In every other case the
        ' cache is overwritten, or cleared, by this call.
        invIDList = Split(groupOfInvID, ",")
        If (compareReportList.Count > 1000 And invIDList.Length > 20) Then
            keepResultInSession = False
        ElseIf (forExportData = True) Then
            keepResultInSession = False
        Else
            keepResultInSession = True
        End If
        If (keepResultInSession = True) Then
            ' The cached markup reuses the title and timestamp set earlier in this same call, in
            ' the same wrapper layout the export writes, so the export can send it unchanged.
            Session("GHCompareStockCardResult") = "<table><tr><td align=""center"">" & ResultSearchText.InnerHtml & "</td></tr>" _
                                                & "<tr>" _
                                                & "<td align=""left"">" & lblCreateReportDate.Text & "</td></tr><tr>" _
                                                & "<td>" _
                                                & strBuildData.ToString _
                                                & "</td></tr></table>"
        Else
            Session("GHCompareStockCardResult") = ""
        End If
    End Sub

    ''' <summary>
    ''' Sends the builder's text and gives the caller a new empty builder through ByRef. Without
    ''' ByRef the caller would keep the old text and send it again at the next flush.
    ''' </summary>
    Private Sub WriteDataToContextResponseAndClearStringBuilder(contextForExportData As HttpContext, ByRef strBuildData As StringBuilder)
        WriteDataToContextResponse(contextForExportData, strBuildData.ToString)
        strBuildData = New System.Text.StringBuilder
    End Sub

    ''' <summary>
    ''' Flushing after each write pushes the chunk to the client straight away instead of buffering
    ''' the whole download.
    ''' </summary>
    Private Sub WriteDataToContextResponse(contextForExportData As HttpContext, strData As String)
        contextForExportData.Response.Write(strData)
        contextForExportData.Response.Flush()
    End Sub
    ''' <summary>
    ''' Sends the report as a download. When the session holds cached markup from the last on-screen
    ''' report, that markup is written as-is, without reading the current dropdowns or checkboxes.
    ''' Otherwise the data is fetched again and streamed through the renderer. errorInfo is reused
    ''' here to hold the cached markup.
    ''' </summary>
    Private Sub ExportData(dayFrom As Integer, monthFrom As Integer, yearFrom As Integer, dayTo As Integer, monthTo As Integer, yearTo As Integer, langId As Integer, displayShortReport As Boolean)
        Dim compareSTCTReportList As List(Of CompareStock_Report_Data)
        Dim sessionID As String = ""
        Dim stockCardColumnList As New List(Of StockCardColumn_Data)
        sessionID = Session.SessionID

        Dim i As Integer, selectedInvID As String
        Dim fileName As String
        Dim errorInfo As String = ""
        Dim dateFrom As Date, dateTo As Date
        Dim stockStartDate As Date, stockEndDate As Date
        ' A missing session entry reads as Nothing, and VB string comparison treats Nothing as
        ' equal to "", so a missing cache also takes the fetch path.
        If (IsDBNull(Session("GHCompareStockCardResult")) = False) Then
            errorInfo = Session("GHCompareStockCardResult")
        Else
            errorInfo = ""
        End If

        If (errorInfo = "") Then
            selectedInvID = ""
            ' This path rebuilds the ID list from the checkboxes, not from the hidden field, and
            ' writes it back to the hidden field.
            For i = 0 To chkbInventory.Items.Count - 1
                If chkbInventory.Items(i).Selected Then
                    selectedInvID = selectedInvID & chkbInventory.Items(i).Value & ", "
                End If
            Next
            If (selectedInvID <> "") Then
                selectedInvID = Mid(selectedInvID, 1, Len(selectedInvID) - 2)
            End If
            selInventoryID.Value = selectedInvID

            Try
                dateFrom = New Date(yearFrom, monthFrom, dayFrom)
                dateTo = New Date(yearTo, monthTo, dayTo)

                ' Passes False where the on-screen build passes True. The same outputs come back
                ' through the trailing arguments.
                compareSTCTReportList = StockCardModule.GH_CompareStockcardAndStockCount_Summary_Report(objDB, objCnn, IsForSummaryCompareReport, 30, selectedInvID,
                                                 dateFrom, dateTo, 0, 0, 0, 0,
                                                 False, sessionID, 2, stockEndDate, stockStartDate, stockCardColumnList, errorInfo)

                ' The headers are set before the renderer runs, because it flushes as it writes
                ' and headers cannot change after the first flush.
                fileName = "GHCompareStockCardWeeklyStockCount_" & DateTime.Now.ToString("ddMMyyHHmmss")

                Dim context As HttpContext = HttpContext.Current
                context.Response.ContentType = "text/csv"
                context.Response.Charset = "utf-8"
                context.Response.ContentEncoding = System.Text.Encoding.GetEncoding("utf-8")
                context.Response.AppendHeader("Content-Disposition", "attachment; filename=" & fileName & ".xls")
                CreateOrExportDataCompareStockReport(stockCardColumnList, compareSTCTReportList, langId, selectedInvID, dateFrom, dateTo, stockStartDate, stockEndDate, displayShortReport, True, context)
                ' what was written is sent; the page that Mono's host may still render after End is not
                context.Response.SuppressContent = True
                context.Response.End()

            Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
                msgResponse.Text = ex.Message
                POSDBSQLFront.POSUtilSQL.InsertErrorDetail(objDB, objCnn, "Export Compare Stockcard StockCount Error : " & ex.ToString)
            End Try

        Else
            ' Cached path: same download headers, then the stored markup is written in one piece
            ' and the response is ended.
            fileName = "GHCompareStockCardWeeklyStockCount_" & DateTime.Now.ToString("ddMMyyHHmmss")
            Dim context As HttpContext = HttpContext.Current
            context.Response.ContentType = "text/csv"
            context.Response.Charset = "utf-8"
            context.Response.ContentEncoding = System.Text.Encoding.GetEncoding("utf-8")
            context.Response.AppendHeader("Content-Disposition", "attachment; filename=" & fileName & ".xls")
            context.Response.Write(errorInfo)
            context.Response.Flush()
            context.Response.SuppressContent = True
            context.Response.End()


        End If

    End Sub

    ''' <summary>
    ''' Joins the ticked inventory IDs as "3, 5" and saves them in the hidden field for later page
    ''' changes. The report is built only when at least one inventory is ticked, otherwise the
    ''' current output stays.
    ''' </summary>
    Protected Sub btnSearch_ServerClick(sender As Object, e As EventArgs) Handles btnSearch.ServerClick
        Dim selInvID As String = ""
        selInvID = ""

        For t As Integer = 0 To chkbInventory.Items.Count - 1
            If chkbInventory.Items(t).Selected Then
                selInvID = selInvID & chkbInventory.Items(t).Value & ", "
            End If
        Next
        If (selInvID <> "") Then
            selInvID = Mid(selInvID, 1, Len(selInvID) - 2)
        End If
        selInventoryID.Value = selInvID

        If (selInvID <> "") Then
            CompareStockCardStockCountData(selInvID, RdoDocs_DdlDay.SelectedValue, RdoDocs_DdlMonth.SelectedValue, RdoDocs_DdlYear.SelectedValue,
                                          RdoDues_DdlDay.SelectedValue, RdoDues_DdlMonth.SelectedValue, RdoDues_DdlYear.SelectedValue, langID, chkDisplayShortReport.Checked)
        End If
    End Sub

    ''' <summary>
    ''' The dropdown strings are converted implicitly to ExportData's Integer parameters.
    ''' </summary>
    Protected Sub btnExportExcel_ServerClick(sender As Object, e As EventArgs) Handles btnExportExcel.ServerClick
        ExportData(RdoDocs_DdlDay.SelectedValue, RdoDocs_DdlMonth.SelectedValue, RdoDocs_DdlYear.SelectedValue, RdoDues_DdlDay.SelectedValue, RdoDues_DdlMonth.SelectedValue, RdoDues_DdlYear.SelectedValue, langID, chkDisplayShortReport.Checked)
    End Sub

    ''' <summary>
    ''' Lists the inventory groups for the role as checkboxes, all unticked. It then loads the
    ''' inventories of every listed group at once: for example, groups 4 and 9 give "4, 9". With no
    ''' groups, the group list is hidden and no inventories are loaded.
    ''' </summary>
    Private Sub LoadInventoryGroup()
        Dim listShop As New List(Of ClsWebInventory.Shop_Data)
        Dim tmpID As String = ""

        listShop = ClsWebInventory.Shops.GetInventoryGroupFromMasterShopForStock(objDB, objCnn, staffRoleID)
        If (listShop.Count = 0) Then
            chkbInventoryGroup.Visible = False
        Else
            chkbInventoryGroup.Visible = True
            tmpID = ""
            For i As Integer = 0 To listShop.Count - 1
                Dim item As New ListItem
                item.Text = listShop(i).ProductLevelName
                item.Value = listShop(i).ProductLevelID
                chkbInventoryGroup.Items.Add(item)
                tmpID = tmpID & listShop(i).ProductLevelID & ", "
            Next
            If (tmpID <> "") Then
                tmpID = Mid(tmpID, 1, Len(tmpID) - 2)
            Else
                tmpID = "-1 "
            End If

            LoadInventoryIntoCombo(tmpID)
        End If

    End Sub

    ''' <summary>
    ''' Reloads the inventory checkboxes for the given group list and keeps any tick whose inventory
    ''' is still listed. For example, if 3 and 5 were ticked and the new list is 3, 5 and 8, then 3
    ''' and 5 stay ticked. Select-all is checked only when every listed inventory is ticked. An
    ''' empty list hides the checkboxes and leaves select-all as it was.
    ''' </summary>
    Private Sub LoadInventoryIntoCombo(selInvGroupID As String)
        Dim listShop As New List(Of ClsWebInventory.Shop_Data)

        Dim i As Integer, j As Integer
        Dim item As ListItem, selected As Boolean
        Dim order As Integer
        Dim selInv(-1) As Integer

        listShop = ClsWebInventory.Shops.GetInventoryFromMasterShopForStock(objDB, objCnn, staffRoleID, selInvGroupID)
        ' Ticked IDs are captured before Clear, since clearing discards the selection state.
        For i = 0 To chkbInventory.Items.Count - 1
            If chkbInventory.Items(i).Selected = True Then
                ReDim Preserve selInv(selInv.Length)
                selInv(selInv.Length - 1) = CInt(chkbInventory.Items(i).Value)
            End If
        Next
        chkbInventory.Items.Clear()
        If (listShop.Count = 0) Then
            chkbInventory.Visible = False
        Else
            chkbInventory.Visible = True
            order = 0
            For i = 0 To listShop.Count - 1
                item = New ListItem
                item.Text = listShop(i).ProductLevelName
                item.Value = listShop(i).ProductLevelID
                selected = False
                For j = 0 To selInv.Length - 1
                    If (listShop(i).ProductLevelID = selInv(j)) Then
                        selected = True
                        order = order + 1
                        Exit For
                    End If
                Next
                item.Selected = selected
                chkbInventory.Items.Add(item)
            Next
            If (order = listShop.Count) Then
                chkSelectAllInventory.Checked = True
            Else
                chkSelectAllInventory.Checked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the inventory list whenever the group ticks change. When no group is ticked, "-1"
    ''' is passed instead of an empty list.
    ''' </summary>
    Protected Sub chkbInventoryGroup_SelectedIndexChanged(sender As Object, e As EventArgs) Handles chkbInventoryGroup.SelectedIndexChanged
        Dim j As Integer
        Dim tmpGroupID As String = ""
        For j = 0 To chkbInventoryGroup.Items.Count - 1
            If chkbInventoryGroup.Items(j).Selected = True Then
                tmpGroupID = tmpGroupID & chkbInventoryGroup.Items(j).Value & ", "
            End If
        Next
        If (tmpGroupID <> "") Then
            tmpGroupID = Mid(tmpGroupID, 1, Len(tmpGroupID) - 2)
        Else
            tmpGroupID = "-1"
        End If
        LoadInventoryIntoCombo(tmpGroupID)
    End Sub

#End Region


End Class
