Namespace POSInventoryPOROModule

    Public Class Document_Data
    End Class

    Public Class POSInventoryPOROModule
        Private objDB As POSMySQL.POSControl.CDBUtil
        Private objCnn As MySqlConnection
        Private staffID As Integer, inventoryID As Integer, langID As Integer

        ''' <summary>
        ''' Only keeps the database handles and the staff, inventory and language ids. The fields
        ''' are private and set nowhere else.
        ''' </summary>
        Public Sub New(objDB As POSMySQL.POSControl.CDBUtil, objCnn As MySqlConnection, staffID As Integer, inventoryID As Integer, langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.staffID = staffID
            Me.inventoryID = inventoryID
            Me.langID = langID
        End Sub
    End Class

End Namespace
