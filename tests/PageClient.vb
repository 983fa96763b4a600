'Sends requests to the running page and puts the tests' rows into its database
Public Module PageClient
    ''' <summary>
    ''' Redirects are not followed, so tests can read the 302 status and its Location header.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
    Public ReadOnly DbName As String = Environment.GetEnvironmentVariable("DB_NAME")
    ''' <summary>
    ''' Both are fixed once per run, so every row a test writes carries the same day; LongAgo is two
    ''' months earlier.
    ''' </summary>
    Public ReadOnly Today As Date = Date.Today
    Public ReadOnly LongAgo As Date = Date.Today.AddMonths(-2)

    Public Function GetPage(query As String) As HttpResponseMessage
        ' Blocks on the task. APP_URL must be the page address without a query string.
        Return Client.GetAsync(Environment.GetEnvironmentVariable("APP_URL") & "?" & query).Result
    End Function

    Public Function Html(response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    'Posts the form back as a browser does: the page's hidden fields, the control that posts, and the fields given as name, value pairs
    Public Function PostBack(query As String, page As String, target As String, ParamArray fields() As String) As HttpResponseMessage
        Dim form As New List(Of KeyValuePair(Of String, String))
        ' Only __VIEWSTATE and __EVENTVALIDATION are copied, and only where name comes before
        ' value in the tag.
        For Each m As Match In Regex.Matches(page, "name=""(__VIEWSTATE|__EVENTVALIDATION)""[^>]*value=""([^""]*)""")
            form.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, m.Groups(2).Value))
        Next
        ' __EVENTTARGET tells ASP.NET Web Forms which control raised the postback.
        form.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", target))
        ' A list rather than a dictionary, so a name such as chk can be sent several times. An odd
        ' trailing name is dropped.
        For i As Integer = 0 To fields.Length - 2 Step 2
            form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Client.PostAsync(Environment.GetEnvironmentVariable("APP_URL") & "?" & query, New FormUrlEncodedContent(form)).Result
    End Function

    'The values of a drop-down list's options
    Public Function Options(page As String, name As String) As String()
        ' Singleline lets .*? cross line breaks and stop at the first </select>. When no list has
        ' that name, the result is an empty array.
        Dim list As String = Regex.Match(page, "<select name=""" & name & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(list, "value=""([^""]*)""").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Public Function Exec(sql As String, ParamArray parameters() As Object) As Object
        Return ExecIn(DbName, sql, parameters)
    End Function

    Public Function ExecIn(database As String, sql As String, ParamArray parameters() As Object) As Object
        ' Each call opens and closes its own connection to the local server, separate from the
        ' page's connection.
        Using cnn As New MySqlConnection($"Server=127.0.0.1;Port={Environment.GetEnvironmentVariable("DB_PORT")};Database={database};User ID={Environment.GetEnvironmentVariable("DB_USER")};Password={Environment.GetEnvironmentVariable("DB_PASSWORD")};CharSet=utf8mb4")
            cnn.Open()
            Dim cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To parameters.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
            Next
            ' Returns the first column of the first row, Nothing when there are no rows, and
            ' DBNull for a NULL value. Multi-statement SQL, such as the script in Shops, runs in
            ' this one call.
            Return cmd.ExecuteScalar()
        End Using
    End Function

    'Shops n, n + 1 and n + 2, where n deals with n + 1 and n + 2 for the document type, and none of n's documents or batches
    Public Sub Shops(n As Integer, documentTypeID As Integer, Optional database As String = Nothing)
        database = If(database, DbName)
        ' For example, n = 320 deletes and recreates shops 320, 321 and 322 and lets 320 see 321
        ' and 322 for the type, so tests can be rerun on the same ids. Documents of shops 321 and
        ' 322 are not deleted.
        ExecIn(database, "DELETE FROM document WHERE ShopID = @n; DELETE FROM documentbatch WHERE ShopID = @n; DELETE FROM inventoryview WHERE InventoryID = @n;" &
               "DELETE FROM productlevel WHERE ProductLevelID BETWEEN @n AND @n + 2;" &
               "INSERT INTO productlevel VALUES (@n, CONCAT('Shop ', @n)), (@n + 1, CONCAT('Shop ', @n + 1)), (@n + 2, CONCAT('Shop ', @n + 2));" &
               "INSERT INTO inventoryview VALUES (@n, @n + 1, @type), (@n, @n + 2, @type)", "@n", n, "@type", documentTypeID)
    End Sub

    Public Sub Document(id As Integer, shopID As Integer, documentTypeID As Integer, number As String, status As Integer, invID As Integer, toInvID As Integer, documentDate As Date,
                        Optional dueDate As Date? = Nothing, Optional refDocumentID As Integer? = Nothing, Optional batchID As Integer? = Nothing, Optional database As String = Nothing)
        ' Values follow the table's column order. A missing due date, reference or batch is stored
        ' as NULL, and the reference shop and batch shop are set to shopID only when their id is
        ' given.
        ExecIn(If(database, DbName), "INSERT INTO document VALUES (@id, @shop, @type, @number, @status, @inv, @toInv, @date, @due, 'note', @ref, @refShop, @batch, @batchShop)",
               "@id", id, "@shop", shopID, "@type", documentTypeID, "@number", number, "@status", status, "@inv", invID, "@toInv", toInvID, "@date", documentDate, "@due", dueDate,
               "@ref", refDocumentID, "@refShop", If(refDocumentID.HasValue, shopID, Nothing), "@batch", batchID, "@batchShop", If(batchID.HasValue, shopID, Nothing))
    End Sub

    Public Sub Batch(id As Integer, shopID As Integer, documentTypeID As Integer, number As String, status As Integer, invID As Integer, batchDate As Date)
        ' Always writes to DbName, with a NULL due date and the note 'note'.
        Exec("INSERT INTO documentbatch VALUES (@id, @shop, @type, @inv, @number, @status, @date, NULL, 'note')",
             "@id", id, "@shop", shopID, "@type", documentTypeID, "@inv", invID, "@number", number, "@status", status, "@date", batchDate)
    End Sub

    Public Sub AssertShows(page As String, shown() As String, notShown() As String)
        For Each number As String In shown
            ' Spaces are stripped, and the number must stand alone between > and <, so R1 does not
            ' match R10.
            Assert.Contains(">" & number & "<", page.Replace(" ", ""))
        Next
        For Each number As String In notShown
            Assert.DoesNotContain(">" & number & "<", page.Replace(" ", ""))
        Next
    End Sub
End Module
