Namespace POSInventoryPOROModule
    ''' <summary>
    ''' Filled by ListInventory: InventoryID comes from ProductLevelID and InventoryName from
    ''' ProductLevelName.
    ''' </summary>
    Public Class ListInventory_Data
        Public InventoryID As Integer
        Public InventoryName As String
    End Class

    ''' <summary>
    ''' One row from SearchDocuments. The two inventory names and DocumentRefNumber are empty
    ''' strings when the joined row is missing, and DueDate is Nothing when the column is NULL.
    ''' </summary>
    Public Class SearchDocumentResult_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
        Public DocumentNumber As String
        Public DocumentStatus As Integer
        Public DocumentInventoryID As Integer
        Public DocumentToInventoryID As Integer
        Public DocumentInvetoryName As String
        Public DocumentToInventoryName As String
        Public DocumentRefNumber As String
        Public DocumentDate As Date
        Public DueDate As Date?
        Public DocumentNote As String
    End Class

    ''' <summary>
    ''' One row from Batch_SearchRequestBatch. DocumentRefShopID holds the batch's InventoryID
    ''' column, not a shop column.
    ''' </summary>
    Public Class SearchDocumentBatchResult_Data
        Public DocumentBatchID As Integer
        Public DocumentShopID As Integer
        Public DocumentRefShopID As Integer
        Public BatchNumber As String
        Public BatchDate As Date
        Public BatchStatus As Integer
        Public BatchNote As String
    End Class

    ''' <summary>
    ''' Filled by RequestPrepareBatch_LoadDocumentBatchDetail and passed to
    ''' RequestPrepareBatch_AddDocumentDataInToBatch, whose UPDATE writes both values into each
    ''' document.
    ''' </summary>
    Public Class RequestAndPrepareBatch_Data
        Public BatchID As Integer
        Public ShopID As Integer
    End Class

    ''' <summary>
    ''' Key of one document: DocumentID together with ShopID, the pair every document lookup here
    ''' matches on.
    ''' </summary>
    Public Class Document_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
    End Class

    'Searches a shop's documents and request batches, and puts request documents into batches
    Public Class POSInventoryPOROModule
        'Status: -1 for every status, else one status or a comma-separated list of them
        Private Const StatusRule As String = " AND (@status = '-1' OR FIND_IN_SET({0}, @status))"

        ''' <summary>
        ''' Both are set once by the constructor and shared by every method. The connection must
        ''' already be open before RequestPrepareBatch_AddDocumentDataInToBatch runs, because
        ''' BeginTransaction needs an open connection.
        ''' </summary>
        Private ReadOnly db As CDBUtil
        Private ReadOnly cnn As MySqlConnection

        'Each search names its own inventory; staffID, invID and langID are not needed here
        Public Sub New(ByVal db As CDBUtil, ByVal cnn As MySqlConnection, ByVal staffID As Integer, ByVal invID As Integer, ByVal langID As Integer)
            Me.db = db
            Me.cnn = cnn
        End Sub

        Public Function ListInventoryName(ByVal staffRoleID As Integer, ByVal documentTypeID As Integer, ByRef list As List(Of ListInventory_Data), ByRef msg As String) As Boolean
            ' Only inventories linked to the staff role for this one document type are returned,
            ' unlike Shops.InventoryDefault, which covers every type.
            Return ListInventory("SELECT p.ProductLevelID, p.ProductLevelName FROM staffroleinventory s INNER JOIN productlevel p ON p.ProductLevelID = s.InventoryID WHERE s.StaffRoleID = @id AND s.DocumentTypeID = @documentTypeID ORDER BY p.ProductLevelID", staffRoleID, documentTypeID, list, msg)
        End Function

        Public Function ListInventoryViewForSelectInventory(ByVal invID As Integer, ByVal documentTypeID As Integer, ByRef list As List(Of ListInventory_Data), ByRef msg As String) As Boolean
            ' Inventories that invID can see for the document type, read from inventoryview. Both
            ' queries name their id @id so that ListInventory can bind either one.
            Return ListInventory("SELECT p.ProductLevelID, p.ProductLevelName FROM inventoryview v INNER JOIN productlevel p ON p.ProductLevelID = v.ViewInventoryID WHERE v.InventoryID = @id AND v.DocumentTypeID = @documentTypeID ORDER BY p.ProductLevelID", invID, documentTypeID, list, msg)
        End Function

        Private Function ListInventory(ByVal sql As String, ByVal id As Integer, ByVal documentTypeID As Integer, ByRef list As List(Of ListInventory_Data), ByRef msg As String) As Boolean
            Try
                ' Rows are gathered in a local list, and list is assigned only after the loop, so
                ' on a failure the caller's list keeps its old value and msg holds the error.
                Dim result As New List(Of ListInventory_Data)
                For Each row As DataRow In db.List(sql, cnn, "@id", id, "@documentTypeID", documentTypeID).Rows
                    result.Add(New ListInventory_Data With {.InventoryID = CInt(row("ProductLevelID")), .InventoryName = CStr(row("ProductLevelName"))})
                Next
                list = result
                Return True
            Catch ex As Exception
                msg = ex.Message
                Return False
            End Try
        End Function

        'Documents of that type issued by invID to one of toInvList
        Public Function SearchTransferOrRequestDocument(ByVal documentTypeID As Integer, ByVal status As String, ByVal startDate As Date, ByVal endDate As Date, ByVal invID As Integer, ByVal toInvList As String, ByVal delivery As Boolean, ByVal includeNoDelivery As Boolean) As List(Of SearchDocumentResult_Data)
            ' StatusRule becomes AND (@status = '-1' OR FIND_IN_SET(d.DocumentStatus, @status)).
            ' For example, status "2,3" keeps documents in status 2 or 3, and "-1" keeps all of
            ' them. FIND_IN_SET does not trim, so toInvList "321, 322" matches 321 but not 322,
            ' and an empty toInvList matches nothing.
            Return SearchDocuments("d.InventoryID = @invID AND FIND_IN_SET(d.ToInventoryID, @invList)" & String.Format(StatusRule, "d.DocumentStatus"), documentTypeID, status, startDate, endDate, invID, toInvList, delivery, includeNoDelivery)
        End Function

        'Request documents that ask invID to send goods, issued by one of fromInvList
        Public Function SearchRequestDocumentToCreateNewTransferDocument(ByVal requestTypeID As Integer, ByVal statusList As String, ByVal startDate As Date, ByVal endDate As Date, ByVal fromInvList As String, ByVal invID As Integer, ByVal delivery As Boolean, ByVal includeNoDelivery As Boolean) As List(Of SearchDocumentResult_Data)
            ' This is the same rule as SearchTransferOrRequestDocument with the direction swapped:
            ' invID must be the destination, and the issuing inventory must be in fromInvList.
            Return SearchDocuments("d.ToInventoryID = @invID AND FIND_IN_SET(d.InventoryID, @invList)" & String.Format(StatusRule, "d.DocumentStatus"), requestTypeID, statusList, startDate, endDate, invID, fromInvList, delivery, includeNoDelivery)
        End Function

        'Documents that ask invID to send goods and are in no batch yet
        Public Function Batch_SearchRequestDocumentForAddToBatch(ByVal documentTypeID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal invID As Integer, ByVal delivery As Boolean, ByVal includeNoDelivery As Boolean) As List(Of SearchDocumentResult_Data)
            ' The clause tests neither status nor an inventory list. A document drops out of this
            ' search as soon as its BatchID is set, for example by
            ' RequestPrepareBatch_AddDocumentDataInToBatch.
            Return SearchDocuments("d.ToInventoryID = @invID AND d.BatchID IS NULL", documentTypeID, "-1", startDate, endDate, invID, "", delivery, includeNoDelivery)
        End Function

        'Transfer documents sent to invID by one of fromInvList that are not received yet
        Public Function SearchTransferDocumentToCreateNewRODocument(ByVal transferTypeID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal fromInvList As String, ByVal invID As Integer) As List(Of SearchDocumentResult_Data)
            ' Statuses 2 and 3 are fixed in the clause. With delivery and includeNoDelivery both
            ' False, the date range is tested on DocumentDate, and a missing due date never adds a
            ' row.
            Return SearchDocuments("d.ToInventoryID = @invID AND FIND_IN_SET(d.InventoryID, @invList) AND d.DocumentStatus IN (2, 3)", transferTypeID, "-1", startDate, endDate, invID, fromInvList, False, False)
        End Function

        'invID's receive documents, with the number of the transfer each was made from
        Public Function SearchROFromTransferDocument(ByVal documentTypeID As Integer, ByVal status As String, ByVal startDate As Date, ByVal endDate As Date, ByVal invID As Integer) As List(Of SearchDocumentResult_Data)
            ' RefNumber comes from the LEFT JOIN in SearchDocuments and is empty when the document
            ' references nothing. Only the issuing inventory is matched here, with no list of
            ' other inventories.
            Return SearchDocuments("d.InventoryID = @invID" & String.Format(StatusRule, "d.DocumentStatus"), documentTypeID, status, startDate, endDate, invID, "", False, False)
        End Function

        Public Function StockCountAndRequest_SearchDocument(ByVal documentTypeID As Integer, ByVal status As String, ByVal startDate As Date, ByVal endDate As Date, ByVal invID As Integer, ByVal toInvList As String, ByVal delivery As Boolean, ByVal includeNoDelivery As Boolean) As List(Of SearchDocumentResult_Data)
            ' Passes every argument straight through, so the result is exactly that of
            ' SearchTransferOrRequestDocument.
            Return SearchTransferOrRequestDocument(documentTypeID, status, startDate, endDate, invID, toInvList, delivery, includeNoDelivery)
        End Function

        'invID's batches of that type in those statuses
        Public Function Batch_SearchRequestBatch(ByVal documentTypeID As Integer, ByVal statusList As String, ByVal startDate As Date, ByVal endDate As Date, ByVal invID As Integer, ByVal delivery As Boolean, ByVal includeNoDelivery As Boolean) As List(Of SearchDocumentBatchResult_Data)
            Dim result As New List(Of SearchDocumentBatchResult_Data)
            ' The status rule and date rule are the ones SearchDocuments uses, applied here to
            ' BatchStatus, BatchDate and the batch's DueDate.
            Dim sql As String = "SELECT b.BatchID, b.ShopID, b.InventoryID, b.BatchNumber, b.BatchDate, b.BatchStatus, b.BatchNote FROM documentbatch b" &
                " WHERE b.DocumentTypeID = @documentTypeID AND b.InventoryID = @invID" & String.Format(StatusRule, "b.BatchStatus") & DateRule("b.BatchDate", "b.DueDate", delivery) & " ORDER BY b.BatchDate, b.BatchID"
            For Each row As DataRow In db.List(sql, cnn, "@documentTypeID", documentTypeID, "@invID", invID, "@status", statusList, "@startDate", startDate.Date, "@endDate", endDate.Date, "@includeNoDelivery", includeNoDelivery).Rows
                ' A NULL in BatchNumber or BatchNote makes CStr throw and fails the whole search.
                result.Add(New SearchDocumentBatchResult_Data With {.DocumentBatchID = CInt(row("BatchID")), .DocumentShopID = CInt(row("ShopID")), .DocumentRefShopID = CInt(row("InventoryID")),
                    .BatchNumber = CStr(row("BatchNumber")), .BatchDate = CDate(row("BatchDate")), .BatchStatus = CInt(row("BatchStatus")), .BatchNote = CStr(row("BatchNote"))})
            Next
            Return result
        End Function

        'A row matches when the day of its date (its due date with delivery) lies from startDate to endDate;
        'with includeNoDelivery rows with no due date match as well
        Private Function DateRule(ByVal dateColumn As String, ByVal dueDateColumn As String, ByVal delivery As Boolean) As String
            ' BETWEEN binds tighter than OR, so the two halves are alternatives. For example, with
            ' delivery False and startDate = endDate = day D, a document dated D at 15:00 matches
            ' because DATE drops the time. With delivery True, a NULL due date makes BETWEEN yield
            ' NULL, so such a row matches only through @includeNoDelivery.
            Return " AND (DATE(" & If(delivery, dueDateColumn, dateColumn) & ") BETWEEN @startDate AND @endDate OR (@includeNoDelivery AND " & dueDateColumn & " IS NULL))"
        End Function

        Private Function SearchDocuments(ByVal where As String, ByVal documentTypeID As Integer, ByVal status As String, ByVal startDate As Date, ByVal endDate As Date, ByVal invID As Integer, ByVal invList As String, ByVal delivery As Boolean, ByVal includeNoDelivery As Boolean) As List(Of SearchDocumentResult_Data)
            Dim result As New List(Of SearchDocumentResult_Data)
            ' where is pasted after the type check with AND already written, so each caller's
            ' clause begins with a condition. The LEFT JOINs keep documents whose inventories or
            ' referenced document are missing, and the reference is matched on both id and shop.
            Dim sql As String = "SELECT d.DocumentID, d.ShopID, d.DocumentNumber, d.DocumentStatus, d.InventoryID, d.ToInventoryID, f.ProductLevelName AS InventoryName, t.ProductLevelName AS ToInventoryName," &
                " r.DocumentNumber AS RefNumber, d.DocumentDate, d.DueDate, d.DocumentNote FROM document d" &
                " LEFT JOIN productlevel f ON f.ProductLevelID = d.InventoryID LEFT JOIN productlevel t ON t.ProductLevelID = d.ToInventoryID" &
                " LEFT JOIN document r ON r.DocumentID = d.RefDocumentID AND r.ShopID = d.RefDocumentShopID" &
                " WHERE d.DocumentTypeID = @documentTypeID AND " & where & DateRule("d.DocumentDate", "d.DueDate", delivery) & " ORDER BY d.DocumentDate, d.DocumentID"
            ' Every search binds the same seven parameters whether or not its clause uses them.
            ' The dates are cut to midnight with .Date so they compare by day against DATE(...).
            For Each row As DataRow In db.List(sql, cnn, "@documentTypeID", documentTypeID, "@status", status, "@invID", invID, "@invList", invList, "@startDate", startDate.Date, "@endDate", endDate.Date, "@includeNoDelivery", includeNoDelivery).Rows
                ' ToString on a DBNull gives an empty string, so missing names and reference
                ' numbers come back empty. The other columns go through CInt, CStr or CDate and
                ' throw on NULL, except DueDate, which becomes Nothing.
                result.Add(New SearchDocumentResult_Data With {.DocumentID = CInt(row("DocumentID")), .DocumentShopID = CInt(row("ShopID")), .DocumentNumber = CStr(row("DocumentNumber")),
                    .DocumentStatus = CInt(row("DocumentStatus")), .DocumentInventoryID = CInt(row("InventoryID")), .DocumentToInventoryID = CInt(row("ToInventoryID")),
                    .DocumentInvetoryName = row("InventoryName").ToString, .DocumentToInventoryName = row("ToInventoryName").ToString, .DocumentRefNumber = row("RefNumber").ToString,
                    .DocumentDate = CDate(row("DocumentDate")), .DueDate = If(IsDBNull(row("DueDate")), Nothing, CType(row("DueDate"), Date?)), .DocumentNote = CStr(row("DocumentNote"))})
            Next
            Return result
        End Function

        Public Function RequestPrepareBatch_LoadDocumentBatchDetail(ByVal batchID As Integer, ByVal shopID As Integer, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer, ByRef batchData As RequestAndPrepareBatch_Data, ByRef msg As String) As Boolean
            ' The batch is found by BatchID and ShopID together, so the same BatchID under another
            ' shop does not match.
            Dim dt As DataTable = db.List("SELECT BatchID, ShopID FROM documentbatch WHERE BatchID = @batchID AND ShopID = @shopID", cnn, "@batchID", batchID, "@shopID", shopID)
            ' When no row is found, batchData keeps its old value and False is returned with a
            ' message naming both keys.
            If dt.Rows.Count = 0 Then
                msg = "Batch " & batchID & " of shop " & shopID & " does not exist"
                Return False
            End If
            batchData = New RequestAndPrepareBatch_Data With {.BatchID = CInt(dt.Rows(0)("BatchID")), .ShopID = CInt(dt.Rows(0)("ShopID"))}
            Return True
        End Function

        'Puts each document, documentIDs(i) of shop shopIDs(i), into the batch; none when one of them does not exist
        Public Function RequestPrepareBatch_AddDocumentDataInToBatch(ByVal documentIDs() As Integer, ByVal shopIDs() As Integer, ByVal batchData As RequestAndPrepareBatch_Data, ByRef msg As String) As Boolean
            ' All updates share one transaction, so either every listed document goes into the
            ' batch or, at the first missing one, none does. Empty arrays commit an empty
            ' transaction and return True.
            Using transaction As MySqlTransaction = cnn.BeginTransaction()
                ' shopIDs is read at the same index, so it needs at least as many items as
                ' documentIDs; extra shop ids are ignored.
                For i As Integer = 0 To documentIDs.Length - 1
                    Dim cmd As New MySqlCommand("UPDATE document SET BatchID = @batchID, BatchShopID = @batchShopID WHERE DocumentID = @documentID AND ShopID = @shopID", cnn, transaction)
                    cmd.Parameters.AddWithValue("@batchID", batchData.BatchID)
                    cmd.Parameters.AddWithValue("@batchShopID", batchData.ShopID)
                    cmd.Parameters.AddWithValue("@documentID", documentIDs(i))
                    cmd.Parameters.AddWithValue("@shopID", shopIDs(i))
                    ' 0 rows means no document has this DocumentID and ShopID pair. For example,
                    ' adding 1-320 and then 99-320 also undoes the update already made to document
                    ' 1.
                    If cmd.ExecuteNonQuery() = 0 Then
                        transaction.Rollback()
                        msg = "Document " & documentIDs(i) & " of shop " & shopIDs(i) & " does not exist"
                        Return False
                    End If
                Next
                ' Reached only when every UPDATE matched a row.
                transaction.Commit()
            End Using
            Return True
        End Function

        Public Function LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal copy As Boolean, ByRef newDocumentID As Integer, ByRef newShopID As Integer, ByRef documentData As Document_Data, ByRef msg As String) As Boolean
            ' newDocumentID and newShopID are read from the found row, which the WHERE ties to
            ' documentID and shopID, so they equal the inputs. All three ByRef outputs are set
            ' only when the row exists.
            Dim dt As DataTable = db.List("SELECT DocumentID, ShopID FROM document WHERE DocumentID = @documentID AND ShopID = @shopID", cnn, "@documentID", documentID, "@shopID", shopID)
            If dt.Rows.Count = 0 Then
                msg = "Document " & documentID & " of shop " & shopID & " does not exist"
                Return False
            End If
            newDocumentID = CInt(dt.Rows(0)("DocumentID"))
            newShopID = CInt(dt.Rows(0)("ShopID"))
            documentData = New Document_Data With {.DocumentID = newDocumentID, .DocumentShopID = newShopID}
            Return True
        End Function
    End Class
End Namespace
