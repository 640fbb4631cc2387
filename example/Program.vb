' The calling program's part: registers the report types, opens a batch, generates each report
' type asked for over a date range and logs it, then prints the row count of each table made.
' Usage: Example <connection string> <start yyyy-MM-dd> <end yyyy-MM-dd> [report types, e.g. 1,5,12]
Imports PreGenDataSQL.PreGenSQL
Imports pRoMiSeUtil.pRoMiSeUtil

Module Program

    ''' <summary>
    ''' Sorted by report type ID, so when no list is given the types run in ascending ID order. The
    ''' same map also validates the requested IDs and supplies the names that are printed.
    ''' </summary>
    Private ReadOnly ReportTypes As New SortedDictionary(Of Integer, String) From {
        {REPORTTYPE_SUMMARYDATA, REPORTTYPE_SUMMARYDATA_NAME}, {REPORTTYPE_SUMMARYTRAN, REPORTTYPE_SUMMARYTRAN_NAME},
        {REPORTTYPE_PAYMENTDATA, REPORTTYPE_PAYMENTDATA_NAME}, {REPORTTYPE_PROMOTIONDATA, REPORTTYPE_PROMOTIONDATA_NAME},
        {REPORTTYPE_HOURLYDATA, REPORTTYPE_HOURLYDATA_NAME}, {REPORTTYPE_SUMMARYPROMOTION, REPORTTYPE_SUMMARYPROMOTION_NAME},
        {REPORTTYPE_PAYMENTJALDETRO, REPORTTYPE_PAYMENTJALDETRO_NAME}, {REPORTTYPE_SESSIONSUMMARY, REPORTTYPE_SESSIONSUMMARY_NAME},
        {REPORTTYPE_SUSHISALEFINAL, REPORTTYPE_SUSHISALEFINAL_NAME}, {REPORTTYPE_SALEHOURLYDATA, REPORTTYPE_SALEHOURLYDATA_NAME},
        {REPORTTYPE_SALEMODEDATA, REPORTTYPE_SALEMODEDATA_NAME}, {REPORTTYPE_STOCKDATA, REPORTTYPE_STOCKDATA_NAME},
        {REPORTTYPE_SALEMIX, REPORTTYPE_SALEMIX_NAME}, {REPORTTYPE_KDSPROCESSDATA, REPORTTYPE_KDSPROCESSDATA_NAME},
        {REPORTTYPE_DUMMTRANSANDPAYMENTDATA, REPORTTYPE_DUMMTRANSANDPAYMENTDATA_NAME},
        {REPORTTYPE_PRODUCTREPORT_SALENONSALE, REPORTTYPE_PRODUCTREPORT_SALENONSALE_NAME},
        {REPORTTYPE_SALESUMMARYFROMORDERDETAIL, REPORTTYPE_SALESUMMARYFROMORDERDETAIL_NAME},
        {REPORTTYPE_SUMMARYDATABYSALEMODE, REPORTTYPE_SUMMARYDATABYSALEMODE_NAME},
        {REPORTTYPE_CALCULATESALEDATAFOREXPORT, REPORTTYPE_CALCULATESALEDATAFOREXPORT_NAME},
        {REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT, REPORTTYPE_PRODUCTINFLEXIBLEPRODUCT_NAME}}

    Function Main(ByVal args As String()) As Integer
        Dim generate As IEnumerable(Of Integer) = ReportTypes.Keys
        ' Integer.Parse throws on a non-numeric entry before any usage message. The Select is
        ' lazy, so parsing runs again at each enumeration. Duplicates pass validation, so "1,1"
        ' generates type 1 twice.
        If args.Length > 3 Then generate = args(3).Split(","c).Select(AddressOf Integer.Parse)
        ' With fewer than three arguments, generate is still every key, so only the length test
        ' can fail. Exit code 2 marks a usage error, and 1 is kept for failed reports.
        If args.Length < 3 OrElse Not generate.All(AddressOf ReportTypes.ContainsKey) Then
            Console.Error.WriteLine("Usage: Example <connection string> <start yyyy-MM-dd> <end yyyy-MM-dd> [report types, e.g. 1,5,12]")
            Return 2
        End If
        ' ParseExact throws on any other format, ending the run before a connection or batch
        ' exists.
        Dim startDate As Date = Date.ParseExact(args(1), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim endDate As Date = Date.ParseExact(args(2), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)

        Dim dbUtil As New CDBUtil
        Dim failed As Integer = 0
        Using cnn As New MySqlConnection(args(0))
            cnn.Open()
            ' Each registered type is passed with its name as both name arguments, together with
            ' the table read once beforehand.
            CheckAndCreateSummarySettingReportTypeAndReportLog(dbUtil, cnn)
            Dim registered As DataTable = ListReportSummaryReportType(dbUtil, cnn)
            For Each reportType As KeyValuePair(Of Integer, String) In ReportTypes
                CheckAndInsertSummaryReportType(dbUtil, cnn, registered, reportType.Key, reportType.Value, reportType.Value)
            Next

            ' The returned batch ID ties together the shop list and every per-type log row written
            ' below.
            Dim batchID As Integer = InsertNewReportBatchLog(dbUtil, cnn, FormatDateTimeForMySQL(Now))
            Dim shops As DataTable = ListAllShopData(dbUtil, cnn)
            ' Shop IDs are joined as a comma list, for example "1,2,5".
            InsertNewReportBatchShop(dbUtil, cnn, batchID, String.Join(",", shops.Rows.Cast(Of DataRow).Select(Function(r) r("ProductLevelID").ToString())))

            For Each reportType As Integer In generate
                ' Status 1 is logged before the work. It is then updated to 2 on success or 3 with
                ' the exception message.
                InsertNewReportLog(dbUtil, cnn, batchID, reportType, 1, "Start", FormatDateTimeForMySQL(Now), FormatDateTimeForMySQL(Now), FormatDateForMySQL(startDate), FormatDateForMySQL(endDate))
                Try
                    ' The report key is passed as an empty string, so the type is built from
                    ' startDate and endDate rather than from a key.
                    PreGenSummaryDataProcessToDatabase(dbUtil, cnn, "", reportType, startDate, endDate)
                    UpdateReportLog(dbUtil, cnn, batchID, reportType, 2, "Success", FormatDateTimeForMySQL(Now), FormatDateTimeForMySQL(Now))
                    Console.WriteLine("{0,2} {1,-28} success", reportType, ReportTypes(reportType))
                Catch ex As Exception
                    ' The error is counted, and the loop goes on to the next type instead of
                    ' stopping the batch.
                    failed += 1
                    UpdateReportLog(dbUtil, cnn, batchID, reportType, 3, ex.Message, FormatDateTimeForMySQL(Now), FormatDateTimeForMySQL(Now))
                    Console.WriteLine("{0,2} {1,-28} failed: {2}", reportType, ReportTypes(reportType), ex.Message)
                End Try
            Next
            ' The batch is closed after every requested type has run, whether or not some failed.
            UpdateSuccessReportBatchLog(dbUtil, cnn, batchID, FormatDateTimeForMySQL(Now))

            Console.WriteLine()
            For Each row As DataRow In dbUtil.List("SHOW TABLES", cnn).Rows
                Dim table As String = row(0).ToString()
                ' The prefix match ignores case, so the "dummytran" prefix also picks up
                ' DummyTranPayment.
                If table.StartsWith("summary_", StringComparison.OrdinalIgnoreCase) OrElse table.StartsWith("export_", StringComparison.OrdinalIgnoreCase) OrElse table.StartsWith("dummytran", StringComparison.OrdinalIgnoreCase) Then
                    ' The table name comes from SHOW TABLES and is wrapped in backticks for the
                    ' COUNT query.
                    Console.WriteLine("{0,-42} {1,5} rows", table, dbUtil.List("SELECT COUNT(*) FROM `" & table & "`", cnn).Rows(0)(0))
                End If
            Next
        End Using
        ' The exit code is 0 only when no report type failed.
        Return If(failed = 0, 0, 1)
    End Function

End Module
