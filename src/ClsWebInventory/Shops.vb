Namespace ClsWebInventory
    ''' <summary>
    ''' One inventory as ToShops reads it from a productlevel row: ProductLevelID and
    ''' ProductLevelName.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelID As Integer
        Public ProductLevelName As String
    End Class

    Public Class IPConnection_Data
        Public IPConnection As String
        Public DatabaseName As String
    End Class

    Public Class DropDownListDate_Data
        Public Text As String
        Public Value As Integer
    End Class

    Public Class ListItem_Data
        Public Text As String
        Public Value As Integer
    End Class

    Public Class Shops
        'Inventories that the staff role works from, for any document type
        Public Shared Function InventoryDefault(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal staffRoleID As Integer, ByRef shops As List(Of Shop_Data), ByRef msg As String) As Boolean
            ' On success shops is replaced by a new list, which may be empty. On any failure shops
            ' keeps its old value, the error text goes to msg and False is returned.
            Try
                ' DISTINCT is needed because no document type is filtered here, so an inventory
                ' linked to the role for several document types would otherwise appear once per
                ' type.
                shops = ToShops(db.List("SELECT DISTINCT p.ProductLevelID, p.ProductLevelName FROM staffroleinventory s INNER JOIN productlevel p ON p.ProductLevelID = s.InventoryID WHERE s.StaffRoleID = @staffRoleID ORDER BY p.ProductLevelID", cnn, "@staffRoleID", staffRoleID))
                Return True
            Catch ex As Exception
                msg = ex.Message
                Return False
            End Try
        End Function

        Public Shared Function GetIPConnection(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal connectionID As Integer, ByRef msg As String) As List(Of IPConnection_Data)
            ' Errors are caught and only written to msg, so an empty list can mean either no
            ' matching row or a failure. msg is not cleared on success, so the caller must clear
            ' it first to tell these apart.
            Dim result As New List(Of IPConnection_Data)
            Try
                For Each row As DataRow In db.List("SELECT IPConnection, DatabaseName FROM ipconnection WHERE IPConnectionID = @connectionID", cnn, "@connectionID", connectionID).Rows
                    ' A NULL in either column makes CStr throw partway through the loop, and the
                    ' rows read before it are still returned.
                    result.Add(New IPConnection_Data With {.IPConnection = CStr(row("IPConnection")), .DatabaseName = CStr(row("DatabaseName"))})
                Next
            Catch ex As Exception
                msg = ex.Message
            End Try
            Return result
        End Function

        'The page falls back on every shop when no inventory is set up for the document type
        Public Shared Function GetInventoryView(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal invID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' Every productlevel row goes through ToShops, ordered by ProductLevelID.
            Return ToShops(db.List("SELECT ProductLevelID, ProductLevelName FROM productlevel ORDER BY ProductLevelID", cnn))
        End Function

        Public Shared Function GetToInventoryView(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal fromInvID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' The destination list is built by the same call, so the from and to choices hold the
            ' same inventories.
            Return GetInventoryView(db, cnn, fromInvID, staffRoleID)
        End Function

        Private Shared Function ToShops(ByVal dt As DataTable) As List(Of Shop_Data)
            Dim result As New List(Of Shop_Data)
            For Each row As DataRow In dt.Rows
                ' A DBNull in either column makes CInt or CStr throw, so a single row without a
                ' name fails the whole list.
                result.Add(New Shop_Data With {.ProductLevelID = CInt(row("ProductLevelID")), .ProductLevelName = CStr(row("ProductLevelName"))})
            Next
            Return result
        End Function

        Public Class DropDownListDate
            ''' <summary>
            ''' Indexed from 0, so month m is ThaiMonths(m - 1). Month reads it only for langID 1.
            ''' </summary>
            Private Shared ReadOnly ThaiMonths() As String = {"มกราคม", "กุมภาพันธ์", "มีนาคม", "เมษายน", "พฤษภาคม", "มิถุนายน", "กรกฎาคม", "สิงหาคม", "กันยายน", "ตุลาคม", "พฤศจิกายน", "ธันวาคม"}

            'From years years before this one to next year
            Public Shared Function Year(ByVal langID As Integer, ByVal years As Integer) As List(Of DropDownListDate_Data)
                Dim result As New List(Of DropDownListDate_Data)
                ' The bounds are read once when the loop starts. For example, in year Y with years
                ' = 2 the list is Y-2, Y-1, Y, Y+1: four items, oldest first. years = -1 gives
                ' only Y+1, and years below -1 give an empty list.
                For y As Integer = Now.Year - years To Now.Year + 1
                    result.Add(New DropDownListDate_Data With {.Text = CStr(y), .Value = y})
                Next
                Return result
            End Function

            Public Shared Function Month(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim result As New List(Of DropDownListDate_Data)
                For m As Integer = 1 To 12
                    ' Only langID 1 gives Thai names. Any other value gives the invariant
                    ' culture's English names; for example, m = 12 gives December.
                    Dim name As String = If(langID = 1, ThaiMonths(m - 1), Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(m))
                    result.Add(New DropDownListDate_Data With {.Text = name, .Value = m})
                Next
                Return result
            End Function

            Public Shared Function Day(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim result As New List(Of DropDownListDate_Data)
                ' Always 1 to 31 whatever the month; this list does not check a day against the
                ' chosen month.
                For d As Integer = 1 To 31
                    result.Add(New DropDownListDate_Data With {.Text = CStr(d), .Value = d})
                Next
                Return result
            End Function
        End Class
    End Class

    Public Class Documents
        'Document statuses: -1 all, 1 waiting for approval, 2 waiting to be received, 3 being delivered, 99 received.
        'forCreateDocument = 1 gives those of documents that another document can be made from.
        Public Shared Function Status(ByVal langID As Integer, Optional ByVal forCreateDocument As Integer = 0) As List(Of ListItem_Data)
            ' For example, forCreateDocument = 1 gives -1, 2, 3. Any other value, 0 included,
            ' gives all five in the order -1, 1, 2, 3, 99.
            Dim values() As Integer = If(forCreateDocument = 1, New Integer() {-1, 2, 3}, New Integer() {-1, 1, 2, 3, 99})
            Dim result As New List(Of ListItem_Data)
            For Each value As Integer In values
                ' Each label comes from StatusName in the language chosen by langID, and Value
                ' keeps the status number.
                result.Add(New ListItem_Data With {.Text = StatusName(langID, value), .Value = value})
            Next
            Return result
        End Function

        Private Shared Function StatusName(ByVal langID As Integer, ByVal status As Integer) As String
            ' Only langID 1 gives Thai. Every status not listed here, 99 included, falls into Case
            ' Else and is labelled Received.
            Select Case status
                Case -1 : Return If(langID = 1, "ทั้งหมด", "All")
                Case 1 : Return If(langID = 1, "รออนุมัติ", "Waiting for approval")
                Case 2 : Return If(langID = 1, "รอตรวจรับ", "Waiting to be received")
                Case 3 : Return If(langID = 1, "กำลังจัดส่ง", "Being delivered")
                Case Else : Return If(langID = 1, "ตรวจรับแล้ว", "Received")
            End Select
        End Function
    End Class
End Namespace
