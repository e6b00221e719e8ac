' Lets the user find case records by a free-text search or a multi-field filter, shows them in a
' list, opens a chosen case in a tab, exports the current result to Excel in one of four layouts,
' and copies the result's mobile numbers to the clipboard. Search and btnFilter_Click fetch from
' CoreData on a thread-pool thread and hand the result back through the Dispatcher. There a run
' number decides whether the result is still the newest, and only then is it stored in list and
' bound to the list box. The Excel reports and the SMS copy read list rather than the list box.
' The job combo is filled once, on its first drop-down, under a lock, and the two date boxes mask
' their digits into a four/two/two form with slashes as the user types.
Imports System.Threading
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Controls

''' <summary>
''' Every lookup combo is filled in the constructor except the job combo, which LoadJobs fills on
''' first drop-down. Both result paths write list and the list box on the UI thread, and the exports
''' and SMS copy depend only on list.
''' </summary>
Public Class SearchCaseView

    ' گرفتن لیست جاب ها یک بار در طول عمر صفحه
    Private _jobsLoaded As Boolean = False
    ''' <summary>
    ''' _jobsLoaded turns true only after a successful fetch; _jobsLoading marks a fetch in flight.
    ''' Together they let LoadJobs run at most one fetch at a time and stop fetching after one has
    ''' succeeded. A failed fetch leaves both false, so the next drop-down tries again.
    ''' </summary>
    Private _jobsLoading As Boolean = False
    ''' <summary>
    ''' Guards the check-and-set of the two job flags in LoadJobs, so two calls cannot both pass the
    ''' check and queue two fetches.
    ''' </summary>
    Private _lockObj As New Object()

    ' ذخیره مقدار جاب فعلی با لاک
    Private _currentJobValue As Object = Nothing

    ' ذخیره لیست رکوردها برای استخراج شماره ها
    Dim fulllist As IEnumerable(Of CaseDto)
    ''' <summary>
    ''' Holds the last search or filter result, replaced whole by each run. Both the Excel export
    ''' and the SMS copy read it, so they follow the newest run; an older run that finishes later
    ''' is dropped by its run number.
    ''' </summary>
    Dim list As IEnumerable(Of CaseDto)
    ''' <summary>
    ''' Run counter shared by Search and btnFilter_Click. Each run increments it on the UI thread
    ''' and keeps its own copy, and its callback applies results only if the counter still equals
    ''' that copy. Example: a search takes number 5 and a filter then takes 6; when search 5 returns
    ''' last, it finds 6 and discards its result.
    ''' </summary>
    Dim runNo As Integer

    ' LoadJobs - مدیریت لاک
    Private Sub LoadJobs()
        ' The test and the set happen under one lock, so a second call arriving at the same time
        ' sees _jobsLoading already true and returns.
        SyncLock _lockObj
            If _jobsLoaded OrElse _jobsLoading Then
                Return
            End If
            ' Set before the work is queued, so a drop-down opened again during the fetch returns
            ' at once instead of starting another.
            _jobsLoading = True
        End SyncLock

        ' اجرا در ترد جداگانه
        ThreadPool.QueueUserWorkItem(
            Sub()
                ' ComboSources.GetJobs runs on a pool thread so the drop-down opens without
                ' waiting; only its result is handed to the UI thread.
                Try
                    ' دریافت رسته های صنفی
                    Dim jobs As List(Of ComboItem) = ComboSources.GetJobs()

                    ' پس از پر کردن، آپدیت کنترل ها در ترد UI
                    Dispatcher.BeginInvoke(
                        Sub()
                            ' The binding and the flag changes run in the BeginInvoke callback, so
                            ' the combo is touched only on the UI thread that owns it, and the job
                            ' list is bound once for the page's lifetime.
                            cmbJobName.ItemsSource = jobs
                            _jobsLoaded = True
                            _jobsLoading = False

                            ' اعمال مقدار انتخاب شده و بازگردانی مقدار فعلی
                            If _currentJobValue IsNot Nothing Then
                                cmbJobName.SelectedValue = _currentJobValue
                            End If
                        End Sub)
                Catch ex As Exception
                    ' هندل کردن خطا در ترد UI
                    Dispatcher.BeginInvoke(
                        Sub()
                            ' On failure only _jobsLoading is cleared and _jobsLoaded stays false,
                            ' so the next drop-down queues a new fetch. The error text is shown on
                            ' the UI thread.
                            _jobsLoading = False
                            MessageBox.Show("لیست رسته های صنفی بارگذاری نشد" & vbCrLf & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.[Error])
                        End Sub)
                End Try
            End Sub)
    End Sub


    ''' <summary>
    ''' Exports every non-null case with one column per CaseDto property, except the three excluded
    ''' names, to a new workbook through late-bound COM. Row 0 of the array holds the headers and
    ''' rows 1 to N hold the cases, and the whole array is written to the sheet in a single Value2
    ''' assignment.
    ''' </summary>
    Private Sub Report1()
        ' Saved so the Finally block can restore the thread culture that is switched to en-US for
        ' the Excel calls, whether the export succeeds or throws.
        Dim origCulture = Thread.CurrentThread.CurrentCulture
        Try
            Dim objDataArray As Object(,)
            Dim totalRows As Integer
            Dim totalColumns As Integer

            ' Null entries are dropped first, so totalRows counts only real cases and GetValue
            ' never receives a null target.
            Dim clist As List(Of CaseDto) = list.Where(Function(x) x IsNot Nothing).ToList()

            ' If every entry was null there is nothing to write, and the method returns before
            ' Excel is started.
            If clist.Count = 0 Then
                Return
            End If

            Dim excludedNames As New List(Of String)
            excludedNames.Add("roleType")
            excludedNames.Add("RoleTypeText")
            excludedNames.Add("Partners")

            ' Columns come from reflection, so any property added to CaseDto becomes an export
            ' column unless its name is added to excludedNames. Column order is whatever order
            ' GetProperties returns.
            Dim properties = GetType(CaseDto).GetProperties().Where(Function(p) Not excludedNames.Contains(p.Name)).ToArray()

            totalRows = clist.Count
            totalColumns = properties.Length

            ' ReDim bounds are inclusive, so the array has totalRows + 1 rows (header plus data)
            ' and totalColumns columns. Example: 3 cases and 20 kept properties give a 4 × 20
            ' array, written to A1:T4.
            ReDim objDataArray(totalRows, totalColumns - 1)
            ' ثبت هدر
            For colIndex As Integer = 0 To totalColumns - 1
                Dim propInfo = properties(colIndex)
                Dim displayName = propInfo.Name
                ' A column's header is the DisplayNameFaAttribute Name when the attribute is
                ' present and its Name is non-empty; otherwise the raw property name is used.
                Dim displayAttr As DisplayNameFaAttribute = DirectCast(System.Attribute.GetCustomAttribute(propInfo, GetType(DisplayNameFaAttribute)), DisplayNameFaAttribute)
                If displayAttr IsNot Nothing AndAlso Not String.IsNullOrEmpty(displayAttr.Name) Then
                    displayName = displayAttr.Name
                End If
                objDataArray(0, colIndex) = displayName
            Next

            ' Data rows start at array row 1 because row 0 holds the headers.
            For rowIndex As Integer = 0 To totalRows - 1
                For colIndex As Integer = 0 To totalColumns - 1
                    Dim propInfo = properties(colIndex)
                    Dim value = propInfo.GetValue(clist(rowIndex), Nothing)

                    ' A property whose name matches one of the names tested below has its raw
                    ' value passed through the matching FixInput method; every other property is
                    ' written as read. The match is by exact name string, so a renamed CaseDto
                    ' property no longer gets its conversion until its name here is changed too.
                    If propInfo.Name = "Gender" Then
                        value = FixInput.Gender(value)
                    End If

                    If propInfo.Name = "Education" Then
                        value = FixInput.Education(value)
                    End If

                    If propInfo.Name = "MilitaryStatus" Then
                        value = FixInput.MilitaryStatus(value)
                    End If

                    If propInfo.Name = "MaritalStatus" Then
                        value = FixInput.MaritalStatus(value)
                    End If

                    If propInfo.Name = "Insurance" Then
                        value = FixInput.Insurance(value)
                    End If

                    If propInfo.Name = "Ownershipr" Then
                        value = FixInput.Ownership(value)
                    End If

                    If propInfo.Name = "FuelType" Then
                        value = FixInput.FuelType(value)
                    End If

                    If propInfo.Name = "SubsidyType" Then
                        value = FixInput.SubsidyType(value)
                    End If

                    If propInfo.Name = "PlateType" Then
                        value = FixInput.PlateType(value)
                    End If

                    If propInfo.Name = "Holiday" Then
                        value = FixInput.Holiday(value)
                    End If

                    If propInfo.Name = "HouseStatus" Then
                        value = FixInput.HouseStatus(value)
                    End If

                    If propInfo.Name = "LicenseType" Then
                        value = FixInput.LicenseType(value)
                    End If

                    If propInfo.Name = "Grade" Then
                        value = FixInput.Grade(value)
                    End If

                    If propInfo.Name = "Status" Then
                        value = FixInput.Status(value)
                    End If

                    If propInfo.Name = "LegalType" Then
                        value = FixInput.LegalType(value)
                    End If

                    ' Every cell is stored as a string, and Nothing becomes an empty string, so
                    ' the array handed to Excel holds no nulls.
                    objDataArray(rowIndex + 1, colIndex) = If(value Is Nothing, "", value.ToString())
                Next
            Next

            ' Excel
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            ' Excel is started by ProgID with late binding, so every member used on these Object
            ' variables is resolved at run time. A missing or failing member throws into the outer
            ' Catch.
            Dim xlApp As Object = CreateObject("Excel.Application")
            Dim xlSheet As Object = xlApp.Workbooks.Add().Worksheets(1)

            xlSheet.DisplayRightToLeft = True
            Dim xlStart As Object = xlSheet.Range("A1")

            ' Cells takes a 1-based row and column, so the far corner is row totalRows + 1 (one
            ' header row) and column totalColumns, which matches the array's size.
            Dim xlEnd As Object = xlSheet.Cells(totalRows + 1, totalColumns)
            Dim xlRange As Object = xlSheet.Range(xlStart, xlEnd)
            ' The text format is set before the values are written, so Excel keeps each cell as
            ' text instead of turning digit strings such as IDs or phone numbers into numbers.
            xlRange.NumberFormat = "@"
            xlRange.Value2 = objDataArray

            ' A row-height failure is logged but not raised, so the workbook is still shown.
            Try
                xlRange.RowHeight = 20
            Catch ex As Exception
                Logger.Log("Excel RowHeight Error : ", ex)
            End Try

            xlSheet.Columns.AutoFit()
            ' Excel becomes visible only after data and layout are in place. The workbook is left
            ' open and unsaved for the user.
            xlApp.Visible = True
        Catch ex As Exception
            ' Any other failure, including Excel not being available to CreateObject, is logged
            ' and reported with one generic message.
            Logger.Log("Case List Export Excel Error : ", ex)
            MessageBox.Show("ارسال لیست به اکسل با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Thread.CurrentThread.CurrentCulture = origCulture
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fixed seven-column print layout, A to G: number, person (first name, last name and
    ''' national ID on separate lines), job, address, phones, permit data (barcode, issue and expiry
    ''' dates) and an empty remarks column. Unlike Report1, it writes values straight from the cases
    ''' with no FixInput conversion. It then styles the sheet and applies an A4 portrait page setup.
    ''' </summary>
    Private Sub Report2()
        Dim origCulture = Thread.CurrentThread.CurrentCulture
        Try
            ' The array's upper bounds are TotalRows and 6, which gives TotalRows + 1 rows and 7
            ' columns. Example: 10 cases fill A1:G11.
            Dim TotalRows = list.Count
            Dim objDataArray(TotalRows, 6) As Object

            objDataArray(0, 0) = "شماره"
            objDataArray(0, 1) = "مشخصات فردی"
            objDataArray(0, 2) = "رسته"
            objDataArray(0, 3) = "آدرس"
            objDataArray(0, 4) = "تلفن"
            objDataArray(0, 5) = "مشخصات مجوز"
            objDataArray(0, 6) = "ملاحظات"

            For n = 0 To TotalRows - 1
                objDataArray(n + 1, 0) = list(n).CaseId
                ' vbLf inside a value becomes a line break in the cell once WrapText is set below,
                ' which is why the data rows are given a fixed, taller height.
                objDataArray(n + 1, 1) = list(n).FirstName & vbLf & list(n).LastName & vbLf & list(n).NationalId
                objDataArray(n + 1, 2) = list(n).JobName
                objDataArray(n + 1, 3) = list(n).WorkAddress & " " & list(n).WorkAddressNo
                objDataArray(n + 1, 4) = list(n).Mobile & vbLf & list(n).WorkPhone
                objDataArray(n + 1, 5) = list(n).Barcode & vbLf & list(n).IssueDate & vbLf & list(n).ExpiryDate
                objDataArray(n + 1, 6) = ""
            Next

            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

            Dim xlApp As Object = CreateObject("Excel.Application")
            Dim xlSheet As Object = xlApp.Workbooks.Add().Worksheets(1)

            ' The three ranges are the whole table, the header row and the data rows; their last
            ' row is TotalRows + 1 because row 1 holds the headers.
            Dim xlAll As Object = xlSheet.Range("A1:G" & TotalRows + 1)
            Dim xlHeader As Object = xlSheet.Range("A1:G1")
            Dim xlData As Object = xlSheet.Range("A2:G" & TotalRows + 1)

            ' راست چین باشد
            xlSheet.DisplayRightToLeft = True

            ' فونت تهوما ثابت
            xlSheet.Cells.Font.Name = "Tahoma"
            xlSheet.Cells.Font.Size = 11

            ' رنج دیتا
            Dim xlStart As Object = xlSheet.Range("A1")
            Dim xlEnd As Object = xlSheet.Range("G" & TotalRows + 1)
            Dim xlRange As Object = xlSheet.Range(xlStart, xlEnd)
            xlRange.NumberFormat = "@"
            xlRange.Value2 = objDataArray

            ' بالا تصحیح عرض ستون ها
            xlSheet.Columns("A:G").ColumnWidth = xlSheet.Columns("A:G").ColumnWidth

            ' تنظیم ویتون ستون ها
            Try
                ' Widths are in Excel character units, and together with WrapText they decide
                ' where the multi-line cells break.
                xlSheet.Columns("A").ColumnWidth = 6
                xlSheet.Columns("B").ColumnWidth = 14
                xlSheet.Columns("C").ColumnWidth = 10
                xlSheet.Columns("D").ColumnWidth = 20
                xlSheet.Columns("E").ColumnWidth = 13
                xlSheet.Columns("F").ColumnWidth = 13
                xlSheet.Columns("G").ColumnWidth = 12
            Catch ex As Exception
                Logger.Log("Excel Set Column Width Error : ", ex)
            End Try

            ' Each formatting group sits in its own Try, so one failing COM call is logged while
            ' the remaining groups and the page setup still run.
            Try
                ' align در کل جدول
                xlAll.HorizontalAlignment = -4108 ' xlCenter
                xlAll.VerticalAlignment = -4108 ' xlCenter
                xlAll.WrapText = True

            Catch ex As Exception
                Logger.Log("Excel Alignment Error : ", ex)
            End Try

            Try
                ' Every cell border gets line style 1 and weight 1, then BorderAround draws the
                ' outer frame of the table.
                Dim borders As Object = xlAll.Borders
                borders.LineStyle = 1
                borders.Weight = 1
                xlAll.BorderAround(1, 3)
            Catch ex As Exception
                Logger.Log("Excel Border Style Error : ", ex)
            End Try

            ' استایل رنگ و فونت هدر
            Try
                ' Header styling comes after the sheet-wide Tahoma 11, so the header's size 10 and
                ' bold override it for row 1 only.
                With xlHeader
                    .Font.Size = 10
                    .Font.Bold = True
                    .RowHeight = 30
                    .Interior.Color = RGB(220, 220, 220)
                End With
            Catch ex As Exception
                Logger.Log("Excel Header Style Error : ", ex)
            End Try

            ' ارتفاع سطرهای داده
            Try
                ' Data rows get a fixed height because their cells hold up to three lines each in
                ' columns B and F.
                xlData.RowHeight = 45
            Catch ex As Exception
                Logger.Log("Excel RowHeight Error : ", ex)
            End Try

            ' نمایش ساخت فایل
            xlApp.Visible = True

            ' دستور نمایش همزمان
            xlApp.ScreenUpdating = True

            ' اجازه بدید که صفحات لود بشن و استایلهایی که اعمال کردیم رخ بدند
            System.Windows.Forms.Application.DoEvents()

            ' ایجاد وقفه ی نیم ثانیه ای
            System.Threading.Thread.Sleep(500)

            ' تنظیمات چاپ
            Try
                ' With Zoom off, one page wide and no limit in height, Excel shrinks the table to
                ' the paper width and lets the rows run onto as many pages as needed. This block
                ' runs after the sheet is shown and after the pause, which blocks the UI thread
                ' for half a second. It has its own Try, so a failing PageSetup call is only
                ' logged.
                With xlSheet.PageSetup
                    ' محدوده چاپ شامل داده ها
                    .PrintArea = "A1:G" & TotalRows + 1
                    ' Repeats header row 1 at the top of every printed page.
                    .PrintTitleRows = "$1:$1"
                    ' کاغذ A4
                    .PaperSize = 9
                    ' حالت عمودی چاپ
                    .Orientation = 1 ' xlPortrait
                    ' فاصله کناره های چپ و راست کاغذ
                    .LeftMargin = xlApp.InchesToPoints(0.3937)
                    ' 0.3937 inches is about 1 cm; InchesToPoints converts it to the points that
                    ' PageSetup expects.
                    .RightMargin = xlApp.InchesToPoints(0.3937)
                    ' فاصله کناره های بالا و پایین کاغذ
                    .TopMargin = xlApp.InchesToPoints(0.3937)
                    .BottomMargin = xlApp.InchesToPoints(0.3937)
                    ' فاصله های سرصفحه و پاصفحه
                    .HeaderMargin = xlApp.InchesToPoints(0.2)
                    .FooterMargin = xlApp.InchesToPoints(0.2)
                    ' پرینت همه فیلدها در یک صفحه
                    .Zoom = False
                    ' عرضا یک صفحه
                    .FitToPagesWide = 1
                    ' Not Specified
                    .FitToPagesTall = False
                    ' نوشتار در وسط کاغذ
                    xlSheet.PageSetup.CenterHorizontally = True
                End With
            Catch ex As Exception
                Logger.Log("Excel PageSetup Error : ", ex)
            End Try

        Catch ex As Exception
            ' The outer Catch covers building the array, starting Excel and writing the data; the
            ' formatting steps have their own handlers above.
            Logger.Log("Case List Export Excel Error : ", ex)
            MessageBox.Show("ارسال لیست به اکسل با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs on every exit, including early failures, so the UI thread's culture never stays
            ' en-US.
            Thread.CurrentThread.CurrentCulture = origCulture
        End Try
    End Sub


    ''' <summary>
    ''' Same layout, styling and page setup as Report2, with two differences: the permit column
    ''' shows the action date in place of the barcode above the issue and expiry dates, and column G
    ''' holds DebtBalance instead of an empty remarks cell.
    ''' </summary>
    Private Sub Report3()
        Dim origCulture = Thread.CurrentThread.CurrentCulture
        Try
            Dim TotalRows = list.Count
            Dim objDataArray(TotalRows, 6) As Object

            objDataArray(0, 0) = "شماره"
            objDataArray(0, 1) = "مشخصات فردی"
            objDataArray(0, 2) = "رسته"
            objDataArray(0, 3) = "آدرس"
            objDataArray(0, 4) = "تلفن"
            objDataArray(0, 5) = "مشخصات مجوز"
            objDataArray(0, 6) = "بدهی"

            For n = 0 To TotalRows - 1
                objDataArray(n + 1, 0) = list(n).CaseId
                objDataArray(n + 1, 1) = list(n).FirstName & vbLf & list(n).LastName & vbLf & list(n).NationalId
                objDataArray(n + 1, 2) = list(n).JobName
                objDataArray(n + 1, 3) = list(n).WorkAddress & " " & list(n).WorkAddressNo
                objDataArray(n + 1, 4) = list(n).Mobile & vbLf & list(n).WorkPhone
                objDataArray(n + 1, 5) = list(n).ActionDate & vbLf & list(n).IssueDate & vbLf & list(n).ExpiryDate
                ' DebtBalance goes into the array as its own value rather than joined into a
                ' multi-line string like the other columns.
                objDataArray(n + 1, 6) = list(n).DebtBalance

            Next

            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

            Dim xlApp As Object = CreateObject("Excel.Application")
            Dim xlSheet As Object = xlApp.Workbooks.Add().Worksheets(1)

            ' The ranges end at G to match the seven array columns. Changing the column count
            ' means changing these letters, the widths, the print area and the array bounds
            ' together.
            Dim xlAll As Object = xlSheet.Range("A1:G" & TotalRows + 1)
            Dim xlHeader As Object = xlSheet.Range("A1:G1")
            Dim xlData As Object = xlSheet.Range("A2:G" & TotalRows + 1)

            ' راست چین باشد
            xlSheet.DisplayRightToLeft = True

            ' فونت تهوما ثابت
            xlSheet.Cells.Font.Name = "Tahoma"
            xlSheet.Cells.Font.Size = 11

            ' رنج دیتا
            Dim xlStart As Object = xlSheet.Range("A1")
            Dim xlEnd As Object = xlSheet.Range("G" & TotalRows + 1)
            Dim xlRange As Object = xlSheet.Range(xlStart, xlEnd)
            xlRange.NumberFormat = "@"
            xlRange.Value2 = objDataArray

            ' بالا تصحیح عرض ستون ها
            xlSheet.Columns("A:G").ColumnWidth = xlSheet.Columns("A:G").ColumnWidth

            ' تنظیم ویتون ستون ها
            Try
                xlSheet.Columns("A").ColumnWidth = 6
                xlSheet.Columns("B").ColumnWidth = 14
                xlSheet.Columns("C").ColumnWidth = 10
                xlSheet.Columns("D").ColumnWidth = 20
                xlSheet.Columns("E").ColumnWidth = 13
                xlSheet.Columns("F").ColumnWidth = 13
                xlSheet.Columns("G").ColumnWidth = 12
            Catch ex As Exception
                Logger.Log("Excel Set Column Width Error : ", ex)
            End Try

            Try
                ' align در کل جدول
                xlAll.HorizontalAlignment = -4108 ' xlCenter
                xlAll.VerticalAlignment = -4108 ' xlCenter
                xlAll.WrapText = True

            Catch ex As Exception
                Logger.Log("Excel Alignment Error : ", ex)
            End Try

            Try
                Dim borders As Object = xlAll.Borders
                borders.LineStyle = 1
                borders.Weight = 1
                xlAll.BorderAround(1, 3)
            Catch ex As Exception
                Logger.Log("Excel Border Style Error : ", ex)
            End Try

            ' استایل رنگ و فونت هدر
            Try
                With xlHeader
                    .Font.Size = 10
                    .Font.Bold = True
                    .RowHeight = 30
                    .Interior.Color = RGB(220, 220, 220)
                End With
            Catch ex As Exception
                Logger.Log("Excel Header Style Error : ", ex)
            End Try

            ' ارتفاع سطرهای داده
            Try
                xlData.RowHeight = 45
            Catch ex As Exception
                Logger.Log("Excel RowHeight Error : ", ex)
            End Try

            ' نمایش ساخت فایل
            xlApp.Visible = True

            ' دستور نمایش همزمان
            xlApp.ScreenUpdating = True

            ' اجازه بدید که صفحات لود بشن و استایلهایی که اعمال کردیم رخ بدند
            System.Windows.Forms.Application.DoEvents()

            ' ایجاد وقفه ی نیم ثانیه ای
            System.Threading.Thread.Sleep(500)

            ' تنظیمات چاپ
            Try
                ' Page settings match Report2: A4 portrait, margins of about 1 cm, one page wide,
                ' and the header row repeated on each page.
                With xlSheet.PageSetup
                    ' محدوده چاپ شامل داده ها
                    .PrintArea = "A1:G" & TotalRows + 1
                    .PrintTitleRows = "$1:$1"
                    ' کاغذ A4
                    .PaperSize = 9
                    ' حالت عمودی چاپ
                    .Orientation = 1 ' xlPortrait
                    ' فاصله کناره های چپ و راست کاغذ
                    .LeftMargin = xlApp.InchesToPoints(0.3937)
                    .RightMargin = xlApp.InchesToPoints(0.3937)
                    ' فاصله کناره های بالا و پایین کاغذ
                    .TopMargin = xlApp.InchesToPoints(0.3937)
                    .BottomMargin = xlApp.InchesToPoints(0.3937)
                    ' فاصله های سرصفحه و پاصفحه
                    .HeaderMargin = xlApp.InchesToPoints(0.2)
                    .FooterMargin = xlApp.InchesToPoints(0.2)
                    ' پرینت همه فیلدها در یک صفحه
                    .Zoom = False
                    ' عرضا یک صفحه
                    .FitToPagesWide = 1
                    ' Not Specified
                    .FitToPagesTall = False
                    ' نوشتار در وسط کاغذ
                    xlSheet.PageSetup.CenterHorizontally = True
                End With
            Catch ex As Exception
                Logger.Log("Excel PageSetup Error : ", ex)
            End Try

        Catch ex As Exception
            Logger.Log("Case List Export Excel Error : ", ex)
            MessageBox.Show("ارسال لیست به اکسل با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Thread.CurrentThread.CurrentCulture = origCulture
        End Try
    End Sub

    ''' <summary>
    ''' Eight-column variant, A to H, holding Report3's data plus a trailing empty remarks column.
    ''' For the wider table the columns are set wider, data rows are 43 points high and the page is
    ''' printed in landscape.
    ''' </summary>
    Private Sub Report4()
        Dim origCulture = Thread.CurrentThread.CurrentCulture
        Try
            Dim TotalRows = list.Count
            ' Upper bounds TotalRows and 7 give TotalRows + 1 rows and eight columns, A to H.
            ' Example: 25 cases fill A1:H26.
            Dim objDataArray(TotalRows, 7) As Object

            objDataArray(0, 0) = "شماره"
            objDataArray(0, 1) = "مشخصات فردی"
            objDataArray(0, 2) = "رسته"
            objDataArray(0, 3) = "آدرس"
            objDataArray(0, 4) = "تلفن"
            objDataArray(0, 5) = "مشخصات مجوز"
            objDataArray(0, 6) = "بدهی"
            objDataArray(0, 7) = "ملاحظات"

            For n = 0 To TotalRows - 1
                objDataArray(n + 1, 0) = list(n).CaseId
                objDataArray(n + 1, 1) = list(n).FirstName & vbLf & list(n).LastName & vbLf & list(n).NationalId
                objDataArray(n + 1, 2) = list(n).JobName
                objDataArray(n + 1, 3) = list(n).WorkAddress & " " & list(n).WorkAddressNo
                objDataArray(n + 1, 4) = list(n).Mobile & vbLf & list(n).WorkPhone
                objDataArray(n + 1, 5) = list(n).ActionDate & vbLf & list(n).IssueDate & vbLf & list(n).ExpiryDate
                objDataArray(n + 1, 6) = list(n).DebtBalance
                objDataArray(n + 1, 7) = ""

            Next

            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

            Dim xlApp As Object = CreateObject("Excel.Application")
            Dim xlSheet As Object = xlApp.Workbooks.Add().Worksheets(1)

            ' The ranges here end at H. As in Report2, these letters, the widths, the print area
            ' and the array bounds must change together.
            Dim xlAll As Object = xlSheet.Range("A1:H" & TotalRows + 1)
            Dim xlHeader As Object = xlSheet.Range("A1:H1")
            Dim xlData As Object = xlSheet.Range("A2:H" & TotalRows + 1)

            ' راست چین باشد
            xlSheet.DisplayRightToLeft = True

            ' فونت تهوما ثابت
            xlSheet.Cells.Font.Name = "Tahoma"
            xlSheet.Cells.Font.Size = 11

            ' رنج دیتا
            Dim xlStart As Object = xlSheet.Range("A1")
            Dim xlEnd As Object = xlSheet.Range("H" & TotalRows + 1)
            Dim xlRange As Object = xlSheet.Range(xlStart, xlEnd)
            xlRange.NumberFormat = "@"
            xlRange.Value2 = objDataArray

            ' بالا تصحیح عرض ستون ها
            xlSheet.Columns("A:H").ColumnWidth = xlSheet.Columns("A:H").ColumnWidth

            ' تنظیم ویتون ستون ها
            Try
                ' These widths total 130 character units, against 88 in Report2 and Report3; the
                ' landscape orientation set below gives the wider table more room across the page.
                xlSheet.Columns("A").ColumnWidth = 6
                xlSheet.Columns("B").ColumnWidth = 16
                xlSheet.Columns("C").ColumnWidth = 16
                xlSheet.Columns("D").ColumnWidth = 34
                xlSheet.Columns("E").ColumnWidth = 14
                xlSheet.Columns("F").ColumnWidth = 14
                xlSheet.Columns("G").ColumnWidth = 14
                xlSheet.Columns("H").ColumnWidth = 16
            Catch ex As Exception
                Logger.Log("Excel Set Column Width Error : ", ex)
            End Try

            Try
                ' align در کل جدول
                xlAll.HorizontalAlignment = -4108 ' xlCenter
                xlAll.VerticalAlignment = -4108 ' xlCenter
                xlAll.WrapText = True

            Catch ex As Exception
                Logger.Log("Excel Alignment Error : ", ex)
            End Try

            Try
                Dim borders As Object = xlAll.Borders
                borders.LineStyle = 1
                borders.Weight = 1
                xlAll.BorderAround(1, 3)
            Catch ex As Exception
                Logger.Log("Excel Border Style Error : ", ex)
            End Try

            ' استایل رنگ و فونت هدر
            Try
                With xlHeader
                    .Font.Size = 10
                    .Font.Bold = True
                    .RowHeight = 30
                    .Interior.Color = RGB(220, 220, 220)
                End With
            Catch ex As Exception
                Logger.Log("Excel Header Style Error : ", ex)
            End Try

            ' ارتفاع سطرهای داده
            Try
                xlData.RowHeight = 43
            Catch ex As Exception
                Logger.Log("Excel RowHeight Error : ", ex)
            End Try

            ' نمایش ساخت فایل
            xlApp.Visible = True

            ' دستور نمایش همزمان
            xlApp.ScreenUpdating = True

            ' اجازه بدید که صفحات لود بشن و استایلهایی که اعمال کردیم رخ بدند
            System.Windows.Forms.Application.DoEvents()

            ' ایجاد وقفه ی نیم ثانیه ای
            System.Threading.Thread.Sleep(500)

            ' تنظیمات چاپ
            Try
                ' Orientation 2 here, versus 1 in Report2 and Report3; every other page setting is
                ' the same.
                With xlSheet.PageSetup
                    ' محدوده چاپ شامل داده ها
                    .PrintArea = "A1:H" & TotalRows + 1
                    .PrintTitleRows = "$1:$1"
                    ' کاغذ A4
                    .PaperSize = 9
                    ' حالت افقی چاپ
                    .Orientation = 2 ' xlLandscape
                    ' فاصله کناره های چپ و راست کاغذ
                    .LeftMargin = xlApp.InchesToPoints(0.3937)
                    .RightMargin = xlApp.InchesToPoints(0.3937)
                    ' فاصله کناره های بالا و پایین کاغذ
                    .TopMargin = xlApp.InchesToPoints(0.3937)
                    .BottomMargin = xlApp.InchesToPoints(0.3937)
                    ' فاصله های سرصفحه و پاصفحه
                    .HeaderMargin = xlApp.InchesToPoints(0.2)
                    .FooterMargin = xlApp.InchesToPoints(0.2)
                    ' پرینت همه فیلدها در یک صفحه
                    .Zoom = False
                    ' عرضا یک صفحه
                    .FitToPagesWide = 1
                    ' Not Specified
                    .FitToPagesTall = False
                    ' نوشتار در وسط کاغذ
                    xlSheet.PageSetup.CenterHorizontally = True
                End With
            Catch ex As Exception
                Logger.Log("Excel PageSetup Error : ", ex)
            End Try

        Catch ex As Exception
            Logger.Log("Case List Export Excel Error : ", ex)
            MessageBox.Show("ارسال لیست به اکسل با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Thread.CurrentThread.CurrentCulture = origCulture
        End Try
    End Sub

    ' جستجوی پرونده
    Private Sub Search()
        ' Clearing the count and the list box right away shows that a new run has started. list
        ' itself keeps the previous result until the new one arrives, so an export in between
        ' still uses the old result.
        Dim query As String = txtSearch.Text.Trim()
        txtCount.Text = ""
        lstResults.ItemsSource = Nothing
        ' Incremented and copied on the UI thread before the work is queued. The callback compares
        ' its copy with runNo to drop the result of any run that has since been superseded.
        runNo += 1
        Dim run As Integer = runNo
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' Fetched on the pool thread and assigned on the UI thread, so an export
                    ' never sees the list change under it.
                    Dim found = CoreData.SearchCases(query)
                    Dispatcher.BeginInvoke(
                        New Action(Sub()
                                       If run <> runNo Then Return
                                       ' list is replaced only here and in the filter callback,
                                       ' both on the UI thread, and only by the newest run.
                                       list = found
                                       lstResults.ItemsSource = list
                                       ' A Nothing or empty result hides the list box and shows
                                       ' the empty notice. A non-empty result selects the first
                                       ' case and focuses the list, so pressing Enter opens it at
                                       ' once through lstResults_KeyDown.
                                       If list IsNot Nothing AndAlso list.Count > 0 Then
                                           txtEmpty.Visibility = Windows.Visibility.Collapsed
                                           lstResults.Visibility = Windows.Visibility.Visible
                                           lstResults.SelectedIndex = 0
                                           lstResults.Focus()
                                       Else
                                           lstResults.ItemsSource = Nothing
                                           lstResults.Visibility = Windows.Visibility.Collapsed
                                           txtEmpty.Visibility = Windows.Visibility.Visible
                                       End If
                                   End Sub))
                Catch ex As Exception
                    ' A failed search shows the error but leaves list as it was, so exports still
                    ' use the previous result while the cleared list box stays empty.
                    Dispatcher.BeginInvoke(
                        New Action(Sub()
                                       MessageBox.Show("دریافت نتیجه جستجو با خطا مواجه شد" & vbCrLf & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.[Error])
                                   End Sub))
                End Try
            End Sub)
    End Sub

    ' سازنده با یک پارامتر نال ایبل
    Public Sub New(Optional caseId As Integer? = Nothing)

        ' مقداردهی اولیه کنترل ها
        InitializeComponent()

        ' منابع کمبوها
        Me.cmbStatus.ItemsSource = ComboSources.GetStatusFilter()
        ' Every combo except the job combo is filled here synchronously; the job combo waits for
        ' LoadJobs.
        Me.cmbLicenseType.ItemsSource = ComboSources.GetLicenseType()
        Me.cmbGrade.ItemsSource = ComboSources.GetGrade()
        Me.cmbGender.ItemsSource = ComboSources.GetGender()
        Me.cmbSubsidyType.ItemsSource = ComboSources.GetSubsidyType()
        Me.cmbReportType.ItemsSource = ComboSources.GetReportType()
        Me.cmbOrderBy.ItemsSource = ComboSources.GetOrderBy()

        ' مقداردهی اولیه کمبوها
        Me.cmbStatus.SelectedValue = "ALL"
        ' The selected values must exist among the values from ComboSources. Report type 1 makes
        ' Report1 the default export, and btnFilterOff_Click resets to the same three values.
        ' Setting the status to ALL just above raises cmbStatus_SelectionChanged, which disables
        ' and empties the date boxes.
        Me.cmbReportType.SelectedValue = 1
        Me.cmbOrderBy.SelectedValue = "CASE_ID"
    End Sub

    ' لود شدن
    Private Sub SearchCaseView_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Focus is deferred at Input priority, so it runs after the pending load work, when the
        ' search box can take focus.
        Me.Dispatcher.BeginInvoke(
            New Action(Sub()
                           Me.txtSearch.Focus()
                       End Sub),
            DispatcherPriority.Input)
    End Sub

    ' تنظیم لحظه ای زبان فارسی برای تکست باکس جستجو
    Private Sub txtSearch_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtSearch.GotFocus
        Try
            ' Switches the keyboard layout to Persian each time the search box gets focus. Any
            ' failure is ignored, so the focus change still completes.
            InputLanguageManager.Current.CurrentInputLanguage = New CultureInfo("fa-IR")
        Catch
        End Try
    End Sub

    ' لود کردن جاب ها در اولین باز شدن لیست
    Private Sub cmbJobName_DropDownOpened(ByVal sender As Object, ByVal e As EventArgs) Handles cmbJobName.DropDownOpened
        ' Only the first opening fetches; later calls return at once from the flag check in
        ' LoadJobs. The shared handler below, which clears the selection, also runs for this
        ' drop-down.
        LoadJobs()
    End Sub

    ' دبل کلیک روی پرونده
    Private Sub lstResults_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lstResults.MouseDoubleClick
        OpenSelectedItem()
    End Sub

    ' پرونده باز شود
    Private Sub lstResults_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lstResults.KeyDown
        ' Enter opens the selected case in the same way as a double-click; other keys pass through
        ' untouched.
        If e.Key = Key.Enter Then
            OpenSelectedItem()
        End If
    End Sub

    ''' <summary>
    ''' Opens a tab for the selected case. A missing selection, or a case with no CaseId, does
    ''' nothing. The tab key is "Case_" plus the ID, and the view is passed as a factory that builds
    ''' a CaseView for that ID rather than as a ready view.
    ''' </summary>
    Private Sub OpenSelectedItem()
        Try
            If lstResults.SelectedItem Is Nothing Then
                Return
            End If

            ' DirectCast relies on the list box items being CaseDto objects, as both result paths
            ' bind list to it. Any other item type throws and is reported by the Catch.
            Dim selectedCase As CaseDto = DirectCast(lstResults.SelectedItem, CaseDto)
            If Not selectedCase.CaseId.HasValue Then
                Return
            End If

            Dim caseId As Integer = selectedCase.CaseId.Value
            ShellView.RequestOpenTab(
                "پرونده:" & caseId.ToString(),
                Function() New CaseView(caseId),
                "Case_" & caseId
            )

        Catch ex As Exception
            Logger.Log("OpenSelectedItem : ", ex)
            MessageBox.Show(ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.[Error])
        End Try
    End Sub

    ' خالی کردن انتخاب کمبو باکس هنگام باز شدن لیست
    ' برای کمبوها مشترک است
    Private Sub cmbGender_DropDownOpened(ByVal sender As Object, ByVal e As EventArgs) Handles cmbSubsidyType.DropDownOpened, cmbLicenseType.DropDownOpened, cmbJobName.DropDownOpened, cmbGrade.DropDownOpened, cmbGender.DropDownOpened
        ' Clearing the selection on open means the user must pick again each time. Closing the
        ' list without a pick leaves the combo empty, and btnFilter_Click then sends Nothing for
        ' that filter.
        Dim cb = TryCast(sender, ComboBox)
        If cb IsNot Nothing Then
            cb.SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Char.IsDigit accepts any Unicode decimal digit, so Persian digits typed on the Persian
    ''' keyboard get through; btnFilter_Click reads them through FixInput.DigitsOnly before parsing.
    ''' </summary>
    Private Sub txtDebtBalance_PreviewTextInput(ByVal sender As Object, ByVal e As TextCompositionEventArgs) Handles txtDebtBalance.PreviewTextInput
        ' فقط اعداد
        If Not [Char].IsDigit(e.Text, 0) Then e.Handled = True
    End Sub

    ' فعال کردن کادر متنی تاریخ در صورت انتخاب هر یک از سه تعین تاریخ در نوع وضعیت
    Private Sub cmbStatus_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbStatus.SelectionChanged
        ' A Nothing selection gives an empty string, which enables neither date box.
        Dim statusFilter As String = ""
        If cmbStatus.SelectedValue IsNot Nothing Then
            statusFilter = cmbStatus.SelectedValue.ToString()
        End If

        ' Only the three date-based statuses enable the range boxes. Any other status disables and
        ' empties them, so no stale dates reach the filter request.
        Dim enable As Boolean = statusFilter = "ACTION_DATE" OrElse statusFilter = "ISSUE_DATE" OrElse statusFilter = "EXPIRY_DATE"
        txtFromDate.IsEnabled = enable
        txtToDate.IsEnabled = enable
        txtFromDate.Focus()
        If Not enable Then
            txtFromDate.Text = ""
            txtToDate.Text = ""
        End If
    End Sub

    ' محدود به انتخاب ارقام
    Private Sub txtFromDate_PreviewTextInput(ByVal sender As Object, ByVal e As TextCompositionEventArgs) Handles txtToDate.PreviewTextInput, txtFromDate.PreviewTextInput
        ' Only digits for dates
        If Not [Char].IsDigit(e.Text, 0) Then e.Handled = True
    End Sub

    ' نمایش تاریخ به صوت ماسکدار
    ' در ۳ مرحله ی پشت سر هم 4, 2, 2
    ' اضافه شدن یک اسلش در مرحله ی اول 5 رقم 1402/
    ' اضافه شدن یک اسلش در مرحله ی دوم 7 رقم 1402/01/
    Private Sub txtFromDate_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtToDate.TextChanged, txtFromDate.TextChanged
        ' Shared by both date boxes through sender. Assigning tb.Text below raises this handler
        ' again, but on that pass the text already equals the formatted form, so nothing changes
        ' and no loop occurs.
        Dim tb = DirectCast(sender, TextBox)
        ' The caret is counted in digits, so slashes already in the box are not counted twice.
        Dim pos As Integer = tb.Text.Substring(0, tb.SelectionStart).Count(AddressOf Char.IsDigit)

        ' فقط ارقام
        Dim digits As String = ""
        ' Every non-digit, including slashes typed or pasted, is dropped and the result is cut to
        ' eight digits, so the box never holds more than four, two and two digits.
        For Each c As Char In tb.Text
            If [Char].IsDigit(c) Then digits += c
        Next
        If digits.Length > 8 Then digits = digits.Substring(0, 8)

        ' فرمت تاریخ براساس تعداد ارقام
        Dim formatted As String = ""
        ' Example: pasting "14020115" gives eight digits, Case Else and "1402/01/15"; six digits
        ' "140201" give "1402/01"; four or fewer digits stay without a slash.
        Select Case digits.Length
            Case Is <= 4
                formatted = digits
            Case Is <= 6
                formatted = digits.Substring(0, 4) & "/" & digits.Substring(4)
            Case Else
                formatted = digits.Substring(0, 4) & "/" & digits.Substring(4, 2) & "/" & digits.Substring(6)
        End Select

        ' این کار خیلی مهم است که جابجائی مکاننما به بعضی از اسلش ها در جستجو نیفتد و آن را هم پرش بدهد
        If formatted <> tb.Text Then
            ' The offset counts the slashes inserted before the caret. Typing a fifth digit into
            ' "1402" gives 5 digits and offset 1, so the caret lands at 6, after "1402/5".
            Dim posOffset As Integer = (If(pos <= 4, 0, If(pos <= 6, 1, 2)))
            tb.Text = formatted
            tb.SelectionStart = pos + posOffset
            ' If the computed caret lands on a slash, it is moved past it. Example: Backspace over
            ' the first slash of "1402/01/1" leaves "140201/1" with the caret after four digits.
            ' The text is rebuilt as "1402/01/1", the caret goes to 4, finds "/" there and moves
            ' to 5, so the slash cannot be removed this way.
            If tb.SelectionStart < tb.Text.Length AndAlso tb.Text(tb.SelectionStart) = "/" Then
                tb.SelectionStart += 1
            End If
        End If
    End Sub

    ' کلید اینتر در باکس جستجو
    Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSearch.KeyDown
        If e.Key = Key.Enter Then
            ' Enter in the search box and the search button run the same Search.
            Search()
        End If
    End Sub

    ' دکمه جست‌وجو
    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSearch.Click
        Search()
    End Sub

    ' فیلتر جستجو
    Private Sub btnFilter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnFilter.Click
        ' The request is filled completely on the UI thread before the worker starts, so the pool
        ' thread only reads values already copied out of the controls.
        Dim req As New FilterCasesRequestDto()

        ' StatusFilter از ComboBox
        req.StatusFilter = If(cmbStatus.SelectedValue Is Nothing, Nothing, cmbStatus.SelectedValue.ToString())

        ' تاریخ از txtFromDate و txtToDate 
        req.FromDate = txtFromDate.Text
        ' Dates are sent as the box text, including the slashes added by the mask, and as an empty
        ' string when a box is blank.
        req.ToDate = txtToDate.Text

        ' LicenseType از ComboBox
        req.LicenseType = If(cmbLicenseType.SelectedValue Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(cmbLicenseType.SelectedValue))

        ' Grade از ComboBox
        req.Grade = If(cmbGrade.SelectedValue Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(cmbGrade.SelectedValue))

        ' JobCode از ComboBox
        req.JobCode = If(cmbJobName.SelectedValue Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(cmbJobName.SelectedValue))

        ' WorkAddress از TextBox
        req.WorkAddress = txtWorkAddress.Text

        ' Brand از TextBox
        req.Brand = txtBrand.Text

        ' ZoneId از TextBox
        req.ZoneId = txtZoneId.Text

        ' DebtBalance از TextBox
        Dim debtText As String = txtDebtBalance.Text
        If String.IsNullOrEmpty(debtText) Then
            req.DebtBalance = Nothing
        Else
            Dim tryVal As Integer
            ' Its digits are read in any script, as the Persian keyboard types them. A value with no
            ' digits, or too large for an Integer, sends no debt filter instead of raising an error.
            If Integer.TryParse(FixInput.DigitsOnly(debtText), tryVal) Then
                req.DebtBalance = tryVal
            Else
                req.DebtBalance = Nothing
            End If
        End If

        ' Gender از ComboBox
        req.Gender = If(cmbGender.SelectedValue Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(cmbGender.SelectedValue))

        ' FuelType از ComboBox
        req.FuelType = If(cmbSubsidyType.SelectedValue Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(cmbSubsidyType.SelectedValue))

        ' OrderBy از ComboBox
        req.OrderBy = CType(cmbOrderBy.SelectedValue, String)

        ' Unlike Search, the count text is not cleared here; the callback rewrites it on both the
        ' empty and the non-empty path.
        lstResults.ItemsSource = Nothing
        runNo += 1
        Dim run As Integer = runNo
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' As in Search, the result replaces list only if no newer run started
                    ' meanwhile, so list and the list box are set from the same result.
                    Dim found = CoreData.FilterCases(req)
                    Dispatcher.BeginInvoke(
                        New Action(Sub()
                                       If run <> runNo Then Return
                                       list = found
                                       If list IsNot Nothing Then
                                           lstResults.ItemsSource = list
                                       Else
                                           lstResults.ItemsSource = Nothing
                                       End If
                                       ' The filter path shows the case count. An empty or Nothing
                                       ' result shows the label without a number.
                                       If list IsNot Nothing AndAlso list.Count > 0 Then
                                           txtEmpty.Visibility = Windows.Visibility.Collapsed
                                           lstResults.Visibility = Windows.Visibility.Visible
                                           lstResults.SelectedIndex = 0
                                           lstResults.Focus()
                                           txtCount.Text = "مجموع : " & list.Count.ToString()
                                       Else
                                           lstResults.ItemsSource = Nothing
                                           lstResults.Visibility = Windows.Visibility.Collapsed
                                           txtEmpty.Visibility = Windows.Visibility.Visible
                                           txtCount.Text = "مجموع : "
                                       End If
                                   End Sub))
                Catch ex As Exception
                    ' A failed filter leaves list unchanged and the list box empty, the same as a
                    ' failed search.
                    Dispatcher.BeginInvoke(
                        New Action(Sub()
                                       MessageBox.Show("دریافت نتیجه جستجو با خطا مواجه شد" & vbCrLf & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.[Error])
                                   End Sub))
                End Try
            End Sub)
    End Sub

    ' بازنشانی کمبو باکس ها و مقادیر پیشفرض
    Private Sub btnFilterOff_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterOff.Click
        ' Resets every filter control to the constructor's defaults. The result list and list stay
        ' as they are, so exports keep using the last result until a new search or filter runs.
        Me.cmbStatus.SelectedValue = "ALL"
        Me.txtFromDate.Text = ""
        Me.txtToDate.Text = ""
        ' The date boxes are also disabled here directly, matching what cmbStatus_SelectionChanged
        ' does for ALL.
        Me.txtFromDate.IsEnabled = False
        Me.txtToDate.IsEnabled = False
        Me.cmbLicenseType.SelectedItem = Nothing
        Me.cmbGrade.SelectedItem = Nothing
        Me.cmbJobName.SelectedItem = Nothing
        Me.txtWorkAddress.Text = ""
        Me.txtBrand.Text = ""
        Me.txtZoneId.Text = ""
        Me.cmbGender.SelectedItem = Nothing
        Me.cmbSubsidyType.SelectedItem = Nothing
        Me.txtDebtBalance.Text = ""
        Me.cmbReportType.SelectedValue = 1
        Me.cmbOrderBy.SelectedValue = "CASE_ID"
    End Sub

    ' ارسال به اکسل 
    Private Sub btnExcel_Click(sender As Object, e As RoutedEventArgs) Handles btnExcel.Click
        ' Exports read list, the newest applied search or filter result, and not the list box. A
        ' Nothing or empty result stops here before Excel is started.
        If list Is Nothing OrElse Not list.Any() Then
            MessageBox.Show("داده ای برای ارسال به اکسل وجود ندارد و یا فیلتری اعمال نشده است", "توجه", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        ' بسته به جنس فرمت اکسل انتخاب نوع گزارش
        If cmbReportType.SelectedValue Is Nothing Then
            MessageBox.Show("لطفا ابتدا نوع گزارش درخواستی خود را مشخص کنید", "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        ' SelectedValue is an Object compared against integer cases; a value other than 1 to 4
        ' matches none of them and the click does nothing.
        Select Case cmbReportType.SelectedValue
            Case 1
                Report1()
            Case 2
                Report2()
            Case 3
                Report3()
            Case 4
                Report4()
        End Select
    End Sub

    ' کپی شماره های موبایل برای ارسال پیامک
    Private Sub btnSMS_Click(sender As Object, e As RoutedEventArgs) Handles btnSMS.Click
        Try
            ' Same emptiness check as the export, on the same list.
            If list Is Nothing OrElse Not list.Any() Then
                MessageBox.Show("لیست خالی است و یا فیلتری اعمال نشده", "توجه", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If

            ' استخراج شماره های موبایل
            Dim mobiles() As String = list.
                Where(Function(x) Not String.IsNullOrEmpty(x.Mobile)).
                Select(Function(x) x.Mobile).
                ToArray()

            ' Only non-empty mobiles are kept, duplicates are not removed, and the numbers are
            ' joined one per line. Example: 5 cases of which 2 have no mobile put 3 lines on the
            ' clipboard, and the message reports 3, not 5.
            Clipboard.SetText(String.Join(Environment.NewLine, mobiles))
            Dim count As Integer = mobiles.Length
            MessageBox.Show("تعداد " & count.ToString() & " شماره تلفن در حافظه موقت ذخیره شد" & vbCrLf & "برای استفاده از این شماره ها وارد سامانه پیام کوتاه شوید" & vbCrLf & "را فشار دهید Ctrl+V سپس در داخل کادر گیرندگان کلیدهای", "توجه", MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As Exception
            ' A clipboard failure is logged and its message shown, and nothing is retried.
            Logger.Log("CopyMobiles Error : ", ex)
            MessageBox.Show("کپی شماره ها در حافظه موقت با خطا مواجه شد" & vbCrLf & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
