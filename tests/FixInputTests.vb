''' <summary>
''' Checks FixInput's helpers: the letter and digit cleaners, the date check, the forgiving integer
''' reader, and the code-to-label mappers read back through LookupCode; none touch the data folder,
''' so the class runs outside the Data collection.
''' </summary>
Public Class FixInputTests

    <Fact>
    Public Sub CleanersNormaliseLettersAndDigits()
        ' Arabic yeh and kaf become their Persian forms and the outer spaces are trimmed.
        Assert.Equal("علی کریمی", FixInput.NormalizePersianOnly(" علي كريمي "))
        ' The single-line form turns a CRLF into one space.
        Assert.Equal("خیابان اول پلاک 2", FixInput.NormalizePersianSingleLine("خيابان اول" & vbCrLf & "پلاک 2"))
        ' The multi-line form keeps the LF and still trims the trailing space.
        Assert.Equal("سطر یک" & vbLf & "سطر دو", FixInput.NormalizePersian("سطر يک" & vbLf & "سطر دو "))
        Assert.Equal("a5.doc", FixInput.NormalizePersianSingleLine("a5.doc"))
        ' Persian and Arabic-Indic digits become ASCII, and everything else, including the dash
        ' and the space, is dropped.
        Assert.Equal("0912345", FixInput.DigitsOnly("۰۹۱-٢٣ 45"))
        Assert.Equal("1001", FixInput.DigitsOnly(New Integer?(1001)))
        Assert.Equal("", FixInput.DigitsOnly(DBNull.Value))
        Assert.Equal("", FixInput.NormalizePersian(Nothing))
    End Sub

    <Fact>
    Public Sub DateOnlyPadsAndRejectsNonDates()
        ' Persian digits are read and month and day are padded to two digits; month 13 and text
        ' without slashes give empty text.
        Assert.Equal("1403/05/02", FixInput.DateOnly("۱۴۰۳/5/2"))
        Assert.Equal("", FixInput.DateOnly("1403/13/01"))
        Assert.Equal("", FixInput.DateOnly("14030502"))
        Assert.Equal("", FixInput.DateOnly(DBNull.Value))
    End Sub

    <Fact>
    Public Sub TryGetNullableIntegerReadsNumbersAndNeverThrows()
        Assert.Equal(7, FixInput.TryGetNullableInteger(7L))
        Assert.Equal(3, FixInput.TryGetNullableInteger(3.0))
        Assert.Equal(12, FixInput.TryGetNullableInteger("۱۲"))
        Assert.Null(FixInput.TryGetNullableInteger("abc"))
        Assert.Null(FixInput.TryGetNullableInteger(""))
        Assert.Null(FixInput.TryGetNullableInteger(DBNull.Value))
        ' Long.MaxValue does not fit an Integer, so Nothing comes back instead of an overflow.
        Assert.Null(FixInput.TryGetNullableInteger(Long.MaxValue))
    End Sub

    <Fact>
    Public Sub LookupCodeReadsBackEveryLabelMapper()
        Dim mappers As New Dictionary(Of Func(Of Object, String), List(Of ComboItem)) From {
            {AddressOf FixInput.Gender, ComboSources.GetGender()},
            {AddressOf FixInput.Education, ComboSources.GetEducation()},
            {AddressOf FixInput.MilitaryStatus, ComboSources.GetMilitaryStatus()},
            {AddressOf FixInput.MaritalStatus, ComboSources.GetMaritalStatus()},
            {AddressOf FixInput.Insurance, ComboSources.GetInsurance()},
            {AddressOf FixInput.Ownership, ComboSources.GetOwnership()},
            {AddressOf FixInput.Holiday, ComboSources.GetHoliday()},
            {AddressOf FixInput.HouseStatus, ComboSources.GetHouseStatus()},
            {AddressOf FixInput.Status, ComboSources.GetStatus()},
            {AddressOf FixInput.LicenseType, ComboSources.GetLicenseType()},
            {AddressOf FixInput.Grade, ComboSources.GetGrade()},
            {AddressOf FixInput.LegalType, ComboSources.GetLegalType()},
            {AddressOf FixInput.PlateType, ComboSources.GetPlateType()},
            {AddressOf FixInput.FuelType, ComboSources.GetFuelType()},
            {AddressOf FixInput.SubsidyType, ComboSources.GetSubsidyType()}}
        ' Every code of every list is turned into its label and read back, so LookupCode must
        ' return the same code for each label.
        For Each pair In mappers
            For Each item In pair.Value
                Dim code = CType(item.Value, Integer?)
                Assert.Equal(code, FixInput.LookupCode(pair.Key(code)))
            Next
        Next
        Assert.Equal(7, FixInput.LookupCode("7"))
        Assert.Null(FixInput.LookupCode("نامعلوم"))
        ' The label written with Arabic kaf and yeh is still found, so LookupCode compares letters
        ' after normalising them.
        Assert.Equal(2, FixInput.LookupCode("ملكي"))
    End Sub

    <Fact>
    Public Sub LabelMappersGiveEmptyTextForUnknownCodes()
        Assert.Equal("فعال", FixInput.Status(2))
        ' Unknown code 99, zero and Nothing all give empty text rather than throwing.
        Assert.Equal("", FixInput.Status(99))
        Assert.Equal("", FixInput.Gender(0))
        Assert.Equal("", FixInput.Gender(Nothing))
        Assert.Equal("خانم", FixInput.GenderTitle(2))
    End Sub

End Class
