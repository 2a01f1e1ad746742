Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports pRoMiSeLanguage

Namespace ClsWebInventory

    ''' <summary>
    ''' One id/name pair from LoadShops. ProductLevelID and ProductLevelName hold whatever the
    ''' query's first two columns are, which is an inventory or an inventory group depending on the
    ''' caller.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelID As Integer
        Public ProductLevelName As String
    End Class

    Public Class Staff_Data
        Public StaffFirstName As String, StaffLastName As String
    End Class

    ''' <summary>
    ''' Text is what the list shows and Value is what is posted back: a Gregorian year, a month 1 to
    ''' 12 or a day 1 to 31.
    ''' </summary>
    Public Class DropDownListDate_Data
        Public Text As String, Value As Integer
    End Class

    ''' <summary>
    ''' GetPropertyValue returns it with PropertyID 0 and PropertyValue Nothing when programproperty
    ''' has no rows.
    ''' </summary>
    Public Class PropertyValue_Data
        Public PropertyID As Integer, PropertyValue As String
    End Class

    Public Class Shops
        ''' <summary>
        ''' Ends in a WHERE clause so callers can append AND conditions and their own ORDER BY. The
        ''' join to staffroleinventory limits rows to inventories linked to the role.
        ''' </summary>
        Private Const InventorySQL As String = "SELECT i.InventoryID, i.InventoryName FROM inventory i JOIN staffroleinventory r ON r.InventoryID = i.InventoryID WHERE r.StaffRoleID = @role"

        ' The inventories that the staff role may use
        Public Shared Sub InventoryDefault(objDB As CDBUtil, objCnn As MySqlConnection, staffRoleID As Integer, ByRef listShop As List(Of Shop_Data), ByRef errMsg As String)
            Try
                listShop = LoadShops(objCnn, InventorySQL & " ORDER BY i.InventoryID", staffRoleID, "")
            Catch ex As Exception
                ' On failure only errMsg is set and listShop keeps what the caller passed in, so
                ' callers must check errMsg rather than the list.
                errMsg = ex.Message
            End Try
        End Sub

        ' The first program property
        Public Shared Function GetPropertyValue(objDB As CDBUtil, objCnn As MySqlConnection) As PropertyValue_Data
            ' Returned even without a row, so callers never get Nothing. ORDER BY with LIMIT 1
            ' picks the lowest PropertyID.
            Dim propData As New PropertyValue_Data
            Using reader As MySqlDataReader = New MySqlCommand("SELECT PropertyID, PropertyValue FROM programproperty ORDER BY PropertyID LIMIT 1", objCnn).ExecuteReader
                If (reader.Read) Then
                    propData.PropertyID = reader.GetInt32(0)
                    propData.PropertyValue = reader.GetString(1)
                End If
            End Using
            Return propData
        End Function

        ' The inventory groups that hold an inventory the staff role may use
        Public Shared Function GetInventoryGroupFromMasterShopForStock(objDB As CDBUtil, objCnn As MySqlConnection, staffRoleID As Integer) As List(Of Shop_Data)
            ' DISTINCT is needed because the joins give one row per permitted inventory, so a
            ' group with two such inventories would otherwise be listed twice. Group ids come back
            ' in ProductLevelID.
            Return LoadShops(objCnn, "SELECT DISTINCT g.InventoryGroupID, g.InventoryGroupName FROM inventorygroup g JOIN inventory i ON i.InventoryGroupID = g.InventoryGroupID " &
                            "JOIN staffroleinventory r ON r.InventoryID = i.InventoryID WHERE r.StaffRoleID = @role ORDER BY g.InventoryGroupID", staffRoleID, "")
        End Function

        ' The inventories of the groups in the list ("1, 2") that the staff role may use
        Public Shared Function GetInventoryFromMasterShopForStock(objDB As CDBUtil, objCnn As MySqlConnection, staffRoleID As Integer, inventoryGroupIDList As String) As List(Of Shop_Data)
            ' FIND_IN_SET wants commas without spaces, so REPLACE turns "1, 2" into "1,2" before
            ' matching group ids 1 and 2. An empty list matches no group, and the result is empty.
            Return LoadShops(objCnn, InventorySQL & " AND FIND_IN_SET(i.InventoryGroupID, REPLACE(@groups, ' ', '')) ORDER BY i.InventoryID", staffRoleID, inventoryGroupIDList)
        End Function

        Private Shared Function LoadShops(objCnn As MySqlConnection, strSQL As String, staffRoleID As Integer, groupIDList As String) As List(Of Shop_Data)
            Dim listShop As New List(Of Shop_Data)
            Dim cmd As New MySqlCommand(strSQL, objCnn)
            cmd.Parameters.AddWithValue("@role", staffRoleID)
            cmd.Parameters.AddWithValue("@groups", groupIDList)
            Using reader As MySqlDataReader = cmd.ExecuteReader
                While (reader.Read)
                    listShop.Add(New Shop_Data With {.ProductLevelID = reader.GetInt32(0), .ProductLevelName = reader.GetString(1)})
                End While
            End Using
            Return listShop
        End Function

        Public Class DropDownListDate
            ' The last yearCount years; Text in the language (Buddhist era in Thai)
            Public Shared Function Year(langID As Integer, yearCount As Integer) As List(Of DropDownListDate_Data)
                Dim listDate As New List(Of DropDownListDate_Data)
                ' Counts up to the current year Y: yearCount 3 gives Y-2, Y-1, Y, oldest first. A
                ' yearCount of 0 or less gives an empty list.
                For y As Integer = Now.Year - yearCount + 1 To Now.Year
                    ' Only the year of January 1 is formatted, in the culture FormatDateTime picks
                    ' from langID. Text changes with the language while Value stays the Gregorian
                    ' year.
                    listDate.Add(New DropDownListDate_Data With {.Text = New MyDateTime().FormatDateTime(New Date(y, 1, 1), "yyyy", langID, Nothing), .Value = y})
                Next
                Return listDate
            End Function

            Public Shared Function Month(langID As Integer) As List(Of DropDownListDate_Data)
                Dim listDate As New List(Of DropDownListDate_Data)
                For m As Integer = 1 To 12
                    ' The fixed year 2000 only supplies a valid date. "MMMM" prints the month's
                    ' full name, and Value is its number.
                    listDate.Add(New DropDownListDate_Data With {.Text = New MyDateTime().FormatDateTime(New Date(2000, m, 1), "MMMM", langID, Nothing), .Value = m})
                Next
                Return listDate
            End Function

            Public Shared Function Day(langID As Integer) As List(Of DropDownListDate_Data)
                Dim listDate As New List(Of DropDownListDate_Data)
                ' Always 1 to 31 whatever the month, so a date built from the three lists, such as
                ' day 31 with month 2, need not exist.
                For d As Integer = 1 To 31
                    listDate.Add(New DropDownListDate_Data With {.Text = d.ToString, .Value = d})
                Next
                Return listDate
            End Function
        End Class
    End Class

    Public Class Staffs
        ''' <summary>
        ''' Returns True and sets stfData only when the staff row exists. No row gives False with
        ''' errMsg untouched, and an exception gives False with the message, so the two failures
        ''' differ only by errMsg.
        ''' </summary>
        Public Shared Function StaffInfo(objDB As CDBUtil, objCnn As MySqlConnection, staffID As Integer, ByRef stfData As Staff_Data, ByRef errMsg As String) As Boolean
            Try
                Dim cmd As New MySqlCommand("SELECT StaffFirstName, StaffLastName FROM staffs WHERE StaffID = @staffID", objCnn)
                cmd.Parameters.AddWithValue("@staffID", staffID)
                Using reader As MySqlDataReader = cmd.ExecuteReader
                    ' Returning inside Using still disposes the reader.
                    If (reader.Read = False) Then Return False
                    stfData = New Staff_Data With {.StaffFirstName = reader.GetString(0), .StaffLastName = reader.GetString(1)}
                End Using
                Return True
            Catch ex As Exception
                errMsg = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class InventoryUtil
        ' The text of the item at itemIndex, else defaultText
        Public Shared Function GetLangText(listLang As List(Of Language_Data), itemIndex As Integer, defaultText As String) As String
            ' Lets callers take items of ListLangInfo's result by position without checking its
            ' length: an index past the end, or an item whose text is empty, yields defaultText.
            If (itemIndex < listLang.Count AndAlso listLang(itemIndex).Lang <> "") Then
                Return listLang(itemIndex).Lang
            End If
            Return defaultText
        End Function
    End Class

End Namespace
