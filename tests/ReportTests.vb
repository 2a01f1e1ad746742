Imports POSInventoryStockCardModule

' The compare report's rules, on tests/data.sql
Public Class ReportTests
    Private ReadOnly d0 As Date = Date.Today
    Private columns As List(Of StockCardColumn_Data), startDate As Date, endDate As Date, errorInfo As String

    Public Shared Function Connect() As MySqlConnection
        ' Opens the local test database. PageTests also uses it to read errorlog.
        Dim objCnn As New MySqlConnection("server=127.0.0.1;port=3306;database=pos;user id=pos;password=pos;charset=utf8mb4;SslMode=None")
        objCnn.Open()
        Return objCnn
    End Function

    Private Function Report(isSummary As Boolean, invIDList As String, dateFrom As Date, dateTo As Date) As List(Of CompareStock_Report_Data)
        ' Cleared first because the report sets errorInfo only when it fails.
        errorInfo = ""
        Using objCnn As MySqlConnection = Connect()
            ' Passes count type 30 and two decimal digits. endDate and startDate follow the
            ' parameter order stockEndDate, stockStartDate. The connection closes only after the
            ' list is complete.
            Return StockCardModule.GH_CompareStockcardAndStockCount_Summary_Report(Nothing, objCnn, isSummary, 30, invIDList, dateFrom, dateTo, 0, 0, 0, 0,
                                                                                  True, "", 2, endDate, startDate, columns, errorInfo)
        End Using
    End Function

    ' G: group header, D: department header, else the material's code and, in a summary, its count's days before today
    Private Function Describe(row As CompareStock_Report_Data) As String
        With row.MaterialData
            If (.MaterialID = -1) Then Return If(.MaterialDeptID = -1, "G:" & .MaterialGroupName, "D:" & .MaterialDeptName)
            ' Weekly rows have DocumentDate Nothing and give the bare code.
            Return .MaterialCode & If(.DocumentDate = Nothing, "", "@" & (d0 - .DocumentDate).Days)
        End With
    End Function

    Private Function Figures(shop As CompareStockPerShop_Data) As String
        With shop.StockCountData
            ' Joins the cells with spaces, then after the bar gives expected, counted, difference
            ' and the two percentages. Nothing strings join as empty, so a row without a count
            ' reads "    |     ".
            Return String.Join(" ", shop.StockCardList.Select(Function(s) s.DisplayAmount)) & " | " & .Display_StockAmount & " " & .Display_CountAmount & " " &
                .Display_DiffAmount & " " & .Display_CompareWithSaleAmountPercent & " " & .Display_CompareWithWasteAndSalePercent
        End With
    End Function

    <Fact>
    Public Sub SummaryHasRowPerMaterialAndCountInOrderWithPeriodFigures()
        Dim rows As List(Of CompareStock_Report_Data) = Report(True, "1, 2", d0.AddDays(-7), d0)
        Assert.Equal("", errorInfo)
        Assert.Equal({"Receive", "Issue", "Sale", "Waste"}, columns.Select(Function(c) c.GroupHeader))
        ' Counts seven days ago and today give two M001 rows and two V001 rows; D001 was counted
        ' only today.
        Assert.Equal({"G:Food", "D:Meat", "M001@7", "M001@0", "D:Vegetable", "V001@7", "V001@0", "G:Drink", "D:Soft drink", "D001@0"}, rows.Select(AddressOf Describe))
        ' Every row, headers included, has both inventories in list order.
        Assert.All(rows, Sub(r) Assert.Equal({"HQ01", "BR01"}, r.CompareStockPerShopList.Select(Function(s) s.InventoryCode)))
        ' the receipt on the day of the count before is left out, the sale on the count's own day is in
        Assert.Equal("20.00 1.00 10.00 2.00 | 17.00 18.00 1.00 10.00 8.33", Figures(rows(2).CompareStockPerShopList(0)))
        ' no count before: from the start; no sale: 0 %
        Assert.Equal("0.00 0.00 0.00 0.00 | 0.00 3.00 3.00 0.00 0.00", Figures(rows(2).CompareStockPerShopList(1)))
        ' Today's M001 period starts from the 18 counted seven days ago. Its receipt and sale of 5
        ' cancel, so 18 expected against 16 counted is -2, which is -40 % of sales.
        Assert.Equal("5.00 0.00 5.00 0.00 | 18.00 16.00 -2.00 -40.00 -40.00", Figures(rows(3).CompareStockPerShopList(0)))
        ' The report dates are the earliest and latest counts in the range.
        Assert.Equal(d0.AddDays(-7), startDate)
        Assert.Equal(d0, endDate)
    End Sub

    <Fact>
    Public Sub WeeklyTakesEachInventorysLastCountInListOrder()
        ' List "4, 1" over days -14 to -1: inventory 4 has no count, and inventory 1's last count
        ' is seven days ago.
        Dim rows As List(Of CompareStock_Report_Data) = Report(False, "4, 1", d0.AddDays(-14), d0.AddDays(-1))
        Assert.Equal({"G:Food", "D:Meat", "M001", "D:Vegetable", "V001"}, rows.Select(AddressOf Describe))
        ' Header rows also carry each inventory's date, which is Nothing for inventory 4.
        Assert.Equal({Nothing, d0.AddDays(-7)}, rows(0).CompareStockPerShopList.Select(Function(s) s.StockCountData.StockCountDate))
        Assert.Equal("OLD01", rows(2).CompareStockPerShopList(0).InventoryCode)
        ' No count means blank cells and Nothing figures.
        Assert.Equal("    |     ", Figures(rows(2).CompareStockPerShopList(0)))
        Assert.Equal("20.00 1.00 10.00 2.00 | 17.00 18.00 1.00 10.00 8.33", Figures(rows(2).CompareStockPerShopList(1)))
        Assert.Equal(d0.AddDays(-7), startDate)
        Assert.Equal(d0.AddDays(-7), endDate)
    End Sub

    <Fact>
    Public Sub ReportsNothingForReversedDatesOrRangeWithoutCount()
        Assert.Empty(Report(False, "1", d0, d0.AddDays(-1)))
        Assert.Equal("The start date is after the end date.", errorInfo)
        ' Six days ago to yesterday misses the counts made seven days ago and today.
        Assert.Empty(Report(True, "1, 2", d0.AddDays(-6), d0.AddDays(-1)))
        Assert.Equal("There is no stock count of these inventories between the dates.", errorInfo)
    End Sub
End Class
