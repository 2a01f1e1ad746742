Imports POSMySQL.POSControl

Namespace POSInventoryStockCardModule

    ' A stock card column: one kind of movement document
    Public Class StockCardColumn_Data
        ''' <summary>
        ''' DocumentTypeID ties a column to Line.DocumentTypeID. ColumnGroupName becomes each cell's
        ''' ColumnName, and GroupHeader is the column's heading.
        ''' </summary>
        Public DocumentTypeID As Integer, ColumnGroupName As String, GroupHeader As String
        ''' <summary>
        ''' MovementInStock is the factor CompareStock multiplies each amount by before adding it to
        ''' the expected stock, so only types where it is nonzero are loaded. IsSale and IsWaste
        ''' choose the amounts behind the two percentages.
        ''' </summary>
        Public MovementInStock As Integer, IsSale As Boolean, IsWaste As Boolean
    End Class

    Public Class StockCard_Data
        ''' <summary>
        ''' One cell per column, in stockCardColumnList order. DisplayAmount is formatted text,
        ''' empty when the inventory has no count for the row.
        ''' </summary>
        Public ColumnName As String, DisplayAmount As String
    End Class

    Public Class StockCount_Data
        ''' <summary>
        ''' Nothing (Date.MinValue) when the inventory has no count for the row.
        ''' </summary>
        Public StockCountDate As Date
        ''' <summary>
        ''' These strings stay Nothing for header rows and where there is no count.
        ''' </summary>
        Public Display_StockAmount As String, Display_CountAmount As String, Display_DiffAmount As String
        Public Display_CompareWithSaleAmountPercent As String, Display_CompareWithWasteAndSalePercent As String
    End Class

    Public Class CompareStockPerShop_Data
        Public InventoryCode As String, InventoryName As String
        ''' <summary>
        ''' Stays empty for header rows, which CompareStock returns before adding cells.
        ''' </summary>
        Public StockCardList As New List(Of StockCard_Data)
        Public StockCountData As New StockCount_Data
    End Class

    Public Class Material_Data
        Public MaterialGroupName As String, MaterialDeptID As Integer, MaterialDeptName As String
        ''' <summary>
        ''' DocumentDate is the count date of a summary row and Nothing in weekly rows and headers.
        ''' </summary>
        Public MaterialID As Integer, MaterialCode As String, MaterialName As String, UnitName As String, DocumentDate As Date
    End Class

    Public Class CompareStock_Report_Data
        Public MaterialData As Material_Data
        ''' <summary>
        ''' One entry per inventory, in the order the inventory list was given.
        ''' </summary>
        Public CompareStockPerShopList As New List(Of CompareStockPerShop_Data)
    End Class

    Public Class StockCardModule

        ' The amount of one material in the documents of one type, inventory and date
        Private Class Line
            ''' <summary>
            ''' Amount is already summed by the SQL GROUP BY over all documents that share the other
            ''' four fields.
            ''' </summary>
            Public InventoryID As Integer, DocumentTypeID As Integer, DocumentDate As Date, MaterialID As Integer, Amount As Decimal
        End Class

        ' Compares each inventory's stock card with its stock counts (documents of stockCountDocType) between dateFrom and dateTo:
        ' weekly, a row per material from each inventory's last count; summary (isSummaryReport), a row per material and count date.
        ' Rows come in group, department and code order, each group and department led by a header row (MaterialID = -1).
        Public Shared Function GH_CompareStockcardAndStockCount_Summary_Report(objDB As CDBUtil, objCnn As MySqlConnection, isSummaryReport As Boolean,
                stockCountDocType As Integer, inventoryIDList As String, dateFrom As Date, dateTo As Date,
                materialGroupID As Integer, materialDeptID As Integer, materialID As Integer, vendorID As Integer,
                forDisplay As Boolean, sessionID As String, decimalDigit As Integer, ByRef stockEndDate As Date, ByRef stockStartDate As Date,
                ByRef stockCardColumnList As List(Of StockCardColumn_Data), ByRef errorInfo As String) As List(Of CompareStock_Report_Data)

            Dim reportList As New List(Of CompareStock_Report_Data)
            ' Checked first so that no query runs for a reversed range. The ByRef dates and the
            ' column list are left untouched.
            If (dateFrom > dateTo) Then
                errorInfo = "The start date is after the end date."
                Return reportList
            End If
            ' FIND_IN_SET needs the list without spaces, so "1, 2" becomes "1,2".
            Dim invIDs As String = inventoryIDList.Replace(" ", "")

            stockCardColumnList = New List(Of StockCardColumn_Data)
            ' Query binds @ids and @dateTo to every statement, even when, as here, the SQL does
            ' not use them. Each reader is closed before the next Query, since a MySqlConnection
            ' allows only one open reader at a time.
            Using reader As MySqlDataReader = Query(objCnn, "SELECT DocumentTypeID, DocumentTypeName, DocumentTypeHeader, MovementInStock, IsSale, IsWaste " &
                                                    "FROM documenttype WHERE MovementInStock <> 0 ORDER BY DocumentTypeID", invIDs, dateTo)
                While (reader.Read)
                    stockCardColumnList.Add(New StockCardColumn_Data With {.DocumentTypeID = reader.GetInt32(0), .ColumnGroupName = reader.GetString(1),
                        .GroupHeader = reader.GetString(2), .MovementInStock = reader.GetInt32(3), .IsSale = reader.GetBoolean(4), .IsWaste = reader.GetBoolean(5)})
                End While
            End Using

            Dim shopList As New List(Of CompareStockPerShop_Data), shopIDList As New List(Of Integer)
            ' Ordering by the FIND_IN_SET position keeps the caller's list order, so "4, 1" yields
            ' inventory 4 first, and ids with no inventory row are dropped. shopList and
            ' shopIDList are parallel: index i in both names the same inventory.
            Using reader As MySqlDataReader = Query(objCnn, "SELECT InventoryID, InventoryCode, InventoryName FROM inventory " &
                                                    "WHERE FIND_IN_SET(InventoryID, @ids) ORDER BY FIND_IN_SET(InventoryID, @ids)", invIDs, dateTo)
                While (reader.Read)
                    shopIDList.Add(reader.GetInt32(0))
                    shopList.Add(New CompareStockPerShop_Data With {.InventoryCode = reader.GetString(1), .InventoryName = reader.GetString(2)})
                End While
            End Using

            Dim lines As New List(Of Line)
            ' Every document up to dateTo is loaded, with no lower bound, because a count before
            ' dateFrom is the starting point of a period. The rows are then filtered in memory.
            Using reader As MySqlDataReader = Query(objCnn, "SELECT d.InventoryID, d.DocumentTypeID, d.DocumentDate, l.MaterialID, SUM(l.Amount) " &
                                                    "FROM document d JOIN docdetail l ON l.DocumentID = d.DocumentID WHERE FIND_IN_SET(d.InventoryID, @ids) " &
                                                    "AND d.DocumentDate <= @dateTo GROUP BY d.InventoryID, d.DocumentTypeID, d.DocumentDate, l.MaterialID", invIDs, dateTo)
                While (reader.Read)
                    lines.Add(New Line With {.InventoryID = reader.GetInt32(0), .DocumentTypeID = reader.GetInt32(1), .DocumentDate = reader.GetDateTime(2),
                                             .MaterialID = reader.GetInt32(3), .Amount = reader.GetDecimal(4)})
                End While
            End Using

            ' Only count documents inside dateFrom to dateTo decide which counts and materials the
            ' report covers.
            Dim countLines As List(Of Line) = lines.Where(Function(l) l.DocumentTypeID = stockCountDocType And l.DocumentDate >= dateFrom).ToList
            ' countDates(i) holds the distinct count dates of inventory shopIDList(i) in ascending
            ' order, and is empty when it has none in the range.
            Dim countDates As List(Of List(Of Date)) = shopIDList.Select(Function(id) countLines.Where(Function(l) l.InventoryID = id).
                Select(Function(l) l.DocumentDate).Distinct.OrderBy(Function(d) d).ToList).ToList
            Dim usedDates As List(Of Date)
            If (isSummaryReport = True) Then
                ' Summary: every count date in the range, duplicates included, since only Min and
                ' Max are read.
                usedDates = countLines.Select(Function(l) l.DocumentDate).ToList
            Else
                ' Weekly: each inventory's last count, skipping inventories without one. With a
                ' count 7 days ago in inventory 1 and none in inventory 4, both report dates
                ' become that one day.
                usedDates = countDates.Where(Function(d) d.Count > 0).Select(Function(d) d.Last).ToList
            End If
            If (usedDates.Count = 0) Then
                errorInfo = "There is no stock count of these inventories between the dates."
                Return reportList
            End If
            ' Earliest and latest of the dates the report uses, returned for the caller's heading.
            stockStartDate = usedDates.Min
            stockEndDate = usedDates.Max

            ' Starting at -1 makes the first material row open a group header and a department
            ' header.
            Dim lastGroupID As Integer = -1, lastDeptID As Integer = -1
            ' Only materials that appear in a count inside the range are read. countLines is
            ' non-empty here, so the id list is too. Rows arrive sorted by group, department and
            ' code, which the header logic depends on.
            Using reader As MySqlDataReader = Query(objCnn, "SELECT g.MaterialGroupID, g.MaterialGroupName, d.MaterialDeptID, d.MaterialDeptName, m.MaterialID, " &
                                                    "m.MaterialCode, m.MaterialName, m.UnitName FROM materials m JOIN materialdept d ON d.MaterialDeptID = m.MaterialDeptID " &
                                                    "JOIN materialgroup g ON g.MaterialGroupID = d.MaterialGroupID WHERE FIND_IN_SET(m.MaterialID, @ids) " &
                                                    "ORDER BY g.MaterialGroupID, d.MaterialDeptID, m.MaterialCode",
                                                    String.Join(",", countLines.Select(Function(l) l.MaterialID).Distinct), dateTo)
                While (reader.Read)
                    Dim matID As Integer = reader.GetInt32(4)
                    If (reader.GetInt32(0) <> lastGroupID) Then
                        lastGroupID = reader.GetInt32(0)
                        ' Resetting the department forces a department header under each new
                        ' group, even if the department id repeats.
                        lastDeptID = -1
                        ' A group header has MaterialDeptID and MaterialID both -1, which is how
                        ' callers tell it from a department header, where only MaterialID is -1.
                        reportList.Add(NewRow(New Material_Data With {.MaterialDeptID = -1, .MaterialID = -1, .MaterialGroupName = reader.GetString(1)}))
                    End If
                    If (reader.GetInt32(2) <> lastDeptID) Then
                        lastDeptID = reader.GetInt32(2)
                        reportList.Add(NewRow(New Material_Data With {.MaterialDeptID = lastDeptID, .MaterialID = -1, .MaterialDeptName = reader.GetString(3)}))
                    End If

                    ' Weekly rows get a single entry, Nothing, so each material gives one row
                    ' whose date comes from each inventory's own last count.
                    Dim rowDates As New List(Of Date) From {Nothing}
                    If (isSummaryReport = True) Then
                        ' Summary: one row per distinct date on which any inventory counted this
                        ' material, ascending. For example, counts 7 days ago and today give two
                        ' rows.
                        rowDates = countLines.Where(Function(l) l.MaterialID = matID).Select(Function(l) l.DocumentDate).Distinct.OrderBy(Function(d) d).ToList
                    End If
                    For Each rowDate As Date In rowDates
                        reportList.Add(NewRow(New Material_Data With {.MaterialDeptID = lastDeptID, .MaterialID = matID, .MaterialCode = reader.GetString(5),
                                                                      .MaterialName = reader.GetString(6), .UnitName = reader.GetString(7), .DocumentDate = rowDate}))
                    Next
                End While
            End Using

            ' one entry per inventory: a weekly row at the inventory's last count, a summary row at its own date (blank where the inventory has no count then)
            For Each row As CompareStock_Report_Data In reportList
                For i As Integer = 0 To shopList.Count - 1
                    ' LastOrDefault gives Nothing for an inventory with no count, which
                    ' CompareStock shows as blank cells.
                    Dim countDate As Date = countDates(i).LastOrDefault
                    If (isSummaryReport = True And row.MaterialData.MaterialID <> -1) Then
                        ' The date is kept when the inventory made any count that day, of any
                        ' material, so a counted inventory may show 0 for a material it did not
                        ' count.
                        countDate = If(countDates(i).Contains(row.MaterialData.DocumentDate), row.MaterialData.DocumentDate, Nothing)
                    End If
                    ' Header rows also pass through CompareStock, which returns only the
                    ' inventory's code, name and date for them.
                    row.CompareStockPerShopList.Add(CompareStock(shopList(i), shopIDList(i), row.MaterialData.MaterialID, countDate, lines, stockCardColumnList, stockCountDocType, decimalDigit))
                Next
            Next
            Return reportList
        End Function

        Private Shared Function NewRow(matData As Material_Data) As CompareStock_Report_Data
            Return New CompareStock_Report_Data With {.MaterialData = matData}
        End Function

        ' The figures of one material in one inventory's count at countDate, over the period from the inventory's count before it
        Private Shared Function CompareStock(shop As CompareStockPerShop_Data, invID As Integer, matID As Integer, countDate As Date, lines As List(Of Line),
                                             columnList As List(Of StockCardColumn_Data), stockCountDocType As Integer, decimalDigit As Integer) As CompareStockPerShop_Data
            ' A new object per row, copying only code and name from the shared inventory entry, so
            ' rows never share cell lists.
            Dim compareData As New CompareStockPerShop_Data With {.InventoryCode = shop.InventoryCode, .InventoryName = shop.InventoryName}
            compareData.StockCountData.StockCountDate = countDate
            If (matID = -1) Then Return compareData

            Dim numFormat As String = "N" & decimalDigit
            ' The period starts at the latest count of this inventory, of any material, before
            ' countDate, or at Date.MinValue when there is none. For a missing countDate nothing
            ' is earlier, so prevDate is Date.MinValue too.
            Dim prevDate As Date = lines.Where(Function(l) l.InventoryID = invID And l.DocumentTypeID = stockCountDocType And l.DocumentDate < countDate).
                Select(Function(l) l.DocumentDate).DefaultIfEmpty(Date.MinValue).Max
            Dim matLines As List(Of Line) = lines.Where(Function(l) l.InventoryID = invID And l.MaterialID = matID).ToList
            ' The expected stock starts from this material's amount in that earlier count, or 0 if
            ' it was not counted then.
            Dim inStock As Decimal = matLines.Where(Function(l) l.DocumentTypeID = stockCountDocType And l.DocumentDate = prevDate).Sum(Function(l) l.Amount)
            Dim sale As Decimal = 0, waste As Decimal = 0
            For Each column As StockCardColumn_Data In columnList
                ' The window (prevDate, countDate] leaves out movements on the day of the earlier
                ' count and takes in those on the count day itself.
                Dim amount As Decimal = matLines.Where(Function(l) l.DocumentTypeID = column.DocumentTypeID And l.DocumentDate > prevDate And l.DocumentDate <= countDate).Sum(Function(l) l.Amount)
                ' A missing count gives empty cells rather than zeros. "N" formatting follows the
                ' current culture, so large amounts get group separators.
                compareData.StockCardList.Add(New StockCard_Data With {.ColumnName = column.ColumnGroupName, .DisplayAmount = If(countDate = Nothing, "", amount.ToString(numFormat))})
                ' Example: an earlier count of 10, a receipt of 20 at +1, then an issue of 1, a
                ' sale of 10 and waste of 2 at -1 give 10 + 20 - 1 - 10 - 2 = 17.
                inStock += column.MovementInStock * amount
                If (column.IsSale) Then sale += amount
                If (column.IsWaste) Then waste += amount
            Next
            ' Without a count, the StockCountData strings stay Nothing.
            If (countDate = Nothing) Then Return compareData

            Dim counted As Decimal = matLines.Where(Function(l) l.DocumentTypeID = stockCountDocType And l.DocumentDate = countDate).Sum(Function(l) l.Amount)
            ' Positive means more was counted than expected: counted 18 against 17 expected gives
            ' 1.
            Dim diff As Decimal = counted - inStock
            With compareData.StockCountData
                .Display_StockAmount = inStock.ToString(numFormat)
                .Display_CountAmount = counted.ToString(numFormat)
                .Display_DiffAmount = diff.ToString(numFormat)
                ' The difference as a percentage of sales, or 0 when nothing was sold: 1 / 10 *
                ' 100 = 10.00.
                .Display_CompareWithSaleAmountPercent = If(sale = 0, 0D, diff / sale * 100).ToString(numFormat)
                ' The same over waste plus sales: 1 / (2 + 10) * 100 = 8.33 with two digits.
                .Display_CompareWithWasteAndSalePercent = If(waste + sale = 0, 0D, diff / (waste + sale) * 100).ToString(numFormat)
            End With
            Return compareData
        End Function

        Private Shared Function Query(objCnn As MySqlConnection, strSQL As String, idList As String, dateTo As Date) As MySqlDataReader
            Dim cmd As New MySqlCommand(strSQL, objCnn)
            cmd.Parameters.AddWithValue("@ids", idList)
            cmd.Parameters.AddWithValue("@dateTo", dateTo)
            Return cmd.ExecuteReader
        End Function
    End Class

End Namespace
