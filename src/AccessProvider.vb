' Serves the application's data needs from an Access database over OLE DB and from files under
' AppConfig.DataPath. Each public method holds one shared lock for its whole run and opens its own
' connection. Values bind to ? placeholders strictly in the order they are added, and rows are
' mapped into DTOs through the FixInput helpers. Cases live in table1 and their people in sharik
' and mobasher, keyed by case id. Letters live in andikator, ledger entries in hesabaza and job
' categories in raste. Case and ledger writes set table1.sent to 0; GetCasesForSync reads that
' flag and SetCasesSynced later sets it to 1.
Imports System.Data.OleDb
Imports System.IO

Public Class AccessProvider
    Implements IDataProvider

    ''' <summary>
    ''' Because this is Shared, every instance and every call in the process waits on the same
    ''' monitor, for database and file work alike, so only one provider operation runs at a time. A
    ''' Monitor lock is re-entrant on the same thread, but no method here calls another public one
    ''' while holding it.
    ''' </summary>
    Private Shared ReadOnly DbLock As New Object()

#Region "Dashboard Api"

#Region "LicenseStatistics"

    ''' <summary>
    ''' Builds the dashboard figures with two queries on one connection: a single-row aggregate over
    ''' all of table1 for the status and debt counters, then per-year counts of issue dates. The
    ''' year window is the current Shamsi year and the ten before it, so Years always holds eleven
    ''' entries in ascending order; for a current year of 1403 they run from 1393 through 1403. Any
    ''' failure is rethrown, so callers never get a partly filled DTO.
    ''' </summary>
    Public Function GetLicenseStatistics() As LicenseStatisticsDto Implements IDataProvider.GetLicenseStatistics

        SyncLock DbLock
            Try
                ' Read once so both date parameters and the year window refer to the same day,
                ' even if the clock passes midnight during the call. The engeza comparisons below
                ' are plain string comparisons, so they follow date order only while this value
                ' and the stored dates share one fixed-width, zero-padded layout.
                Dim today As String = ServerClock.TodayShamsi()
                ' The first four characters must be the year digits; anything else makes CInt
                ' throw, and the Catch turns that into the wrapped exception.
                Dim currentYear As Integer = CInt(today.Substring(0, 4))
                Dim startYear As Integer = currentYear - 10

                Dim data As New LicenseStatisticsDto With {
            .Years = New List(Of YearStatisticsDto)
        }

                ' Each call opens its own connection, and the Using disposes it on every exit
                ' path, including the rethrow in the Catch.
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    ' -------------------------------
                    ' يك کوئري کلي براي summary ها
                    ' -------------------------------
                    Dim sql As String =
            "SELECT " &
            "COUNT(*) AS total, " &
            "SUM(IIF(vazyat='اقدام',1,0)) AS pending, " &
            "SUM(IIF(vazyat='باطل',1,0)) AS canceled, " &
            "SUM(IIF(vazyat LIKE 'تمد%',1,0)) AS tamdid, " &
            "SUM(IIF(vazyat LIKE 'تغ%',1,0)) AS tagir, " &
            "SUM(IIF(vazyat='فعال' AND engeza>=?,1,0)) AS valid, " &
            "SUM(IIF(vazyat='فعال' AND Len(engeza) = 10 AND engeza<=?,1,0)) AS expire, " &
            "SUM(IIF(vazyat<>'باطل',bedehkar,0)) AS totaldebt, " &
            "SUM(IIF(bedehkar>0,1,0)) AS positivedebt, " &
            "SUM(IIF(bedehkar=0,1,0)) AS zerodebt " &
            "FROM table1"

                    ' OLE DB binds ? placeholders by position and ignores the names @p1 and @p2.
                    ' The first value therefore feeds the valid counter (engeza >= today) and the
                    ' second feeds the expire counter (engeza <= today). With both equal to today,
                    ' an active row whose engeza is exactly today is counted in both. Only expire
                    ' also demands a ten-character engeza, so a shorter value that sorts at or
                    ' after today still counts as valid.
                    Using cmd As New OleDbCommand(sql, conn)
                        cmd.Parameters.AddWithValue("@p1", today)
                        cmd.Parameters.AddWithValue("@p2", today)

                        Using r = cmd.ExecuteReader()
                            ' The aggregate always yields one row. On an empty table COUNT gives 0
                            ' while every SUM gives DBNull, which is why TotalDebt maps DBNull to
                            ' 0 explicitly; the other counters pass through
                            ' FixInput.TryGetNullableInteger.
                            If r.Read() Then
                                data.Total = FixInput.TryGetNullableInteger(r("total"))
                                data.Pending = FixInput.TryGetNullableInteger(r("pending"))
                                data.Canceled = FixInput.TryGetNullableInteger(r("canceled"))
                                data.Tamdid = FixInput.TryGetNullableInteger(r("tamdid"))
                                data.Tagir = FixInput.TryGetNullableInteger(r("tagir"))
                                data.Valid = FixInput.TryGetNullableInteger(r("valid"))
                                data.Expire = FixInput.TryGetNullableInteger(r("expire"))
                                ' Rows whose status is the cancelled literal are left out of this
                                ' sum, yet they are still counted by positivedebt and zerodebt,
                                ' which test bedehkar alone.
                                data.TotalDebt = If(IsDBNull(r("totaldebt")), 0D, Convert.ToDecimal(r("totaldebt")))
                                data.PositiveDebt = FixInput.TryGetNullableInteger(r("positivedebt"))
                                data.ZeroDebt = FixInput.TryGetNullableInteger(r("zerodebt"))
                            End If
                        End Using
                    End Using

                    ' -------------------------------
                    ' پرونده هاي ثبت شده در هر سال شمسي اخير
                    ' -------------------------------

                    Dim yearsCounts As New Dictionary(Of String, Integer)

                    ' Groups by the first four characters of sodor and keeps only keys between
                    ' startYear and currentYear. BETWEEN compares text here, which matches numeric
                    ' order for four-digit years: with 1393 to 1403, '1400' is kept and '1392' is
                    ' dropped.
                    Dim sqlYears As String =
"SELECT LEFT(sodor,4) AS sodorYear, COUNT(*) AS cnt " &
"FROM table1 " &
"WHERE LEFT(sodor,4) BETWEEN ? AND ? " &
"GROUP BY LEFT(sodor,4)"

                    Using cmd As New OleDbCommand(sqlYears, conn)

                        ' Passed as strings so the comparison stays text against text, matching
                        ' the type that LEFT(sodor,4) produces.
                        cmd.Parameters.AddWithValue("@p1", startYear.ToString())
                        cmd.Parameters.AddWithValue("@p2", currentYear.ToString())

                        Using r = cmd.ExecuteReader()
                            While r.Read()
                                ' A DBNull count becomes 0 through GetValueOrDefault. Keys are the
                                ' four-character text exactly as returned, and the gap-filling
                                ' loop below looks them up with the same ToString form.
                                yearsCounts(r("sodorYear").ToString()) =
            FixInput.TryGetNullableInteger(r("cnt")).GetValueOrDefault()
                            End While
                        End Using

                    End Using

                    ' پرونده اي در سال هايي که هيچ پرونده اي نداشتند = 0 است
                    For y As Integer = startYear To currentYear
                        ' Walks every year in the window, so a year with no cases still appears
                        ' with Count 0 and the list length stays fixed at eleven.
                        Dim key = y.ToString()

                        data.Years.Add(New YearStatisticsDto With {
            .Year = key,
            .Count = If(yearsCounts.ContainsKey(key), yearsCounts(key), 0)
        })
                    Next

                End Using

                Return data

            Catch ex As Exception
                ' Logs the original exception, then wraps it as the InnerException under a
                ' localized message; every database method below repeats this log-then-wrap
                ' pattern.
                Logger.Log("GetLicenseStats Error : ", ex)

                Throw New Exception("دریافت آمار مجوز ها از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Notification"

    ''' <summary>
    ''' Looks for up to five cases whose tozih text contains any date from today through seven days
    ''' ahead, and folds them into one reminder sentence. When none match it returns an empty
    ''' string, never Nothing. The SQL has no ORDER BY, so when more than five cases match, which
    ''' five are named is left to the database.
    ''' </summary>
    Public Function GetNotification() As String Implements IDataProvider.GetNotification

        SyncLock DbLock
            Dim items As New List(Of String)
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql As String = ""

                    sql &= "SELECT TOP 5 id, nam, namkha, tozih "
                    sql &= "FROM table1 "
                    ' NULL and empty notes are excluded up front, so the date patterns below only
                    ' run against rows that have text.
                    sql &= "WHERE (tozih IS NOT NULL AND tozih <> '') "
                    sql &= "AND ("

                    ' Emits exactly eight OR'ed LIKE placeholders. The bound 0 To 7 must stay
                    ' equal to the parameter loop below, because placeholders and values pair up
                    ' purely by position.
                    For i As Integer = 0 To 7
                        If i > 0 Then sql &= " OR "
                        sql &= "tozih LIKE ?"
                    Next
                    sql &= ")"

                    Using cmd As New OleDbCommand(sql, conn)
                        For i As Integer = 0 To 7
                            ' Day i is today shifted by i Shamsi days, so i = 0 is today and i = 7
                            ' is a week ahead. Wrapping the date in % lets it match anywhere
                            ' inside the note. A note is only found if it spells the date in the
                            ' same form ServerClock produces.
                            Dim d As String = ServerClock.AddDaysShamsi(ServerClock.TodayShamsi(), i)
                            cmd.Parameters.AddWithValue("@p" & CStr(i), "%" & d & "%")
                        Next

                        Using r = cmd.ExecuteReader()
                            ' Each match becomes the localized case prefix followed by the id,
                            ' first name and last name, separated by spaces. The list is joined
                            ' only after the reader and connection are closed.
                            While r.Read()
                                Dim m As String = ""
                                m &= "پرونده "
                                m &= r("id").ToString() & " "
                                m &= r("nam").ToString() & " "
                                m &= r("namkha").ToString()
                                items.Add(m)
                            End While
                        End Using
                    End Using
                End Using

                If items.Count > 0 Then
                    ' Entries are joined with a spaced Arabic comma, so two matches yield one
                    ' sentence naming both cases.
                    Return "یادآوری : " & String.Join(" ، ", items.ToArray()) & " نیاز به پیگیری دارد"
                End If
            Catch ex As Exception
                Logger.Log("GetNotification Error : ", ex)

                Throw New Exception("دریافت یادآوری ها از پایگاه داده با خطا مواجه شد", ex)
            End Try
            Return ""
        End SyncLock
    End Function

#End Region

#End Region

#Region "Job Api"

#Region "Get Jobs"

    ''' <summary>
    ''' Returns every row of raste ordered by its name column, each mapped to a JobDto. The id is
    ''' read with CInt, so a NULL id makes the whole call fail and rethrow; the code and license
    ''' type go through the nullable and lookup helpers instead.
    ''' </summary>
    Public Function GetJobs() As IEnumerable(Of JobDto) Implements IDataProvider.GetJobs

        SyncLock DbLock
            Try
                Dim result As New List(Of JobDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql As String =
"SELECT id AS jobId,
        raste AS jobName,
        code AS jobCode,
        noepar AS LicenseType
 FROM raste
 ORDER BY raste"

                    Using cmd As New OleDbCommand(sql, conn)
                        Using reader As OleDbDataReader = cmd.ExecuteReader()

                            While reader.Read()
                                Dim job As New JobDto With {
                                    .JobId = CInt(reader("jobId")),
                                    .JobName = FixInput.NormalizePersianSingleLine(reader("jobName")),
                                    .JobCode = FixInput.TryGetNullableInteger(reader("jobCode")),
                                    .LicenseType = FixInput.LookupCode(reader("licenseType"))
                                }
                                result.Add(job)
                            End While

                        End Using
                    End Using
                End Using
                Return result

            Catch ex As Exception
                Logger.Log("GetJobs Error : ", ex)

                Throw New Exception("دریافت لیست رسته ها از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Save Job"

    ''' <summary>
    ''' Inserts a new raste row when JobId is missing or not positive, and otherwise updates the row
    ''' with that id. Data carries the affected-row count, not an id: an insert reports 1 without
    ''' exposing the new key. An update of an id that does not exist reports 0 while Success is
    ''' still True, so callers must read Data to tell the outcomes apart.
    ''' </summary>
    Public Function SaveJob(data As JobDto) As ApiResponseDto(Of Integer) Implements IDataProvider.SaveJob

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    ' ---------------------------
                    ' تعيين Insert / Update
                    ' ---------------------------
                    Dim isUpdate As Boolean = (data.JobId.GetValueOrDefault() > 0)

                    Dim sql As String
                    If isUpdate Then
                        sql =
"UPDATE raste SET
 raste = ?,
 code = ?,
 noepar = ?
WHERE id = ?"
                    Else
                        sql =
"INSERT INTO raste (raste, code, noepar)
 VALUES (?, ?, ?)"
                    End If

                    Using cmd As New OleDbCommand(sql, conn)

                        ' ترتيب پارامترها مهم است
                        cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.JobName))
                        cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.JobCode))
                        ' noepar stores the text that FixInput.LicenseType produces from the DTO
                        ' value, and GetJobs turns it back through FixInput.LookupCode. The two
                        ' helpers must agree for a saved type to read back unchanged.
                        cmd.Parameters.AddWithValue("", FixInput.LicenseType(data.LicenseType))

                        ' The id is appended last because it fills the WHERE placeholder that
                        ' follows the three SET placeholders. The INSERT has only three
                        ' placeholders, so it must not receive this fourth value.
                        If isUpdate Then
                            cmd.Parameters.AddWithValue("", data.JobId.Value)
                        End If

                        Dim affected As Integer = cmd.ExecuteNonQuery()

                        Return New ApiResponseDto(Of Integer) With {
                            .Success = True,
                            .Data = affected
                        }

                    End Using
                End Using

            Catch ex As Exception
                Logger.Log("SaveJob Error : ", ex)

                Throw New Exception("ذخیره اطلاعات در پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Delete Job"

    ''' <summary>
    ''' Deletes the raste row by id and reports the affected count in Data, which is 0 when no row
    ''' has that id; Success is True either way. table1 rows that carry this job in codeshogl or
    ''' raste are left untouched.
    ''' </summary>
    Public Function DeleteJob(JobId As Integer) As ApiResponseDto(Of Integer) Implements IDataProvider.DeleteJob

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql As String = "delete FROM raste WHERE id = ?"

                    Using cmd As New OleDbCommand(sql, conn)
                        cmd.Parameters.Add("", OleDbType.Integer).Value = JobId

                        Dim affected As Integer = cmd.ExecuteNonQuery()

                        Return New ApiResponseDto(Of Integer) With {
                            .Success = True,
                            .Data = affected
                        }

                    End Using
                End Using

            Catch ex As Exception
                Logger.Log("DeleteJob Error : ", ex)

                Throw New Exception("حذف اطلاعات از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#End Region

#Region "Case Api"

#Region "Get Case"

    ''' <summary>
    ''' Loads one case by id: the table1 row is mapped field by field into a CaseDto, then the
    ''' sharik rows that share that case id become Partners. Returns Nothing when no row matches, so
    ''' callers must check before use. The partner query runs on the same connection while the main
    ''' reader is still open. Partners get only the four columns selected there, and mobasher rows
    ''' are not included.
    ''' </summary>
    Public Function GetCase(caseId As Integer) As CaseDto Implements IDataProvider.GetCase

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    ' The column aliases are what the mapping below reads by name. Renaming an
                    ' alias without changing the matching reader(...) call makes that lookup
                    ' throw, and the call then fails.
                    Dim sql As String =
"SELECT
 id AS caseId,
 sex AS gender,
 nam AS firstName,
 namkha AS lastName,
 namped AS fatherName,
 codemeli AS nationalId,
 gserial AS cardSerial,
 tavalod AS birthDate,
 sadere AS birthPlace,
 mobil AS mobile,
 telvahed AS workPhone,
 telmanzel AS homePhone,
 shenas AS ssn,
 se1 AS serial1,
 se2 AS serial2,
 se3 AS serial3,
 khedmat AS militaryStatus,
 tahol AS maritalStatus,
 ttahol AS maritalCount,
 tahsil AS education,
 bimeh AS insurance,
 codebime AS insuranceCode,
 melk AS ownershipr,
 advahed AS workAddress,
 pevahed AS workAddressNo,
 codeposti AS postalCode,
 namvahed AS brandName,
 sabti AS sabtNo,
 metr AS area,
 tatil AS holiday,
 maskan AS houseStatus,
 admanzel AS homeAddress,
 pemanzel AS homeAddressNo,
 vazyat AS status,
 raste AS jobName,
 codeshogl AS jobCode,
 noepar AS licenseType,
 daraje AS grade,
 barcode AS barcode,
 shenase AS zoneId,
 etebar AS validity,
 egdam AS actionDate,
 sodor AS issueDate,
 engeza AS expiryDate,
 shakhs AS legalType,
 companyname AS companyName,
 companyid AS companyId,
 noepelak AS plateType,
 sokht AS subsidyType,
 nosokht AS fuelType,
 model AS model,
 tip AS tip,
 vin AS vin,
 motor AS motor,
 shasi AS shasi,
 serial AS serial,
 bedehkar AS debtBalance,
 tozih AS notes
FROM table1
WHERE id = ?"

                    Using cmd As New OleDbCommand(sql, conn)
                        ' The integer id is bound with the VarChar type, so it reaches the
                        ' provider as text; the partner query below binds the id the same way.
                        cmd.Parameters.Add("?", OleDbType.VarChar).Value = caseId

                        Using reader As OleDbDataReader = cmd.ExecuteReader()
                            If reader.Read() Then

                                ' ----------------------------
                                ' Main Case
                                ' ----------------------------
                                Dim c As New CaseDto With {
                                    .CaseId = FixInput.TryGetNullableInteger(reader("caseId")),
                                    .Gender = FixInput.LookupCode(reader("gender")),
                                    .FirstName = FixInput.NormalizePersianOnly(reader("firstName")),
                                    .LastName = FixInput.NormalizePersianOnly(reader("lastName")),
                                    .FatherName = FixInput.NormalizePersianOnly(reader("fatherName")),
                                    .NationalId = FixInput.DigitsOnly(reader("nationalId")),
                                    .CardSerial = FixInput.NormalizePersianSingleLine(reader("cardSerial")),
                                    .BirthDate = FixInput.DateOnly(reader("birthDate")),
                                    .BirthPlace = FixInput.NormalizePersianOnly(reader("birthPlace")),
                                    .Mobile = FixInput.DigitsOnly(reader("mobile")),
                                    .WorkPhone = FixInput.DigitsOnly(reader("workPhone")),
                                    .HomePhone = FixInput.DigitsOnly(reader("homePhone")),
                                    .Ssn = FixInput.DigitsOnly(reader("ssn")),
                                    .Serial1 = FixInput.DigitsOnly(reader("serial1")),
                                    .Serial2 = FixInput.DigitsOnly(reader("serial2")),
                                    .Serial3 = FixInput.NormalizePersianOnly(reader("serial3")),
                                    .MilitaryStatus = FixInput.LookupCode(reader("militaryStatus")),
                                    .MaritalStatus = FixInput.LookupCode(reader("maritalStatus")),
                                    .MaritalCount = FixInput.TryGetNullableInteger(reader("maritalCount")),
                                    .Education = FixInput.LookupCode(reader("education")),
                                    .Insurance = FixInput.LookupCode(reader("insurance")),
                                    .InsuranceCode = FixInput.DigitsOnly(reader("insuranceCode")),
                                    .Ownershipr = FixInput.LookupCode(reader("ownershipr")),
                                    .WorkAddress = FixInput.NormalizePersianSingleLine(reader("workAddress")),
                                    .WorkAddressNo = FixInput.NormalizePersianSingleLine(reader("workAddressNo")),
                                    .PostalCode = FixInput.DigitsOnly(reader("postalCode")),
                                    .BrandName = FixInput.NormalizePersianSingleLine(reader("brandName")),
                                    .SabtNo = FixInput.NormalizePersianSingleLine(reader("sabtNo")),
                                    .Area = FixInput.TryGetNullableInteger(reader("area")),
                                    .Holiday = FixInput.LookupCode(reader("holiday")),
                                    .HouseStatus = FixInput.LookupCode(reader("houseStatus")),
                                    .HomeAddress = FixInput.NormalizePersianSingleLine(reader("homeAddress")),
                                    .HomeAddressNo = FixInput.NormalizePersianSingleLine(reader("homeAddressNo")),
                                    .Status = FixInput.LookupCode(reader("status")),
                                    .JobName = FixInput.NormalizePersianSingleLine(reader("jobName")),
                                    .JobCode = FixInput.TryGetNullableInteger(reader("jobCode")),
                                    .LicenseType = FixInput.LookupCode(reader("licenseType")),
                                    .Grade = FixInput.LookupCode(reader("grade")),
                                    .Barcode = FixInput.DigitsOnly(reader("barcode")),
                                    .ZoneId = FixInput.NormalizePersianSingleLine(reader("zoneId")),
                                    .Validity = FixInput.TryGetNullableInteger(reader("validity")),
                                    .ActionDate = FixInput.DateOnly(reader("actionDate")),
                                    .IssueDate = FixInput.DateOnly(reader("issueDate")),
                                    .ExpiryDate = FixInput.DateOnly(reader("expiryDate")),
                                    .LegalType = FixInput.LookupCode(reader("legalType")),
                                    .CompanyName = FixInput.NormalizePersianSingleLine(reader("companyName")),
                                    .CompanyId = FixInput.DigitsOnly(reader("companyId")),
                                    .PlateType = FixInput.LookupCode(reader("plateType")),
                                    .SubsidyType = FixInput.LookupCode(reader("subsidyType")),
                                    .FuelType = FixInput.LookupCode(reader("fuelType")),
                                    .Model = FixInput.NormalizePersianSingleLine(reader("model")),
                                    .Tip = FixInput.NormalizePersianSingleLine(reader("tip")),
                                    .Vin = FixInput.NormalizePersianSingleLine(reader("vin")),
                                    .Motor = FixInput.NormalizePersianSingleLine(reader("motor")),
                                    .Shasi = FixInput.NormalizePersianSingleLine(reader("shasi")),
                                    .Serial = FixInput.NormalizePersianSingleLine(reader("serial")),
                                    .DebtBalance = FixInput.TryGetNullableInteger(reader("debtBalance")),
                                    .Notes = FixInput.NormalizePersian(reader("notes"))
                                }

                                ' ----------------------------
                                ' Partners
                                ' ----------------------------
                                c.Partners = New List(Of PartnerDto)

                                ' Partners are matched on sharik.id, the owning case id, not on
                                ' id0, which is the partner's own key used by GetCasePerson and
                                ' DeleteCasePerson.
                                Dim psql As String =
                                    "SELECT sex, nam, namkha, codemeli " &
                                    "FROM sharik " &
                                    "WHERE id = ?"

                                Using pcmd As New OleDbCommand(psql, conn)
                                    pcmd.Parameters.Add("?", OleDbType.VarChar).Value = caseId

                                    Using pr = pcmd.ExecuteReader()
                                        While pr.Read()
                                            c.Partners.Add(
                                                New PartnerDto With {
                                                    .Gender = FixInput.LookupCode(pr("sex")),
                                                    .FirstName = FixInput.NormalizePersianOnly(pr("nam")),
                                                    .LastName = FixInput.NormalizePersianOnly(pr("namkha")),
                                                    .NationalId = FixInput.DigitsOnly(pr("codemeli"))
                                                }
                                            )
                                        End While
                                    End Using
                                End Using

                                Return c

                            Else
                                Return Nothing
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Logger.Log("GetCase Error : ", ex)

                Throw New Exception("دریافت اطلاعات پرونده از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Search Cases"

    ''' <summary>
    ''' Runs up to three TOP 50 searches, over owners in table1, then sharik, then mobasher, and
    ''' concatenates the results in that order. At most 150 CaseDto come back, tagged with roleType
    ''' 1, 2 or 3 by a constant column. The trimmed query chooses the search: ten digits, eleven
    ''' digits, any other integer as a case id, or otherwise space-separated name tokens. An empty
    ''' query returns only the 50 owners with the highest ids and skips the person tables.
    ''' </summary>
    Public Function SearchCases(query As String) As IEnumerable(Of CaseDto) Implements IDataProvider.SearchCases

        SyncLock DbLock
            Try
                Dim result As New List(Of CaseDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    ' Null becomes an empty string before trimming, so every later comparison with
                    ' "" covers both null and blank input.
                    query = If(query, "").Trim()
                    Dim table1Sql As String =
"SELECT TOP 50
 id AS caseId,
 1 AS roleType,
 nam AS firstName,
 namkha AS lastName,
 advahed AS workAddress
FROM table1"

                    ' ============================
                    ' Search table1 (Owner)
                    ' ============================
                    Using tcmd As New OleDbCommand()
                        tcmd.Connection = conn

                        ' numeric is whatever FixInput.DigitsOnly returns for the whole query, and
                        ' its length alone chooses the branch. Ten characters search three
                        ' columns, eleven search mobil, and anything else falls through to the id
                        ' or name test.
                        Dim numeric = FixInput.DigitsOnly(query)

                        ' The same value is added three times because each ? binds by position.
                        ' OR-ing the three columns means one ten-digit input can hit a national
                        ' id, a postal code or a barcode, and rows matching on different columns
                        ' come back together.
                        If numeric.Length = 10 Then
                            table1Sql &= " WHERE codemeli = ? OR codeposti = ? OR barcode = ?"
                            tcmd.Parameters.AddWithValue("", numeric)
                            tcmd.Parameters.AddWithValue("", numeric)
                            tcmd.Parameters.AddWithValue("", numeric)
                        ElseIf numeric.Length = 11 Then
                            table1Sql &= " WHERE mobil = ?"
                            tcmd.Parameters.AddWithValue("", numeric)
                        Else
                            Dim idValue As Integer
                            ' Any other digit string that fits in an Integer is treated as a case
                            ' id, so 1234 searches for id = 1234. A digit string too large for
                            ' Integer fails TryParse and drops to the name search, which then uses
                            ' the original trimmed query rather than numeric.
                            If Integer.TryParse(numeric, idValue) AndAlso numeric <> "" Then
                                table1Sql &= " WHERE id = ?"
                                tcmd.Parameters.AddWithValue("", idValue)
                            Else
                                ' With no query at all, no WHERE is added, so the TOP 50 and ORDER
                                ' BY below simply return the 50 highest ids.
                                If query <> "" Then
                                    ' Tokens are split on spaces only and joined with AND, so
                                    ' every token must occur in nam or namkha. Two tokens A and B
                                    ' need both to match, each in either column. Each token
                                    ' contributes one four-placeholder group and exactly four
                                    ' values, in the group's order.
                                    Dim tokens = query.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                    Dim conds As New List(Of String)

                                    For Each t In tokens
                                        ' The second spelling replaces Persian yeh and keheh with
                                        ' their Arabic code points, so rows stored with either
                                        ' form of those letters match the same token.
                                        Dim altToken = t.Replace("ی", "ي").Replace("ک", "ك")

                                        conds.Add("((nam LIKE ? OR namkha LIKE ?) OR (nam LIKE ? OR namkha LIKE ?))")
                                        tcmd.Parameters.AddWithValue("", "%" & t & "%")
                                        tcmd.Parameters.AddWithValue("", "%" & t & "%")
                                        tcmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                        tcmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                    Next

                                    table1Sql &= " WHERE " & String.Join(" AND ", conds.ToArray())
                                End If
                            End If
                        End If

                        ' ORDER BY must follow any WHERE clause, so it is appended last. Together
                        ' with TOP 50 it keeps the highest-id matches when more than fifty
                        ' qualify.
                        table1Sql &= " ORDER BY id DESC"
                        tcmd.CommandText = table1Sql

                        Using tr = tcmd.ExecuteReader()
                            While tr.Read()
                                Dim c As New CaseDto With {
                            .CaseId = FixInput.TryGetNullableInteger(tr("caseId")),
                            .roleType = FixInput.TryGetNullableInteger(tr("roleType")),
                            .FirstName = FixInput.NormalizePersianOnly(tr("firstName")),
                            .LastName = FixInput.NormalizePersianOnly(tr("lastName")),
                            .WorkAddress = FixInput.NormalizePersianSingleLine(tr("workAddress"))
                        }
                                result.Add(c)
                            End While
                        End Using
                    End Using

                    ' No Search on Shariks and Mobashers if query is empty
                    If String.IsNullOrEmpty(query) Then
                        ' This Return sits inside the Using and the SyncLock, which still dispose
                        ' the connection and release the lock.
                        Return result
                    End If

                    ' ============================
                    ' Search sharik (Partner)
                    ' ============================
                    Dim sharikSql As String =
"SELECT TOP 50
 id AS caseId,
 2 AS roleType,
 nam AS firstName,
 namkha AS lastName
FROM sharik"
                    Using scmd As New OleDbCommand()
                        scmd.Connection = conn

                        ' Recomputed from the same query, so 10 and 11 digits always take the same
                        ' branch as in the owner search. There is no case-id branch here, so any
                        ' other numeric input is matched as a name token against nam and namkha.
                        Dim numeric = FixInput.DigitsOnly(query)

                        ' Only codemeli or mobil should be searched on Shariks
                        If numeric.Length = 10 Then
                            sharikSql &= " WHERE codemeli = ?"
                            scmd.Parameters.AddWithValue("", numeric)
                        ElseIf numeric.Length = 11 Then
                            sharikSql &= " WHERE mobil = ?"
                            scmd.Parameters.AddWithValue("", numeric)
                        Else
                            If query <> "" Then
                                Dim tokens = query.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim conds As New List(Of String)

                                For Each t In tokens
                                    Dim altToken = t.Replace("ی", "ي").Replace("ک", "ك")

                                    conds.Add("((nam LIKE ? OR namkha LIKE ?) OR (nam LIKE ? OR namkha LIKE ?))")
                                    scmd.Parameters.AddWithValue("", "%" & t & "%")
                                    scmd.Parameters.AddWithValue("", "%" & t & "%")
                                    scmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                    scmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                Next

                                sharikSql &= " WHERE " & String.Join(" AND ", conds.ToArray())
                            End If
                        End If

                        sharikSql &= " ORDER BY id DESC"
                        scmd.CommandText = sharikSql

                        Using sr = scmd.ExecuteReader()
                            While sr.Read()
                                ' caseId here is sharik.id, the owning case, so a hit leads to
                                ' that case. WorkAddress stays unset because this select has no
                                ' address column.
                                Dim c As New CaseDto With {
                            .CaseId = FixInput.TryGetNullableInteger(sr("caseId")),
                            .roleType = FixInput.TryGetNullableInteger(sr("roleType")),
                            .FirstName = FixInput.NormalizePersianOnly(sr("firstName")),
                            .LastName = FixInput.NormalizePersianOnly(sr("lastName"))
                        }
                                result.Add(c)
                            End While
                        End Using
                    End Using

                    ' ============================
                    ' Search mobasher (Partner)
                    ' ============================

                    Dim mobasherSql As String =
"SELECT TOP 50
 id AS caseId,
 3 AS roleType,
 nam AS firstName,
 namkha AS lastName
FROM mobasher"

                    ' Follows the same rules as the partner search, but against mobasher and
                    ' tagged roleType 3; its rows come after both earlier result sets.
                    Using mcmd As New OleDbCommand()
                        mcmd.Connection = conn

                        Dim numeric = FixInput.DigitsOnly(query)

                        ' Only codemeli or mobil should be searched on Mobashers
                        If numeric.Length = 10 Then
                            mobasherSql &= " WHERE codemeli = ?"
                            mcmd.Parameters.AddWithValue("", numeric)
                        ElseIf numeric.Length = 11 Then
                            mobasherSql &= " WHERE mobil = ?"
                            mcmd.Parameters.AddWithValue("", numeric)
                        Else
                            If query <> "" Then
                                Dim tokens = query.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim conds As New List(Of String)

                                For Each t In tokens
                                    Dim altToken = t.Replace("ی", "ي").Replace("ک", "ك")

                                    conds.Add("((nam LIKE ? OR namkha LIKE ?) OR (nam LIKE ? OR namkha LIKE ?))")
                                    mcmd.Parameters.AddWithValue("", "%" & t & "%")
                                    mcmd.Parameters.AddWithValue("", "%" & t & "%")
                                    mcmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                    mcmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                Next

                                mobasherSql &= " WHERE " & String.Join(" AND ", conds.ToArray())
                            End If
                        End If

                        mobasherSql &= " ORDER BY id DESC"
                        mcmd.CommandText = mobasherSql

                        Using mr = mcmd.ExecuteReader()
                            While mr.Read()
                                Dim c As New CaseDto With {
                                    .CaseId = FixInput.TryGetNullableInteger(mr("caseId")),
                                    .roleType = FixInput.TryGetNullableInteger(mr("roleType")),
                                    .FirstName = FixInput.NormalizePersianOnly(mr("firstName")),
                                    .LastName = FixInput.NormalizePersianOnly(mr("lastName"))
                                }
                                result.Add(c)
                            End While
                        End Using
                    End Using
                End Using
                Return result

            Catch ex As Exception
                Logger.Log("SearchCases Error : ", ex)

                Throw New Exception("دریافت لیست پرونده ها از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Filter Cases"

    ''' <summary>
    ''' Builds one table1 query from the optional filter fields and returns every matching case with
    ''' all mapped columns; unlike SearchCases, there is no TOP limit. The SQL starts at WHERE 1=1
    ''' so each active filter can append its own AND clause without checking whether it is the
    ''' first. Each clause adds its values right after itself, which keeps placeholders and
    ''' parameters in the same order. Unset or unrecognised filter values add nothing.
    ''' </summary>
    Public Function FilterCases(filter As FilterCasesRequestDto) As IEnumerable(Of CaseDto) Implements IDataProvider.FilterCases

        SyncLock DbLock
            Try
                Dim result As New List(Of CaseDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql As String =
"SELECT
id AS caseId,
1 AS roleType,
sex AS gender,
nam AS firstName,
namkha AS lastName,
namped AS fatherName,
codemeli AS nationalId,
gserial AS cardSerial,
tavalod AS birthDate,
sadere AS birthPlace,
mobil AS mobile,
telvahed AS workPhone,
telmanzel AS homePhone,
shenas AS ssn,
se1 AS serial1,
se2 AS serial2,
se3 AS serial3,
khedmat AS militaryStatus,
tahol AS maritalStatus,
ttahol AS maritalCount,
tahsil AS education,
bimeh AS insurance,
codebime AS insuranceCode,
melk AS ownershipr,
advahed AS workAddress,
pevahed AS workAddressNo,
codeposti AS postalCode,
namvahed AS brandName,
sabti AS sabtNo,
metr AS area,
tatil AS holiday,
maskan AS houseStatus,
admanzel AS homeAddress,
pemanzel AS homeAddressNo,
vazyat AS status,
raste AS jobName,
codeshogl AS jobCode,
noepar AS licenseType,
daraje AS grade,
barcode AS barcode,
shenase AS zoneId,
etebar AS validity,
egdam AS actionDate,
sodor AS issueDate,
engeza AS expiryDate,
shakhs AS legalType,
companyname AS companyName,
companyid AS companyId,
noepelak AS plateType,
sokht AS subsidyType,
nosokht AS fuelType,
model AS model,
tip AS tip,
vin AS vin,
motor AS motor,
shasi AS shasi,
serial AS serial,
bedehkar AS debtBalance,
tozih AS notes
FROM table1 WHERE 1=1"

                    Using Cmd As New OleDbCommand()
                        Cmd.Connection = conn

                        ' These two dates are used only by the ACTION_DATE, ISSUE_DATE and
                        ' EXPIRY_DATE status choices. Both must be non-empty, or the chosen date
                        ' case adds no clause at all.
                        Dim FromDate As String = filter.FromDate
                        Dim ToDate As String = filter.ToDate

                        ' Status Filter
                        If Not (filter Is Nothing) Then
                            If Not String.IsNullOrEmpty(filter.StatusFilter) AndAlso filter.StatusFilter.Trim() <> "" Then
                                ' Matching is on the trimmed text and is case-sensitive. A value
                                ' not listed here adds no status clause, so the query is not
                                ' restricted by status at all.
                                Select Case filter.StatusFilter.Trim()
                                    Case "ALL"
                                        ' ALL still hides rows whose status is the literal used by
                                        ' DELETED, so deleted cases appear only when that filter
                                        ' is chosen explicitly.
                                        sql &= " AND vazyat <> ?"
                                        Cmd.Parameters.AddWithValue("", "حذف")
                                    Case "ACTIVE"
                                        ' ACTIVE requires a ten-character engeza strictly after
                                        ' today, while EXPIRED requires one on or before today.
                                        ' Between them they split the rows with that status and a
                                        ' full-length date, and a case expiring today counts as
                                        ' expired. The dashboard's valid counter uses >= instead,
                                        ' so the same case is also counted as valid there.
                                        sql &= " AND vazyat = ? AND Len(engeza) = 10 AND engeza > ?"
                                        Cmd.Parameters.AddWithValue("", "فعال")
                                        Cmd.Parameters.AddWithValue("", ServerClock.TodayShamsi())
                                    Case "EXPIRED"
                                        sql &= " AND vazyat = ? AND Len(engeza) = 10 AND engeza <= ?"
                                        Cmd.Parameters.AddWithValue("", "فعال")
                                        Cmd.Parameters.AddWithValue("", ServerClock.TodayShamsi())
                                    Case "IN_PROGRESS"
                                        ' IN_PROGRESS and CANCELLED pass patterns without %, so
                                        ' LIKE acts as an exact match on the whole status. RENEWAL
                                        ' and TRANSFER wrap short prefixes in %, so they match
                                        ' anywhere in the status text.
                                        sql &= " AND vazyat like ?"
                                        Cmd.Parameters.AddWithValue("", "اقدام")
                                    Case "RENEWAL"
                                        sql &= " AND vazyat like ?"
                                        Cmd.Parameters.AddWithValue("", "%تم%")
                                    Case "TRANSFER"
                                        sql &= " AND vazyat like ?"
                                        Cmd.Parameters.AddWithValue("", "%تغ%")
                                    Case "CANCELLED"
                                        sql &= " AND vazyat like ?"
                                        Cmd.Parameters.AddWithValue("", "باطل")
                                    Case "NOT_CANCELLED"
                                        sql &= " AND vazyat <> ? AND vazyat <> ?"
                                        Cmd.Parameters.AddWithValue("", "باطل")
                                        Cmd.Parameters.AddWithValue("", "حذف")
                                    Case "DELETED"
                                        sql &= " AND vazyat like ?"
                                        Cmd.Parameters.AddWithValue("", "حذف")
                                    Case "FLAGGED"
                                        ' Neither pattern contains % or _, so under the ANSI
                                        ' wildcards that OLE DB uses with Access this matches a
                                        ' mark that is exactly '*' or exactly '+'.
                                        sql &= " AND (mark like ? OR mark like ?)"
                                        Cmd.Parameters.AddWithValue("", "*")
                                        Cmd.Parameters.AddWithValue("", "+")
                                    Case "ACTION_DATE"
                                        ' Exit Select here leaves out the whole status filter, so
                                        ' a date case with a missing bound returns rows regardless
                                        ' of status rather than none.
                                        If String.IsNullOrEmpty(FromDate) OrElse String.IsNullOrEmpty(ToDate) Then
                                            Exit Select
                                        End If
                                        ' Both bounds are inclusive text comparisons on egdam, so
                                        ' From and To set to the same day select that day only.
                                        ' Rows whose status is the ACTIVE, CANCELLED or DELETED
                                        ' literal are excluded.
                                        sql &= " AND (egdam >= ? AND egdam <= ?) AND vazyat <> ? AND vazyat <> ? AND vazyat <> ?"
                                        Cmd.Parameters.AddWithValue("", FromDate)
                                        Cmd.Parameters.AddWithValue("", ToDate)
                                        Cmd.Parameters.AddWithValue("", "فعال")
                                        Cmd.Parameters.AddWithValue("", "باطل")
                                        Cmd.Parameters.AddWithValue("", "حذف")
                                    Case "ISSUE_DATE"
                                        If String.IsNullOrEmpty(FromDate) OrElse String.IsNullOrEmpty(ToDate) Then
                                            Exit Select
                                        End If
                                        ' ISSUE_DATE and EXPIRY_DATE use the same inclusive text
                                        ' range on sodor or engeza. They keep only rows with the
                                        ' ACTIVE status literal and, unlike ACTIVE, apply no
                                        ' ten-character length check.
                                        sql &= " AND (sodor >= ? AND sodor <= ?) AND vazyat = ?"
                                        Cmd.Parameters.AddWithValue("", FromDate)
                                        Cmd.Parameters.AddWithValue("", ToDate)
                                        Cmd.Parameters.AddWithValue("", "فعال")
                                    Case "EXPIRY_DATE"
                                        If String.IsNullOrEmpty(FromDate) OrElse String.IsNullOrEmpty(ToDate) Then
                                            Exit Select
                                        End If
                                        sql &= " AND (engeza >= ? AND engeza <= ?) AND vazyat = ?"
                                        Cmd.Parameters.AddWithValue("", FromDate)
                                        Cmd.Parameters.AddWithValue("", ToDate)
                                        Cmd.Parameters.AddWithValue("", "فعال")
                                End Select
                            End If
                        End If

                        ' Matches noepar against the text FixInput.LicenseType produces, once as
                        ' is and once with yeh and keheh swapped; LIKE without % makes both exact
                        ' matches. Grade below follows the same two-spelling pattern on daraje.
                        If filter.LicenseType.HasValue Then
                            sql &= " AND (noepar like ? OR noepar like ?)"
                            Cmd.Parameters.AddWithValue("", FixInput.LicenseType(filter.LicenseType))
                            Cmd.Parameters.AddWithValue("", FixInput.LicenseType(filter.LicenseType).Replace("ی", "ي").Replace("ک", "ك"))
                        End If

                        If filter.Grade.HasValue Then
                            sql &= " AND (daraje like ? OR daraje like ?)"
                            Cmd.Parameters.AddWithValue("", FixInput.Grade(filter.Grade))
                            Cmd.Parameters.AddWithValue("", FixInput.Grade(filter.Grade).Replace("ی", "ي").Replace("ک", "ك"))
                        End If

                        ' Job code is an equality test on codeshogl. The nullable value is passed
                        ' as is; HasValue was checked just above, so it always holds a value here.
                        If filter.JobCode.HasValue Then
                            sql &= " AND codeshogl = ?"
                            Cmd.Parameters.AddWithValue("", filter.JobCode)
                        End If

                        ' Work address and brand name are substring searches in either spelling,
                        ' so a filter text matches any advahed or namvahed that contains it.
                        If Not String.IsNullOrEmpty(filter.WorkAddress) Then
                            sql &= " AND (advahed LIKE ? OR advahed LIKE ?)"
                            Cmd.Parameters.AddWithValue("", "%" & filter.WorkAddress & "%")
                            Cmd.Parameters.AddWithValue("", "%" & filter.WorkAddress.Replace("ی", "ي").Replace("ک", "ك") & "%")
                        End If

                        If Not String.IsNullOrEmpty(filter.Brand) Then
                            sql &= " AND (namvahed LIKE ? OR namvahed LIKE ?)"
                            Cmd.Parameters.AddWithValue("", "%" & filter.Brand & "%")
                            Cmd.Parameters.AddWithValue("", "%" & filter.Brand.Replace("ی", "ي").Replace("ک", "ك") & "%")
                        End If

                        ' ZoneId is a substring match with no alternate spelling.
                        If Not String.IsNullOrEmpty(filter.ZoneId) Then
                            sql &= " AND shenase like ?"
                            Cmd.Parameters.AddWithValue("", "%" & filter.ZoneId & "%")
                        End If

                        ' Only a positive threshold filters, and the comparison is strict:
                        ' DebtBalance 1000 keeps bedehkar 1001 and above. Zero or a negative value
                        ' leaves debt unfiltered.
                        If filter.DebtBalance.HasValue Then
                            If filter.DebtBalance.Value > 0 Then
                                sql &= " AND bedehkar > ?"
                                Cmd.Parameters.AddWithValue("", filter.DebtBalance)
                            End If
                        End If

                        ' The value is converted with FixInput.Gender, the same helper SaveCase
                        ' uses to store sex, and then matched exactly.
                        If filter.Gender.HasValue Then
                            sql &= " AND sex like ?"
                            Cmd.Parameters.AddWithValue("", FixInput.Gender(filter.Gender))
                        End If

                        ' The FuelType filter is applied to sokht through FixInput.SubsidyType,
                        ' the same column and converter SaveCase uses for SubsidyType. nosokht,
                        ' which SaveCase writes from FuelType, is not consulted.
                        If filter.FuelType.HasValue Then
                            sql &= " AND sokht like ?"
                            Cmd.Parameters.AddWithValue("", FixInput.SubsidyType(filter.FuelType))
                        End If

                        ' A Nothing OrderBy falls back to newest first. A value that is set but
                        ' not listed adds no ORDER BY, leaving row order to the database.
                        ' WORK_ADDRESS_NO sorts by Val(pevahed), so numbers order numerically (9
                        ' before 10) instead of as text.
                        If Not filter.OrderBy Is Nothing Then
                            Select Case filter.OrderBy
                                Case "CASE_ID"
                                    sql &= " order by id"
                                Case "LAST_NAME"
                                    sql &= " order by namkha"
                                Case "WORK_ADDRESS"
                                    sql &= " order by advahed"
                                Case "WORK_ADDRESS_NO"
                                    sql &= " order by Val(pevahed)"
                                Case "ISSUE_DATE"
                                    sql &= " order by sodor"
                                Case "EXPIRY_DATE"
                                    sql &= " order by engeza"
                            End Select
                        Else
                            sql &= " order by id DESC"
                        End If

                        ' CommandText is assigned only after every clause and its values are in
                        ' place; the parameters were added in clause order, and that order is what
                        ' binds them.
                        Cmd.CommandText = sql

                        Using reader As OleDbDataReader = Cmd.ExecuteReader()
                            While reader.Read()
                                ' Uses the same field mapping as GetCase, plus roleType, which is
                                ' the constant 1 from the select. Partners stays unset here.
                                Dim c As New CaseDto With {
                                    .CaseId = FixInput.TryGetNullableInteger(reader("caseId")),
                                    .roleType = FixInput.TryGetNullableInteger(reader("roleType")),
                                    .Gender = FixInput.LookupCode(reader("gender")),
                                    .FirstName = FixInput.NormalizePersianOnly(reader("firstName")),
                                    .LastName = FixInput.NormalizePersianOnly(reader("lastName")),
                                    .FatherName = FixInput.NormalizePersianOnly(reader("fatherName")),
                                    .NationalId = FixInput.DigitsOnly(reader("nationalId")),
                                    .CardSerial = FixInput.NormalizePersianSingleLine(reader("cardSerial")),
                                    .BirthDate = FixInput.DateOnly(reader("birthDate")),
                                    .BirthPlace = FixInput.NormalizePersianOnly(reader("birthPlace")),
                                    .Mobile = FixInput.DigitsOnly(reader("mobile")),
                                    .WorkPhone = FixInput.DigitsOnly(reader("workPhone")),
                                    .HomePhone = FixInput.DigitsOnly(reader("homePhone")),
                                    .Ssn = FixInput.DigitsOnly(reader("ssn")),
                                    .Serial1 = FixInput.DigitsOnly(reader("serial1")),
                                    .Serial2 = FixInput.DigitsOnly(reader("serial2")),
                                    .Serial3 = FixInput.NormalizePersianOnly(reader("serial3")),
                                    .MilitaryStatus = FixInput.LookupCode(reader("militaryStatus")),
                                    .MaritalStatus = FixInput.LookupCode(reader("maritalStatus")),
                                    .MaritalCount = FixInput.TryGetNullableInteger(reader("maritalCount")),
                                    .Education = FixInput.LookupCode(reader("education")),
                                    .Insurance = FixInput.LookupCode(reader("insurance")),
                                    .InsuranceCode = FixInput.DigitsOnly(reader("insuranceCode")),
                                    .Ownershipr = FixInput.LookupCode(reader("ownershipr")),
                                    .WorkAddress = FixInput.NormalizePersianSingleLine(reader("workAddress")),
                                    .WorkAddressNo = FixInput.NormalizePersianSingleLine(reader("workAddressNo")),
                                    .PostalCode = FixInput.DigitsOnly(reader("postalCode")),
                                    .BrandName = FixInput.NormalizePersianSingleLine(reader("brandName")),
                                    .SabtNo = FixInput.NormalizePersianSingleLine(reader("sabtNo")),
                                    .Area = FixInput.TryGetNullableInteger(reader("area")),
                                    .Holiday = FixInput.LookupCode(reader("holiday")),
                                    .HouseStatus = FixInput.LookupCode(reader("houseStatus")),
                                    .HomeAddress = FixInput.NormalizePersianSingleLine(reader("homeAddress")),
                                    .HomeAddressNo = FixInput.NormalizePersianSingleLine(reader("homeAddressNo")),
                                    .Status = FixInput.LookupCode(reader("status")),
                                    .JobName = FixInput.NormalizePersianSingleLine(reader("jobName")),
                                    .JobCode = FixInput.TryGetNullableInteger(reader("jobCode")),
                                    .LicenseType = FixInput.LookupCode(reader("licenseType")),
                                    .Grade = FixInput.LookupCode(reader("grade")),
                                    .Barcode = FixInput.DigitsOnly(reader("barcode")),
                                    .ZoneId = FixInput.NormalizePersianSingleLine(reader("zoneId")),
                                    .Validity = FixInput.TryGetNullableInteger(reader("validity")),
                                    .ActionDate = FixInput.DateOnly(reader("actionDate")),
                                    .IssueDate = FixInput.DateOnly(reader("issueDate")),
                                    .ExpiryDate = FixInput.DateOnly(reader("expiryDate")),
                                    .LegalType = FixInput.LookupCode(reader("legalType")),
                                    .CompanyName = FixInput.NormalizePersianSingleLine(reader("companyName")),
                                    .CompanyId = FixInput.DigitsOnly(reader("companyId")),
                                    .PlateType = FixInput.LookupCode(reader("plateType")),
                                    .SubsidyType = FixInput.LookupCode(reader("subsidyType")),
                                    .FuelType = FixInput.LookupCode(reader("fuelType")),
                                    .Model = FixInput.NormalizePersianSingleLine(reader("model")),
                                    .Tip = FixInput.NormalizePersianSingleLine(reader("tip")),
                                    .Vin = FixInput.NormalizePersianSingleLine(reader("vin")),
                                    .Motor = FixInput.NormalizePersianSingleLine(reader("motor")),
                                    .Shasi = FixInput.NormalizePersianSingleLine(reader("shasi")),
                                    .Serial = FixInput.NormalizePersianSingleLine(reader("serial")),
                                    .DebtBalance = FixInput.TryGetNullableInteger(reader("debtBalance")),
                                    .Notes = FixInput.NormalizePersian(reader("notes"))
                                }
                                result.Add(c)
                            End While
                        End Using
                    End Using
                End Using

                Return result

            Catch ex As Exception
                Logger.Log("FilterCases Error : ", ex)

                Throw New Exception("دریافت لیست پرونده ها از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Save Case"

    ''' <summary>
    ''' Updates the case when CaseId is positive; otherwise it runs a duplicate check, assigns the
    ''' next id itself and inserts. Both paths bind the same 56 field values in one shared block,
    ''' with the id first for INSERT and last for UPDATE. Both leave sent at 0, so GetCasesForSync
    ''' picks the case up. Data returns the case id; on insert this is the new id, which is also
    ''' written back into data.CaseId.
    ''' </summary>
    Public Function SaveCase(data As CaseDto) As ApiResponseDto(Of Integer) Implements IDataProvider.SaveCase

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim cmd As OleDbCommand

                    Dim isUpdate As Boolean = (data.CaseId.GetValueOrDefault() > 0)

                    If isUpdate Then
                        ' Every column except id is rewritten from the DTO, so the caller must
                        ' send the whole case, not only the changed fields. sent=0 is a literal in
                        ' the SQL, not a parameter.
                        Dim sql =
                            "UPDATE table1 SET " &
                            "sex=?, nam=?, namkha=?, namped=?, codemeli=?, gserial=?, " &
                            "tavalod=?, sadere=?, mobil=?, telvahed=?, telmanzel=?, " &
                            "shenas=?, se1=?, se2=?, se3=?, khedmat=?, tahol=?, ttahol=?, tahsil=?, " &
                            "bimeh=?, codebime=?, melk=?, advahed=?, pevahed=?, codeposti=?, " &
                            "namvahed=?, sabti=?, metr=?, tatil=?, maskan=?, admanzel=?, pemanzel=?, " &
                            "vazyat=?, raste=?, codeshogl=?, noepar=?, daraje=?, barcode=?, " &
                            "shenase=?, etebar=?, egdam=?, sodor=?, engeza=?, shakhs=?, companyname=?, companyid=?, " &
                            "noepelak=?, sokht=?, nosokht=?, model=?, tip=?, vin=?, motor=?, shasi=?, serial=?, " &
                            "tozih=?, sent=0 WHERE id=?"

                        cmd = New OleDbCommand(sql, conn)
                    Else

                        Dim existingId As Object
                        ' A duplicate is the same national id, job code and action date. The date
                        ' compared is data.ActionDate as the caller sent it, before it is replaced
                        ' with today further down. A hit returns Success False with the existing
                        ' id in Data and inserts nothing.
                        Dim sqlCodeMeliSam As String = "SELECT TOP 1 id FROM table1 WHERE codemeli=? And codeshogl=? And egdam=?"
                        Using CmdExistsCodeMeliSam As New OleDbCommand(sqlCodeMeliSam, conn)
                            CmdExistsCodeMeliSam.Parameters.AddWithValue("", FixInput.DigitsOnly(data.NationalId))
                            CmdExistsCodeMeliSam.Parameters.AddWithValue("", FixInput.DigitsOnly(data.JobCode))
                            CmdExistsCodeMeliSam.Parameters.AddWithValue("", FixInput.DateOnly(data.ActionDate))
                            existingId = CmdExistsCodeMeliSam.ExecuteScalar()
                        End Using

                        If Not existingId Is Nothing AndAlso Not IsDBNull(existingId) Then
                            Return New ApiResponseDto(Of Integer) With {
                            .Success = False,
                            .Data = Convert.ToInt32(existingId),
                            .ErrorMessage = "پرونده مشابه قبلاً ثبت شده است"
                        }
                        End If

                        ' The new id is MAX(id) + 1, or 1001 when table1 is empty and MAX yields
                        ' DBNull; a highest id of 2045 gives 2046. Within this process, the shared
                        ' lock serializes this read with the insert that follows.
                        Using cmdGetMax As New OleDbCommand("SELECT MAX(id) FROM table1", conn)
                            Dim obj = cmdGetMax.ExecuteScalar()
                            Dim newId As Integer
                            If Not IsDBNull(obj) AndAlso obj IsNot Nothing Then
                                newId = Convert.ToInt32(obj) + 1
                            Else
                                newId = 1001
                            End If

                            data.CaseId = newId
                            ' ActionDate is forced to today on every insert, whatever the caller
                            ' sent. The DTO itself is changed, so the caller sees the stored date
                            ' and id afterwards.
                            data.ActionDate = ServerClock.TodayShamsi()
                        End Using

                        ' 57 placeholders: the id plus the 56 field values, in column-list order;
                        ' sent gets the literal 0.
                        Dim sql =
     "INSERT INTO table1 (" &
     "id, sex, nam, namkha, namped, codemeli, gserial, " &
     "tavalod, sadere, mobil, telvahed, telmanzel, " &
     "shenas, se1, se2, se3, khedmat, tahol, ttahol, tahsil, " &
     "bimeh, codebime, melk, advahed, pevahed, codeposti, " &
     "namvahed, sabti, metr, tatil, maskan, admanzel, " &
     "pemanzel, vazyat, raste, codeshogl, noepar, daraje, barcode, " &
     "shenase, etebar, egdam, sodor, engeza, shakhs, companyname, companyid, " &
     "noepelak, sokht, nosokht, model, tip, vin, motor, " &
     "shasi, serial, tozih, sent" &
     ") VALUES (" &
     "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
     "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
     "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
     "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
     "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
     "?, ?, ?, ?, ?, ?, ?, 0)"

                        cmd = New OleDbCommand(sql, conn)
                        ' Only the INSERT gets this leading id value, matching id at the head of
                        ' its column list.
                        cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.CaseId))
                    End If

                    ' Add Parameters
                    cmd.Parameters.AddWithValue("", FixInput.Gender(data.Gender))
                    ' From here both statements receive the fields in their SQL column order.
                    ' Adding, removing or moving a line here without the same change to both SQL
                    ' texts shifts every later value into the wrong column.
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.FirstName))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.LastName))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.FatherName))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.NationalId))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.CardSerial))
                    cmd.Parameters.AddWithValue("", FixInput.DateOnly(data.BirthDate))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.BirthPlace))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Mobile))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.WorkPhone))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.HomePhone))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Ssn))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Serial1))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Serial2))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.Serial3))
                    cmd.Parameters.AddWithValue("", FixInput.MilitaryStatus(data.MilitaryStatus))
                    cmd.Parameters.AddWithValue("", FixInput.MaritalStatus(data.MaritalStatus))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.MaritalCount))
                    cmd.Parameters.AddWithValue("", FixInput.Education(data.Education))
                    cmd.Parameters.AddWithValue("", FixInput.Insurance(data.Insurance))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.InsuranceCode))
                    cmd.Parameters.AddWithValue("", FixInput.Ownership(data.Ownershipr))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.WorkAddress))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.WorkAddressNo))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.PostalCode))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.BrandName))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.SabtNo))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Area))
                    cmd.Parameters.AddWithValue("", FixInput.Holiday(data.Holiday))
                    cmd.Parameters.AddWithValue("", FixInput.HouseStatus(data.HouseStatus))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.HomeAddress))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.HomeAddressNo))
                    cmd.Parameters.AddWithValue("", FixInput.Status(data.Status))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.JobName))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.JobCode))
                    cmd.Parameters.AddWithValue("", FixInput.LicenseType(data.LicenseType))
                    cmd.Parameters.AddWithValue("", FixInput.Grade(data.Grade))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Barcode))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.ZoneId))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Validity))
                    cmd.Parameters.AddWithValue("", FixInput.DateOnly(data.ActionDate))
                    cmd.Parameters.AddWithValue("", FixInput.DateOnly(data.IssueDate))
                    cmd.Parameters.AddWithValue("", FixInput.DateOnly(data.ExpiryDate))
                    cmd.Parameters.AddWithValue("", FixInput.LegalType(data.LegalType))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.CompanyName))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.CompanyId))
                    cmd.Parameters.AddWithValue("", FixInput.PlateType(data.PlateType))
                    cmd.Parameters.AddWithValue("", FixInput.SubsidyType(data.SubsidyType))
                    cmd.Parameters.AddWithValue("", FixInput.FuelType(data.FuelType))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Model))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Tip))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Vin))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Motor))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Shasi))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Serial))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersian(data.Notes))

                    If isUpdate Then
                        ' The id goes last for UPDATE, filling the WHERE id=? placeholder after
                        ' the 56 SET values.
                        cmd.Parameters.AddWithValue("", FixInput.TryGetNullableInteger(data.CaseId))
                    End If

                    ' The affected count is not checked, so an UPDATE for an id that no longer
                    ' exists changes nothing yet still returns Success True with that id.
                    cmd.ExecuteNonQuery()

                    Return New ApiResponseDto(Of Integer) With {
                        .Success = True,
                        .Data = data.CaseId.Value
                    }
                End Using

            Catch ex As Exception
                Logger.Log("SaveCase Error : ", ex)

                Throw New Exception("ذخیره اطلاعات در پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#End Region

#Region "Letter Api"

#Region "Get Letter"

    ''' <summary>
    ''' Reads one andikator row by id into a LetterDto, or returns Nothing when none matches. The id
    ''' is bound as VarChar text, in line with the VAL([id]) conversions the other letter queries
    ''' apply to this column. date is bracketed in the SQL because it is a reserved word in Access.
    ''' </summary>
    Public Function GetLetter(letterId As Integer) As LetterDto Implements IDataProvider.GetLetter

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql =
"SELECT
 id AS letterId,
 [date] AS letterDate,
 sr AS letterType,
 shomare AS RegistryNumber,
 tarikh AS RegistryDate,
 saheb AS correspondent,
 mozo AS subject,
 matn AS content,
 parvande AS caseId,
 username AS userName,
 template AS template,
 picname AS picName
FROM andikator
WHERE id = ?"

                    Using cmd As New OleDbCommand(sql, conn)
                        cmd.Parameters.Add("?", OleDbType.VarChar).Value = letterId

                        Using reader = cmd.ExecuteReader()
                            If reader.Read() Then
                                Dim letter As New LetterDto With {
                                    .LetterId = FixInput.TryGetNullableInteger(reader("letterId")),
                                    .LetterDate = FixInput.DateOnly(reader("letterDate")),
                                    .RegistryNumber = FixInput.NormalizePersianSingleLine(reader("RegistryNumber")),
                                    .RegistryDate = FixInput.DateOnly(reader("RegistryDate")),
                                    .LetterType = FixInput.NormalizePersianSingleLine(reader("letterType")),
                                    .Correspondent = FixInput.NormalizePersianSingleLine(reader("correspondent")),
                                    .Subject = FixInput.NormalizePersianSingleLine(reader("subject")),
                                    .Content = FixInput.NormalizePersian(reader("content")),
                                    .CaseId = FixInput.TryGetNullableInteger(reader("caseId")),
                                    .UserName = reader("userName").ToString(),
                                    .Template = reader("template").ToString(),
                                    .PicName = reader("picName").ToString()
                                }
                                Return letter
                            End If
                        End Using
                    End Using
                End Using

                Return Nothing

            Catch ex As Exception
                Logger.Log("GetLetter Error : ", ex)

                Throw New Exception("دریافت اطلاعات نامه از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Search Letters"

    ''' <summary>
    ''' Returns up to 50 letters, newest first by numeric id. A trimmed query that parses as an
    ''' Integer matches the id exactly. Any other non-empty query is split into space-separated
    ''' tokens, each of which must appear in the correspondent, subject or body text. An empty query
    ''' just lists the latest 50. Only list columns are selected, so the registry fields, body and
    ''' case id stay unset.
    ''' </summary>
    Public Function SearchLetters(query As String) As IEnumerable(Of LetterDto) Implements IDataProvider.SearchLetters

        SyncLock DbLock
            Try
                Dim result As New List(Of LetterDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    query = If(query, "").Trim()
                    Dim sql As String =
"SELECT TOP 50
 VAL([id]) AS letterId,
 [date] AS letterDate,
 sr AS letterType,
 saheb AS correspondent,
 mozo AS subject
FROM andikator"

                    ' ============================
                    ' Search andikator
                    ' ============================
                    Using cmd As New OleDbCommand()
                        cmd.Connection = conn

                        If query <> "" Then
                            Dim idValue As Integer
                            If Integer.TryParse(query, idValue) Then
                                ' VAL turns the stored id into a number before comparing, so a
                                ' text id such as '0012' would match a query of 12.
                                sql &= " WHERE VAL([id]) = ?"
                                cmd.Parameters.AddWithValue("", idValue)
                            Else
                                Dim tokens = query.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim conds As New List(Of String)

                                For Each t In tokens
                                    Dim altToken = t.Replace("ی", "ي").Replace("ک", "ك")

                                    ' Each token adds six values, three per spelling, in the same
                                    ' order as its placeholders. With two tokens, the WHERE holds
                                    ' two such groups joined by AND and the command carries twelve
                                    ' values.
                                    conds.Add("((saheb LIKE ? OR mozo LIKE ? OR matn LIKE ?) OR (saheb LIKE ? OR mozo LIKE ? OR matn LIKE ?))")
                                    cmd.Parameters.AddWithValue("", "%" & t & "%")
                                    cmd.Parameters.AddWithValue("", "%" & t & "%")
                                    cmd.Parameters.AddWithValue("", "%" & t & "%")
                                    cmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                    cmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                    cmd.Parameters.AddWithValue("", "%" & altToken & "%")
                                Next

                                sql &= " WHERE " & String.Join(" AND ", conds.ToArray())
                            End If
                        End If

                        ' Sorting on VAL rather than on the raw column puts id 1001 above 999; a
                        ' descending text sort would put 999 first.
                        sql &= " ORDER BY VAL([id]) DESC"
                        cmd.CommandText = sql

                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                Dim l As New LetterDto With {
                                    .LetterId = FixInput.TryGetNullableInteger(reader("letterId")),
                                    .LetterDate = FixInput.NormalizePersianSingleLine(reader("letterDate")),
                                    .LetterType = FixInput.NormalizePersianSingleLine(reader("letterType")),
                                    .Correspondent = FixInput.NormalizePersianSingleLine(reader("correspondent")),
                                    .Subject = FixInput.NormalizePersianSingleLine(reader("subject"))
                                }

                                result.Add(l)
                            End While
                        End Using
                    End Using
                End Using

                Return result

            Catch ex As Exception
                Logger.Log("SearchLetters Error : ", ex)

                Throw New Exception("دریافت لیست مکاتبات از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Filter Letters"

    ''' <summary>
    ''' Returns every letter matching the optional filters, including body and registry fields, with
    ''' no row limit. letterType filters only on the exact values S or R. Correspondent, subject and
    ''' body are substring matches in either yeh/keheh spelling. Results are ordered by the raw id
    ''' column, not by VAL([id]) as in SearchLetters.
    ''' </summary>
    Public Function FilterLetters(filter As FilterLettersRequestDto) As IEnumerable(Of LetterDto) Implements IDataProvider.FilterLetters

        SyncLock DbLock
            Try
                Dim result As New List(Of LetterDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql As String =
                        "SELECT " &
                        "VAL([id]) AS letterId," &
                        "[date] AS letterDate," &
                        "sr AS letterType," &
                        "shomare AS RegistryNumber," &
                        "tarikh AS RegistryDate," &
                        "saheb AS correspondent," &
                        "mozo AS subject," &
                        "matn AS content," &
                        "parvande AS caseId " &
                        "FROM andikator WHERE 1=1"

                    Using Cmd As New OleDbCommand()
                        Cmd.Connection = conn

                        Dim FromDate As String = filter.FromDate

                        ' Status Filter
                        If Not (filter Is Nothing) Then
                            If Not String.IsNullOrEmpty(filter.letterType) AndAlso filter.letterType.Trim() <> "" Then
                                Select Case filter.letterType.Trim()
                                    Case "S"
                                        sql &= " AND sr = ?"
                                        Cmd.Parameters.AddWithValue("", "S")
                                    Case "R"
                                        sql &= " AND sr = ?"
                                        Cmd.Parameters.AddWithValue("", "R")
                                End Select
                            End If

                            If Not String.IsNullOrEmpty(filter.Correspondent) Then
                                sql &= " AND (saheb LIKE ? OR saheb LIKE ?)"
                                Cmd.Parameters.AddWithValue("", "%" & filter.Correspondent & "%")
                                Cmd.Parameters.AddWithValue("", "%" & filter.Correspondent.Replace("ی", "ي").Replace("ک", "ك") & "%")
                            End If

                            If Not String.IsNullOrEmpty(filter.Subject) Then
                                sql &= " AND (mozo LIKE ? OR mozo LIKE ?)"
                                Cmd.Parameters.AddWithValue("", "%" & filter.Subject & "%")
                                Cmd.Parameters.AddWithValue("", "%" & filter.Subject.Replace("ی", "ي").Replace("ک", "ك") & "%")
                            End If

                            If Not String.IsNullOrEmpty(filter.Content) Then
                                sql &= " AND (matn LIKE ? OR matn LIKE ?)"
                                Cmd.Parameters.AddWithValue("", "%" & filter.Content & "%")
                                Cmd.Parameters.AddWithValue("", "%" & filter.Content.Replace("ی", "ي").Replace("ک", "ك") & "%")
                            End If

                            ' The date range applies only when both bounds are given and is
                            ' inclusive. A single bound is ignored rather than treated as
                            ' open-ended, so FromDate alone adds no date clause.
                            If Not String.IsNullOrEmpty(filter.FromDate) AndAlso Not String.IsNullOrEmpty(filter.ToDate) Then
                                sql &= " AND ([date] >= ? AND [date] <= ?)"
                                Cmd.Parameters.AddWithValue("", filter.FromDate)
                                Cmd.Parameters.AddWithValue("", filter.ToDate)
                            End If
                        End If

                        sql &= " order by id"

                        Cmd.CommandText = sql

                        Using reader As OleDbDataReader = Cmd.ExecuteReader()
                            While reader.Read()
                                Dim c As New LetterDto With {
                                    .LetterId = FixInput.TryGetNullableInteger(reader("letterId")),
                                    .LetterDate = FixInput.NormalizePersianSingleLine(reader("letterDate")),
                                    .RegistryNumber = FixInput.NormalizePersianSingleLine(reader("RegistryNumber")),
                                    .RegistryDate = FixInput.NormalizePersianSingleLine(reader("RegistryDate")),
                                    .LetterType = FixInput.NormalizePersianSingleLine(reader("letterType")),
                                    .Correspondent = FixInput.NormalizePersianSingleLine(reader("correspondent")),
                                    .Subject = FixInput.NormalizePersianSingleLine(reader("subject")),
                                    .Content = FixInput.NormalizePersian(reader("content")),
                                    .CaseId = FixInput.TryGetNullableInteger(reader("caseId"))
                                }
                                result.Add(c)
                            End While
                        End Using
                    End Using
                End Using

                Return result

            Catch ex As Exception
                Logger.Log("FilterCases Error : ", ex)

                Throw New Exception("دریافت لیست پرونده ها از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Get Case Letters"

    ''' <summary>
    ''' Lists a case's letters by matching parvande to the case id, newest id first, with only date,
    ''' correspondent and subject. The case id is bound as Integer here.
    ''' </summary>
    Public Function GetCaseLetters(caseId As Integer) As IEnumerable(Of LetterListDto) Implements IDataProvider.GetCaseLetters

        SyncLock DbLock
            Try
                Dim result As New List(Of LetterListDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql =
"SELECT
 id AS letterId,
 [date] AS letterDate,
 saheb AS Correspondent,
 mozo AS subject
FROM andikator
WHERE parvande = ?
ORDER BY id DESC"

                    Using cmd As New OleDbCommand(sql, conn)
                        cmd.Parameters.Add("?", OleDbType.Integer).Value = caseId

                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                Dim l As New LetterListDto With {
                                .LetterId = FixInput.TryGetNullableInteger(reader("letterId")),
                                .LetterDate = FixInput.DateOnly(reader("letterDate")),
                                .Correspondent = FixInput.NormalizePersianSingleLine(reader("Correspondent")),
                                .Subject = FixInput.NormalizePersianSingleLine(reader("subject"))
                            }
                                result.Add(l)
                            End While
                        End Using
                    End Using
                End Using

                Return result

            Catch ex As Exception
                Logger.Log("GetCaseLetters Error : ", ex)

                Throw New Exception("دریافت لیست مکاتبات پرونده از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Save Letter"

    ''' <summary>
    ''' Updates the letter when LetterId is positive. Otherwise it picks the next numeric id, stamps
    ''' today's date and inserts. The INSERT binds id and date first; the UPDATE binds the id last
    ''' and never changes the stored date. Returns the letter id, which on insert is also written
    ''' back into data.
    ''' </summary>
    Public Function SaveLetter(data As LetterDto) As Integer Implements IDataProvider.SaveLetter

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim cmd As OleDbCommand
                    Dim isUpdate As Boolean = (data.LetterId.GetValueOrDefault() > 0)

                    If isUpdate Then
                        Dim sql =
                            "UPDATE andikator SET " &
                            "sr=?, shomare=?, tarikh=?, saheb=?, mozo=?, matn=?, parvande=?, " &
                            "username=?, template=?, picname=? " &
                            "WHERE id=?"
                        cmd = New OleDbCommand(sql, conn)
                    Else
                        Dim newId As Integer
                        ' Only ids that IsNumeric accepts take part in the maximum, so non-numeric
                        ' ids cannot disturb VAL. A highest numeric id of 1500 gives 1501, and no
                        ' numeric id at all gives 1001.
                        Using cmdGetMax As New OleDbCommand("SELECT MAX(VAL(id)) FROM andikator WHERE IsNumeric(id)=True", conn)
                            Dim obj = cmdGetMax.ExecuteScalar()
                            If Not IsDBNull(obj) AndAlso obj IsNot Nothing Then
                                newId = Convert.ToInt32(obj) + 1
                            Else
                                newId = 1001
                            End If
                        End Using

                        data.LetterId = newId
                        data.LetterDate = ServerClock.TodayShamsi()

                        Dim sql =
                            "INSERT INTO andikator (" &
                            "id, [date], sr, shomare, tarikh, saheb, mozo, matn, " &
                            "parvande, username, template, picname" &
                            ") VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                        cmd = New OleDbCommand(sql, conn)
                        cmd.Parameters.AddWithValue("", data.LetterId)
                        cmd.Parameters.AddWithValue("", FixInput.DateOnly(data.LetterDate))
                    End If

                    ' Runs after the id is settled, so a new letter with a blank registry number
                    ' gets its own id as text; 1501 becomes '1501'. On update the existing id is
                    ' used instead.
                    If data.RegistryNumber Is Nothing OrElse data.RegistryNumber.Trim() = "" Then
                        data.RegistryNumber = data.LetterId.ToString()
                    End If

                    ' From here the ten shared values follow the column order of both statements:
                    ' sr, shomare, tarikh, saheb, mozo, matn, parvande, username, template,
                    ' picname.
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.LetterType))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.RegistryNumber))
                    cmd.Parameters.AddWithValue("", FixInput.DateOnly(data.RegistryDate))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Correspondent))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Subject))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersian(data.Content))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.CaseId))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.UserName))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.Template))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.PicName))

                    If isUpdate Then
                        ' Added last for UPDATE, filling the WHERE id=? placeholder after the ten
                        ' SET values.
                        cmd.Parameters.AddWithValue("", data.LetterId)
                    End If

                    cmd.ExecuteNonQuery()

                    Return data.LetterId.Value
                End Using

            Catch ex As Exception
                Logger.Log("SaveLetter Error : ", ex)

                Throw New Exception("ذخیره اطلاعات در پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#End Region

#Region "CaseLedger Api"

#Region "Get Case Ledger"

    ''' <summary>
    ''' Returns the hesabaza entries whose code equals the case id, newest date first. The dates are
    ''' text, so the descending order is chronological only while they share one fixed-width layout.
    ''' Debit and Credit are read with CInt, so a NULL amount makes the call fail and rethrow
    ''' wrapped.
    ''' </summary>
    Public Function GetCaseLedger(caseId As Integer) As IEnumerable(Of LedgerListDto) Implements IDataProvider.GetCaseLedger

        SyncLock DbLock
            Try
                Dim result As New List(Of LedgerListDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql =
                        "SELECT " &
                        "id AS ledgerId, " &
                        "[date] AS entryDate, " &
                        "sharh AS Description, " &
                        "bedehkar AS Debit, " &
                        "bestankar AS Credit " &
                        "FROM hesabaza " &
                        "WHERE code = ? " &
                        "ORDER BY [date] DESC"

                    Using cmd As New OleDbCommand(sql, conn)
                        cmd.Parameters.Add("?", OleDbType.Integer).Value = caseId

                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                result.Add(New LedgerListDto With {
                                    .LedgerId = FixInput.TryGetNullableInteger(reader("ledgerId")),
                                    .EntryDate = FixInput.NormalizePersianSingleLine(reader("entryDate")),
                                    .Description = FixInput.NormalizePersianSingleLine(reader("description")),
                                    .Debit = CInt(reader("debit")),
                                    .Credit = CInt(reader("credit"))
                                })
                            End While
                        End Using
                    End Using
                End Using

                Return result

            Catch ex As Exception
                Logger.Log("GetCaseLedger Error : ", ex)

                Throw New Exception("دریافت لیست تراکنش های مالی پرونده از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Save Ledger"

    ''' <summary>
    ''' Inserts or updates one ledger entry, then recomputes the case balance from all of its
    ''' hesabaza rows, writes it into table1.bedehkar with sent=0, and returns it. An update never
    ''' changes code or name, yet the recompute uses data.CaseId, so CaseId must be supplied on
    ''' updates as well.
    ''' </summary>
    Public Function SaveLedger(data As LedgerDto) As Integer Implements IDataProvider.SaveLedger

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim isUpdate As Boolean = (data.LedgerId.GetValueOrDefault() > 0)
                    Dim cmd As OleDbCommand

                    If isUpdate Then
                        ' The update keys on id only and leaves code and [name] as stored; user
                        ' and date are bracketed in the SQL as reserved words.
                        Dim sql =
"UPDATE hesabaza
SET sharh=?,
 bedehkar=?,
 bestankar=?,
 [user]=?,
 [date]=?
WHERE id=?"
                        cmd = New OleDbCommand(sql, conn)
                    Else
                        Dim sql =
                            "INSERT INTO hesabaza (code, [name], sharh, bedehkar, bestankar, [user], [date]) " &
                            "VALUES (?, ?, ?, ?, ?, ?, ?)"
                        cmd = New OleDbCommand(sql, conn)
                        ' Only the INSERT binds the case code and name first, matching its column
                        ' list. The five shared values follow for both statements.
                        cmd.Parameters.AddWithValue("", FixInput.TryGetNullableInteger(data.CaseId))
                        cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.FullName))
                    End If

                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersian(data.Description))
                    ' CInt rounds any fractional amount to the nearest integer, with halves going
                    ' to even, before it is stored.
                    cmd.Parameters.AddWithValue("", CInt(data.Debit))
                    cmd.Parameters.AddWithValue("", CInt(data.Credit))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianSingleLine(data.UserName))
                    cmd.Parameters.AddWithValue("", FixInput.DateOnly(data.EntryDate))

                    If isUpdate Then
                        ' The id goes last for UPDATE. It is added as the nullable LedgerId, which
                        ' always has a value here because isUpdate required it to be positive.
                        cmd.Parameters.AddWithValue("", data.LedgerId)
                    End If

                    cmd.ExecuteNonQuery()

                    ' -------------------------------------
                    ' Update Case Debt
                    ' -------------------------------------
                    Dim totalCmd = New OleDbCommand(
            "SELECT IIf(IsNull(SUM(bedehkar)),0,SUM(bedehkar)) - IIf(IsNull(SUM(bestankar)),0,SUM(bestankar)) " &
            "FROM hesabaza WHERE code = ?", conn)

                    ' The balance is total debits minus total credits over every entry of the
                    ' case. The IIf wrappers turn a NULL sum into 0, so a case with no entries
                    ' gets 0. For debits of 500 and 300 and a credit of 200, the result is 600.
                    totalCmd.Parameters.AddWithValue("", data.CaseId)
                    Dim totalObj = totalCmd.ExecuteScalar()
                    ' A DBNull scalar also becomes 0, and the balance is kept as an Integer.
                    Dim totalDebt = If(IsDBNull(totalObj), 0, CInt(totalObj))

                    Dim updCase = New OleDbCommand(
            "UPDATE Table1 SET bedehkar=?, sent=0 WHERE id=?", conn)

                    ' Writing sent=0 queues the case for the next GetCasesForSync, so the changed
                    ' balance is sent again.
                    updCase.Parameters.AddWithValue("", totalDebt)
                    updCase.Parameters.AddWithValue("", data.CaseId)
                    updCase.ExecuteNonQuery()

                    Return totalDebt
                End Using

            Catch ex As Exception
                Logger.Log("SaveLedger Error : ", ex)

                Throw New Exception("ذخیره اطلاعات در پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Delete Ledger"

    ''' <summary>
    ''' Deletes one ledger entry and recomputes its case balance the same way SaveLedger does,
    ''' returning the new balance. The case id is read before the delete because the row holding it
    ''' is gone afterwards. When the entry does not exist, it returns 0 without changing anything,
    ''' the same value a case with a zero balance returns.
    ''' </summary>
    Public Function DeleteLedger(ledgerId As Integer) As Integer Implements IDataProvider.DeleteLedger

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim caseId As Integer = 0
                    ' Get CaseId Befre Deleting
                    Using selCmd As New OleDbCommand(
            "SELECT code FROM hesabaza WHERE id=?", conn)

                        selCmd.Parameters.AddWithValue("", ledgerId)
                        Dim obj = selCmd.ExecuteScalar()

                        If obj Is Nothing OrElse IsDBNull(obj) Then
                            Return 0
                        Else
                            caseId = CInt(obj)
                        End If
                    End Using

                    ' Delete Row
                    Using delCmd As New OleDbCommand(
            "DELETE FROM hesabaza WHERE id=?", conn)

                        delCmd.Parameters.AddWithValue("", ledgerId)
                        delCmd.ExecuteNonQuery()
                    End Using

                    ' -------------------------------------
                    ' Update Case Debt
                    ' -------------------------------------
                    Dim totalCmd = New OleDbCommand(
            "SELECT IIf(IsNull(SUM(bedehkar)),0,SUM(bedehkar)) - IIf(IsNull(SUM(bestankar)),0,SUM(bestankar)) " &
            "FROM hesabaza WHERE code=?", conn)

                    ' caseId comes from the deleted entry's code, not from the caller, so the
                    ' balance is always recomputed for the case the entry belonged to.
                    totalCmd.Parameters.AddWithValue("", caseId)
                    Dim totalObj = totalCmd.ExecuteScalar()
                    Dim totalDebt = If(IsDBNull(totalObj), 0, CInt(totalObj))

                    Using updCase = New OleDbCommand(
            "UPDATE Table1 SET bedehkar=?, sent=0 WHERE id=?", conn)

                        updCase.Parameters.AddWithValue("", totalDebt)
                        updCase.Parameters.AddWithValue("", caseId)
                        updCase.ExecuteNonQuery()
                    End Using

                    Return totalDebt
                End Using

            Catch ex As Exception
                Logger.Log("DeleteLedger Error : ", ex)

                Throw New Exception("حذف اطلاعات از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#End Region

#Region "CasePerson Api"

#Region "Get Single CasePerson"

    ''' <summary>
    ''' Reads one person row from sharik when RoleType is 2 and from mobasher for any other value.
    ''' It must match both the owning case id and the person's own id0, and both ids are bound as
    ''' Unicode text. Returns Nothing when no row matches. RoleType in the DTO comes from the stored
    ''' semat column, not from the argument.
    ''' </summary>
    Public Function GetCasePerson(CaseId As Integer, PersonId As Integer, RoleType As Integer) As PersonDto Implements IDataProvider.GetCasePerson

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql As String
                    If RoleType = 2 Then
                        sql = "SELECT id0 AS personId," &
                              "id AS caseId," &
                              "semat As roleType," &
                              "sex AS gender," &
                              "nam AS firstName," &
                              "namkha AS lastName," &
                              "namped AS fatherName," &
                              "codemeli AS nationalId," &
                              "tavalod AS birthDate," &
                              "sadere AS birthPlace," &
                              "shenas AS ssn," &
                              "se1 AS serial1," &
                              "se2 AS serial2," &
                              "se3 AS serial3," &
                              "tahsil AS education," &
                              "mobil AS mobile," &
                              "telmanzel AS homePhone " &
                              "FROM sharik " &
                              "WHERE id = ? AND id0 = ?"
                    Else
                        sql = "SELECT id0 AS personId," &
                              "id AS caseId," &
                              "semat As roleType," &
                              "sex AS gender," &
                              "nam AS firstName," &
                              "namkha AS lastName," &
                              "namped AS fatherName," &
                              "codemeli AS nationalId," &
                              "tavalod AS birthDate," &
                              "sadere AS birthPlace," &
                              "shenas AS ssn," &
                              "se1 AS serial1," &
                              "se2 AS serial2," &
                              "se3 AS serial3," &
                              "tahsil AS education," &
                              "mobil AS mobile," &
                              "telmanzel AS homePhone " &
                              "FROM mobasher " &
                              "WHERE id = ? AND id0 = ?"
                    End If

                    Using cmd As New OleDbCommand(sql, conn)
                        cmd.Parameters.Add("", OleDbType.VarWChar).Value = CaseId.ToString()
                        cmd.Parameters.Add("", OleDbType.VarWChar).Value = PersonId.ToString()

                        Using reader As OleDbDataReader = cmd.ExecuteReader()
                            If reader.Read() Then
                                Return New PersonDto With {
                                    .PersonId = FixInput.TryGetNullableInteger(reader("personId")),
                                    .CaseId = FixInput.TryGetNullableInteger(reader("caseId")),
                                    .RoleType = FixInput.TryGetNullableInteger(reader("roleType")),
                                    .Gender = FixInput.LookupCode(reader("gender")),
                                    .FirstName = FixInput.NormalizePersianOnly(reader("firstName")),
                                    .LastName = FixInput.NormalizePersianOnly(reader("lastName")),
                                    .FatherName = FixInput.NormalizePersianOnly(reader("fatherName")),
                                    .NationalId = FixInput.DigitsOnly(reader("nationalId")),
                                    .BirthDate = FixInput.DateOnly(reader("birthDate")),
                                    .BirthPlace = FixInput.NormalizePersianOnly(reader("birthPlace")),
                                    .Ssn = FixInput.DigitsOnly(reader("ssn")),
                                    .Serial1 = FixInput.DigitsOnly(reader("serial1")),
                                    .Serial2 = FixInput.DigitsOnly(reader("serial2")),
                                    .Serial3 = FixInput.NormalizePersianOnly(reader("serial3")),
                                    .Education = FixInput.LookupCode(reader("education")),
                                    .Mobile = FixInput.DigitsOnly(reader("mobile")),
                                    .HomePhone = FixInput.DigitsOnly(reader("homePhone"))
                                }
                            Else
                                Return Nothing
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Logger.Log("GetCasePerson Error : ", ex)

                Throw New Exception("دریافت اطلاعات شخص از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Get Case Persons"

    ''' <summary>
    ''' Returns every sharik and mobasher row of the case in one UNION ALL. Both halves select the
    ''' same columns in the same order, which UNION requires. Each half needs its own copy of the
    ''' case id because the two placeholders bind by position. With no ORDER BY, row order is left
    ''' to the database; each DTO's RoleType comes from its semat column.
    ''' </summary>
    Public Function GetCasePersons(caseId As Integer) As IEnumerable(Of PersonDto) Implements IDataProvider.GetCasePersons

        SyncLock DbLock
            Try
                Dim result As New List(Of PersonDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql =
                        "SELECT " &
                        "id0 AS personId, " &
                        "id AS caseId, " &
                        "semat As roleType, " &
                        "sex AS gender, " &
                        "nam AS firstName, " &
                        "namkha AS lastName, " &
                        "namped AS fatherName, " &
                        "codemeli AS nationalId, " &
                        "tavalod AS birthDate, " &
                        "sadere AS birthPlace, " &
                        "shenas AS ssn, " &
                        "se1 AS serial1, " &
                        "se2 AS serial2, " &
                        "se3 AS serial3, " &
                        "tahsil AS education, " &
                        "mobil AS mobile, " &
                        "telmanzel AS homePhone " &
                        "FROM sharik WHERE id = ? UNION ALL " &
                        "SELECT " &
                        "id0 AS personId, " &
                        "id AS caseId, " &
                        "semat As roleType, " &
                        "sex AS gender, " &
                        "nam AS firstName, " &
                        "namkha AS lastName, " &
                        "namped AS fatherName, " &
                        "codemeli AS nationalId, " &
                        "tavalod AS birthDate, " &
                        "sadere AS birthPlace, " &
                        "shenas AS ssn, " &
                        "se1 AS serial1, " &
                        "se2 AS serial2, " &
                        "se3 AS serial3, " &
                        "tahsil AS education, " &
                        "mobil AS mobile, " &
                        "telmanzel AS homePhone " &
                        "FROM mobasher WHERE id = ?"

                    Using cmd As New OleDbCommand(sql, conn)
                        cmd.Parameters.Add("", OleDbType.VarWChar).Value = caseId.ToString()
                        cmd.Parameters.Add("", OleDbType.VarWChar).Value = caseId.ToString()

                        Using reader As OleDbDataReader = cmd.ExecuteReader()
                            While reader.Read()
                                Dim p = New PersonDto With {
                                    .PersonId = FixInput.TryGetNullableInteger(reader("personId")),
                                    .CaseId = FixInput.TryGetNullableInteger(reader("caseId")),
                                    .RoleType = FixInput.TryGetNullableInteger(reader("roleType")),
                                    .Gender = FixInput.LookupCode(reader("gender")),
                                    .FirstName = FixInput.NormalizePersianOnly(reader("firstName")),
                                    .LastName = FixInput.NormalizePersianOnly(reader("lastName")),
                                    .FatherName = FixInput.NormalizePersianOnly(reader("fatherName")),
                                    .NationalId = FixInput.DigitsOnly(reader("nationalId")),
                                    .BirthDate = FixInput.DateOnly(reader("birthDate")),
                                    .BirthPlace = FixInput.NormalizePersianOnly(reader("birthPlace")),
                                    .Ssn = FixInput.DigitsOnly(reader("ssn")),
                                    .Serial1 = FixInput.DigitsOnly(reader("serial1")),
                                    .Serial2 = FixInput.DigitsOnly(reader("serial2")),
                                    .Serial3 = FixInput.NormalizePersianOnly(reader("serial3")),
                                    .Education = FixInput.LookupCode(reader("education")),
                                    .Mobile = FixInput.DigitsOnly(reader("mobile")),
                                    .HomePhone = FixInput.DigitsOnly(reader("homePhone"))
                                }
                                result.Add(p)
                            End While
                        End Using
                    End Using
                End Using

                Return result

            Catch ex As Exception
                Logger.Log("GetCasePersons Error : ", ex)

                Throw New Exception("دریافت لیست اشخاص پرونده از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Save Case Person"

    ''' <summary>
    ''' Writes a person to sharik when RoleType is 2 and to mobasher otherwise; a Nothing RoleType
    ''' also selects mobasher, because the comparison does not yield True. An update keys only on
    ''' id0 and leaves id and semat unchanged. An insert writes the case id and RoleType into those
    ''' two columns first. Returns id0: the caller's value on update, or the new auto-increment
    ''' value on insert.
    ''' </summary>
    Public Function SaveCasePerson(data As PersonDto) As Integer Implements IDataProvider.SaveCasePerson

        SyncLock DbLock
            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim cmd As OleDbCommand
                    Dim isUpdate As Boolean = (data.PersonId.GetValueOrDefault() > 0)

                    Dim tableName As String =
                            If(data.RoleType = 2, "sharik", "mobasher")

                    If isUpdate Then
                        Dim sql =
                                "UPDATE " & tableName & " " &
                                "SET sex=?, " &
                                "nam=?, " &
                                "namkha=?, " &
                                "namped=?, " &
                                "codemeli=?, " &
                                "tavalod=?, " &
                                "sadere=?, " &
                                "shenas=?, " &
                                "se1=?, " &
                                "se2=?, " &
                                "se3=?, " &
                                "tahsil=?, " &
                                "mobil=?, " &
                                "telmanzel=? " &
                                "WHERE id0=?"
                        cmd = New OleDbCommand(sql, conn)
                    Else
                        Dim sql =
                                "INSERT INTO " & tableName & " (" &
                                "id, " &
                                "semat, " &
                                "sex, " &
                                "nam, " &
                                "namkha, " &
                                "namped, " &
                                "codemeli, " &
                                "tavalod, " &
                                "sadere, " &
                                "shenas, " &
                                "se1, " &
                                "se2, " &
                                "se3, " &
                                "tahsil, " &
                                "mobil, " &
                                "telmanzel) " &
                            "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                        cmd = New OleDbCommand(sql, conn)
                        ' These insert-only leading values fill id and semat in column-list order.
                        ' The fourteen shared values follow for both statements, and id0 is
                        ' appended last for UPDATE.
                        cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.CaseId))
                        cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.RoleType))
                    End If

                    ' پارامترها
                    cmd.Parameters.AddWithValue("", FixInput.Gender(data.Gender))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.FirstName))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.LastName))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.FatherName))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.NationalId))
                    cmd.Parameters.AddWithValue("", FixInput.DateOnly(data.BirthDate))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.BirthPlace))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Ssn))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Serial1))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Serial2))
                    cmd.Parameters.AddWithValue("", FixInput.NormalizePersianOnly(data.Serial3))
                    cmd.Parameters.AddWithValue("", FixInput.Education(data.Education))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.Mobile))
                    cmd.Parameters.AddWithValue("", FixInput.DigitsOnly(data.HomePhone))

                    If isUpdate Then
                        cmd.Parameters.AddWithValue("", FixInput.TryGetNullableInteger(data.PersonId))
                        cmd.ExecuteNonQuery()

                        ' در حالت Update خود همون Id0 رو برمي گردونيم
                        Return data.PersonId.Value
                    Else
                        cmd.ExecuteNonQuery()

                        ' Fetch new auto increment id
                        cmd.CommandText = "SELECT @@IDENTITY"
                        ' @@IDENTITY is scoped to the connection, so on this still-open connection
                        ' it returns the id0 just generated by the insert above.
                        Return Convert.ToInt32(cmd.ExecuteScalar())
                    End If
                End Using

            Catch ex As Exception
                Logger.Log("SaveCasePerson Error : ", ex)

                Throw New Exception("ذخیره اطلاعات در پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Delete Case Person"

    ''' <summary>
    ''' Deletes from sharik for RoleType 2 and from mobasher otherwise, only when both the case id
    ''' and id0 match, so a person id belonging to a different case is left alone. Returns the raw
    ''' number of rows removed, 0 when nothing matched, rather than an ApiResponseDto.
    ''' </summary>
    Public Function DeleteCasePerson(CaseId As Integer, PersonId As Integer, RoleType As Integer) As Integer Implements IDataProvider.DeleteCasePerson

        SyncLock DbLock
            Try
                Dim tableName As String
                If RoleType = 2 Then
                    tableName = "sharik"
                Else
                    tableName = "mobasher"
                End If

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql = "delete FROM " & tableName & " WHERE id = ? AND id0 = ?"
                    Using cmd As New OleDbCommand(sql, conn)
                        cmd.Parameters.Add("", OleDbType.VarWChar).Value = CaseId.ToString()
                        cmd.Parameters.Add("", OleDbType.Integer).Value = PersonId.ToString()

                        Return cmd.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                Logger.Log("DeleteCasePerson Error : ", ex)

                Throw New Exception("حذف اطلاعات شخص از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#End Region

#Region "Image Methods"

    ''' <summary>
    ''' Returns a file's bytes from under AppConfig.DataPath, resized through ImageService when a
    ''' maximum width or height is given. A path resolving outside the data folder, a missing file
    ''' and any exception all return Nothing; errors are logged but never rethrown. The method also
    ''' holds the database lock, so a slow resize delays every other provider call.
    ''' </summary>
    Public Function GetImage(path As String,
                         Optional maxWidth As Integer = 0,
                         Optional maxHeight As Integer = 0,
                         Optional quality As Long = 75) As Byte() Implements IDataProvider.GetImage
        SyncLock DbLock
            Try
                Dim fullPath = CombineWithin(AppConfig.DataPath, path)
                If fullPath Is Nothing OrElse Not System.IO.File.Exists(fullPath) Then Return Nothing

                Dim bytes = System.IO.File.ReadAllBytes(fullPath)

                ' بر گرداندن تصوير بدون تغييرات
                If maxWidth = 0 AndAlso maxHeight = 0 Then Return bytes

                ' With either bound non-zero, the bytes go to ImageService.Resize together with
                ' quality, which defaults to 75.
                Dim imageService As New ImageService
                Return imageService.Resize(bytes, maxWidth, maxHeight, quality)
            Catch ex As Exception
                Logger.Log("GetImage Error : ", ex)

                Return Nothing
            End Try
        End SyncLock
    End Function

#End Region

#Region "File Methods"

    ''' <summary>
    ''' Resolves relativePath against baseDir and returns the absolute path only if it stays inside
    ''' baseDir; otherwise it returns Nothing. GetFullPath collapses '..' segments before the check,
    ''' and the separator appended to baseFull stops a sibling such as C:\data2 from passing as
    ''' inside C:\data. With base C:\data, 'img\1.jpg' gives C:\data\img\1.jpg, '..\x.jpg' resolves
    ''' to C:\x.jpg and is rejected, and an empty path resolves to the base itself, which is
    ''' accepted. Comparison ignores case.
    ''' </summary>
    Private Shared Function CombineWithin(baseDir As String, relativePath As String) As String
        ' A null or empty baseDir falls back to '.', the current directory. Trailing separators
        ' are stripped so both checks below compare against one canonical form.
        Dim baseFull = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseDir), ".", baseDir)) _
            .TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
        Dim fullPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseFull & System.IO.Path.DirectorySeparatorChar, relativePath))
        If String.Equals(fullPath.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar), baseFull, StringComparison.OrdinalIgnoreCase) OrElse
           fullPath.StartsWith(baseFull & System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Return fullPath
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists up to 30 full paths in a folder under the data path whose file names begin with
    ''' OwnerId's text. When Extension is given, each file's extension must also be in that
    ''' comma-separated list. A folder outside the data path or not present gives an empty list, as
    ''' does an access denial; other errors rethrow wrapped. The prefix test is plain text, so
    ''' OwnerId 12 also matches 123.jpg. The 30 kept are the first in Directory.GetFiles order,
    ''' which is not guaranteed.
    ''' </summary>
    Public Function GetFiles(FolderPath As String, OwnerId As Integer, Extension As String) As List(Of String) Implements IDataProvider.GetFiles

        SyncLock DbLock
            Try
                Dim fullFolder = CombineWithin(AppConfig.DataPath, FolderPath)
                If fullFolder Is Nothing OrElse Not System.IO.Directory.Exists(fullFolder) Then Return New List(Of String)

                Dim extensions As List(Of String) = Nothing
                If Not String.IsNullOrEmpty(Extension) Then
                    ' Entries are trimmed, given a leading dot and lower-cased, so 'JPG, .png'
                    ' becomes '.jpg' and '.png'. The file's extension is lower-cased too, which
                    ' makes the match case-insensitive.
                    extensions = Extension.Split(","c).Select(Function(e)
                                                                  e = e.Trim()
                                                                  If Not e.StartsWith(".") Then e = "." & e
                                                                  Return e.ToLower()
                                                              End Function).ToList()
                End If

                ' فقط فايل هايي که با OwnerId شروع مي شوند
                Return System.IO.Directory.GetFiles(fullFolder) _
                    .Where(Function(f)
                               Dim prefixMatch = System.IO.Path.GetFileName(f).StartsWith(OwnerId.ToString())
                               Dim extMatch = True
                               If extensions IsNot Nothing AndAlso extensions.Count > 0 Then
                                   Dim ext = System.IO.Path.GetExtension(f).ToLower()
                                   extMatch = extensions.Contains(ext)
                               End If
                               Return prefixMatch AndAlso extMatch
                           End Function).Take(30).ToList()

            Catch ex As UnauthorizedAccessException
                Logger.Log("GetFiles Error : ", ex)

                ' اجازه يا مجوز براي دسترسي به فايل وجود ندارد
                Return New List(Of String)
            Catch ex As Exception
                Logger.Log("GetFiles Error : ", ex)

                Throw New Exception("دریافت لیست فایل ها با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

    ''' <summary>
    ''' Writes data into a folder under the data path, creating the folder if needed, and returns
    ''' the file name actually used, not its path. With overwrite, the given name is used and any
    ''' existing file is replaced. Without it, a counter suffix is always added, even when the plain
    ''' name is free. Empty data, a folder or name resolving outside the data path, and any
    ''' exception all return Nothing.
    ''' </summary>
    Public Function SaveFile(folderPath As String, fileName As String, data As Byte(), Optional overwrite As Boolean = True) As String Implements IDataProvider.SaveFile
        SyncLock DbLock
            Try
                If data Is Nothing OrElse data.Length = 0 Then Return Nothing

                Dim fullFolder = CombineWithin(AppConfig.DataPath, folderPath)
                If fullFolder Is Nothing Then Return Nothing
                If Not System.IO.Directory.Exists(fullFolder) Then
                    System.IO.Directory.CreateDirectory(fullFolder)
                End If

                Dim ext = System.IO.Path.GetExtension(fileName)
                Dim nameWithoutExt = System.IO.Path.GetFileNameWithoutExtension(fileName)

                Dim finalFileName As String
                Dim fullPath As String

                If overwrite Then
                    finalFileName = fileName
                    ' The name is checked again against the target folder, so a fileName carrying
                    ' '..' cannot land outside it.
                    fullPath = CombineWithin(fullFolder, finalFileName)
                Else
                    Dim counter As Integer = 1
                    ' Tries name-1.ext, name-2.ext and so on until a free name turns up: if
                    ' a-1.jpg and a-2.jpg exist, a.jpg is saved as a-3.jpg. The loop also stops
                    ' when CombineWithin rejects a candidate, which the check below turns into
                    ' Nothing.
                    Do
                        finalFileName = nameWithoutExt & "-" & counter.ToString() & ext
                        fullPath = CombineWithin(fullFolder, finalFileName)
                        counter += 1
                    Loop While fullPath IsNot Nothing AndAlso System.IO.File.Exists(fullPath)
                End If

                If fullPath Is Nothing Then Return Nothing

                System.IO.File.WriteAllBytes(fullPath, data)
                Return finalFileName

            Catch ex As Exception
                Logger.Log("SaveFile Error : ", ex)

                Return Nothing
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Deletes one file under the data path and returns True only when it existed and was removed.
    ''' An empty path, a path outside the data folder, a missing file or any exception gives False.
    ''' </summary>
    Public Function DeleteFile(path As String) As Boolean Implements IDataProvider.DeleteFile
        SyncLock DbLock
            Try
                If String.IsNullOrEmpty(path) Then Return False

                Dim fullPath = CombineWithin(AppConfig.DataPath, path)
                If fullPath Is Nothing OrElse Not System.IO.File.Exists(fullPath) Then Return False

                System.IO.File.Delete(fullPath)
                Return True

            Catch ex As Exception
                Logger.Log("DeleteFile Error : ", ex)

                Return False
            End Try
        End SyncLock
    End Function

#End Region

#Region "Sync"

#Region "Get Cases For Sync"

    ''' <summary>
    ''' Returns up to count cases whose sent flag is 0, lowest id first, with a reduced column set.
    ''' It does not change sent; callers mark what they delivered through SetCasesSynced, and until
    ''' then the same cases come back on every call. Because count is an Integer, only a number is
    ''' ever placed after TOP.
    ''' </summary>
    Public Function GetCasesForSync(count As Integer) As IEnumerable(Of CaseSyncDto) Implements IDataProvider.GetCasesForSync

        SyncLock DbLock
            Try
                Dim result As New List(Of CaseSyncDto)

                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    Dim sql As String =
"SELECT TOP " & count & "
 id AS caseId,
 sex AS gender,
 nam AS firstName,
 namkha AS lastName,
 namped AS fatherName,
 codemeli AS nationalId,
 tavalod AS birthDate,
 sadere AS birthPlace,
 mobil AS mobile,
 telvahed AS workPhone,
 telmanzel AS homePhone,
 advahed AS workAddress,
 pevahed AS workAddressNo,
 codeposti AS postalCode,
 namvahed AS brandName,
 vazyat AS status,
 raste AS jobName,
 codeshogl AS jobCode,
 noepar AS licenseType,
 daraje AS grade,
 barcode AS barcode,
 etebar AS validity,
 egdam AS actionDate,
 sodor AS issueDate,
 engeza AS expiryDate,
 bedehkar AS debtBalance
FROM table1
WHERE sent=0
ORDER BY id"

                    Using cmd As New OleDbCommand(sql, conn)
                        Using reader As OleDbDataReader = cmd.ExecuteReader()
                            While reader.Read()
                                Dim c As New CaseSyncDto With {
                                    .CaseId = FixInput.TryGetNullableInteger(reader("caseId")),
                                    .Gender = FixInput.LookupCode(reader("gender")),
                                    .FirstName = FixInput.NormalizePersianOnly(reader("firstName")),
                                    .LastName = FixInput.NormalizePersianOnly(reader("lastName")),
                                    .FatherName = FixInput.NormalizePersianOnly(reader("fatherName")),
                                    .NationalId = FixInput.DigitsOnly(reader("nationalId")),
                                    .BirthDate = FixInput.DateOnly(reader("birthDate")),
                                    .BirthPlace = FixInput.NormalizePersianOnly(reader("birthPlace")),
                                    .Mobile = FixInput.DigitsOnly(reader("mobile")),
                                    .WorkPhone = FixInput.DigitsOnly(reader("workPhone")),
                                    .HomePhone = FixInput.DigitsOnly(reader("homePhone")),
                                    .WorkAddress = FixInput.NormalizePersianSingleLine(reader("workAddress")),
                                    .WorkAddressNo = FixInput.NormalizePersianSingleLine(reader("workAddressNo")),
                                    .PostalCode = FixInput.DigitsOnly(reader("postalCode")),
                                    .BrandName = FixInput.NormalizePersianSingleLine(reader("brandName")),
                                    .Status = FixInput.LookupCode(reader("status")),
                                    .JobName = FixInput.NormalizePersianSingleLine(reader("jobName")),
                                    .JobCode = FixInput.TryGetNullableInteger(reader("jobCode")),
                                    .LicenseType = FixInput.LookupCode(reader("licenseType")),
                                    .Grade = FixInput.LookupCode(reader("grade")),
                                    .Barcode = FixInput.DigitsOnly(reader("barcode")),
                                    .Validity = FixInput.TryGetNullableInteger(reader("validity")),
                                    .ActionDate = FixInput.DateOnly(reader("actionDate")),
                                    .IssueDate = FixInput.DateOnly(reader("issueDate")),
                                    .ExpiryDate = FixInput.DateOnly(reader("expiryDate")),
                                    .DebtBalance = FixInput.TryGetNullableInteger(reader("debtBalance"))
                                }
                                result.Add(c)
                            End While
                        End Using
                    End Using
                End Using

                Return result

            Catch ex As Exception
                Logger.Log("GetCasesForSync Error : ", ex)

                Throw New Exception("دریافت لیست پرونده ها از پایگاه داده با خطا مواجه شد", ex)
            End Try
        End SyncLock

    End Function

#End Region

#Region "Set Cases Synced"

    ''' <summary>
    ''' Sets sent = 1 for the given case ids and returns how many rows the updates affected. Null or
    ''' empty input returns 0 before any connection is opened. These early exits sit outside the
    ''' Try, so nothing is logged for them. Duplicates are removed first, so each id appears once in
    ''' the IN lists.
    ''' </summary>
    Public Function SetCasesSynced(caseIds As IEnumerable(Of Integer)) As Integer Implements IDataProvider.SetCasesSynced

        SyncLock DbLock
            If caseIds Is Nothing Then Return 0

            Dim list = caseIds.Distinct().ToList()
            If list.Count = 0 Then Return 0

            Dim totalUpdated As Integer = 0

            Try
                Using conn As New OleDbConnection(AppConfig.OleConnectionString)
                    conn.Open()

                    ' Batch update to protect row-locks and lengthy statements
                    Const BATCH_SIZE As Integer = 100

                    ' Ids go out in chunks of 100 so no single IN list grows without bound: 250
                    ' ids run three updates, with 100, 100 and 50 ids. Ids are Integers, so the
                    ' inline list holds only their digits and signs.
                    For index As Integer = 0 To list.Count - 1 Step BATCH_SIZE
                        Dim batch = list.Skip(index).Take(BATCH_SIZE).ToList()
                        Dim inClause = String.Join(",", batch.Select(Function(x) x.ToString()).ToArray())

                        Dim sql = "UPDATE table1 SET sent = 1 WHERE id IN (" & inClause & ")"

                        Using cmd As New OleDbCommand(sql, conn)
                            ' Ids not present in table1 add nothing, so the total can be lower
                            ' than the number of ids passed in. A failure partway through leaves
                            ' the earlier batches already marked.
                            totalUpdated += cmd.ExecuteNonQuery()
                        End Using
                    Next
                End Using

            Catch ex As Exception
                Logger.Log("SetCasesSynced Error : ", ex)

                Throw New Exception("خطا در ثبت وضعیت ارسال پرونده ها", ex)
            End Try

            Return totalUpdated
        End SyncLock

    End Function

#End Region

#End Region

End Class
