Imports System.Globalization

''' <summary>
''' Cleans values on their way into and out of the database. Text members never return Nothing:
''' empty or unusable input gives "". Inputs may be String, DBNull, Nothing or a boxed number.
''' Coded fields are stored as the Persian label of their ComboSources list and read back with
''' LookupCode.
''' </summary>
Public Class FixInput

    ''' <summary>
    ''' Arabic ي and ك become Persian ی and ک, and the text is trimmed. Line breaks are kept.
    ''' </summary>
    Public Shared Function NormalizePersian(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString().Replace("ي"c, "ی"c).Replace("ك"c, "ک"c).Trim()
    End Function

    ''' <summary>
    ''' As NormalizePersian, with every line break folded into one space.
    ''' </summary>
    Public Shared Function NormalizePersianSingleLine(value As Object) As String
        Return NormalizePersian(value).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    ''' <summary>
    ''' For fields typed in Persian letters (names, birth place, Serial3).
    ''' </summary>
    Public Shared Function NormalizePersianOnly(value As Object) As String
        Return NormalizePersianSingleLine(value)
    End Function

    ''' <summary>
    ''' Keeps the digits only. Persian (۰-۹) and Arabic-Indic (٠-٩) digits become ASCII; a number
    ''' becomes its decimal text.
    ''' </summary>
    Public Shared Function DigitsOnly(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return New String(AsciiDigits(Convert.ToString(value, CultureInfo.InvariantCulture)).Where(AddressOf Char.IsDigit).ToArray())
    End Function

    ''' <summary>
    ''' Every decimal digit (Persian, Arabic-Indic or ASCII) becomes its ASCII digit; other
    ''' characters stay.
    ''' </summary>
    Private Shared Function AsciiDigits(text As String) As String
        Dim chars = text.ToCharArray()
        For i = 0 To chars.Length - 1
            If Char.IsDigit(chars(i)) Then chars(i) = ChrW(AscW("0"c) + CharUnicodeInfo.GetDecimalDigitValue(chars(i)))
        Next
        Return New String(chars)
    End Function

    ''' <summary>
    ''' A Shamsi date as yyyy/MM/dd with ASCII digits, zero-padded, e.g. "1403/5/2" gives
    ''' "1403/05/02". "" when empty or not a date.
    ''' </summary>
    Public Shared Function DateOnly(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Dim parts = value.ToString().Trim().Split("/"c, "-"c)
        If parts.Length <> 3 Then Return ""
        Dim y = TryGetNullableInteger(DigitsOnly(parts(0)))
        Dim m = TryGetNullableInteger(DigitsOnly(parts(1)))
        Dim d = TryGetNullableInteger(DigitsOnly(parts(2)))
        If y Is Nothing OrElse m Is Nothing OrElse d Is Nothing Then Return ""
        If y < 1000 OrElse y > 9999 OrElse m < 1 OrElse m > 12 OrElse d < 1 OrElse d > 31 Then Return ""
        Return y.Value.ToString("0000") & "/" & m.Value.ToString("00") & "/" & d.Value.ToString("00")
    End Function

    ''' <summary>
    ''' The date text put into a Word bookmark: the date as DateOnly writes it.
    ''' </summary>
    Public Shared Function DateForWord(value As String) As String
        Return DateOnly(value)
    End Function

    ''' <summary>
    ''' DBNull, Nothing, "" and non-numeric text give Nothing; numbers and digit text (Persian
    ''' digits included) give their whole value. Never throws.
    ''' </summary>
    Public Shared Function TryGetNullableInteger(value As Object) As Integer?
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        Try
            If TypeOf value Is String Then
                Dim text = AsciiDigits(CStr(value).Trim())
                Dim n As Integer
                If Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
                Return Nothing
            End If
            Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads back a column written by one of the label mappers below: the label is looked up
    ''' across their lists (labels are unique there), digit text gives its number, and anything
    ''' else gives Nothing.
    ''' </summary>
    Public Shared Function LookupCode(value As Object) As Integer?
        Dim n = TryGetNullableInteger(value)
        If n IsNot Nothing Then Return n
        Dim label = NormalizePersianSingleLine(value)
        If label = "" Then Return Nothing
        For Each list In LabelLists()
            For Each item In list
                If NormalizePersianSingleLine(item.Text) = label Then Return CInt(item.Value)
            Next
        Next
        Return Nothing
    End Function

    Private Shared Function LabelLists() As List(Of ComboItem)()
        Return {ComboSources.GetGender(), ComboSources.GetEducation(), ComboSources.GetMilitaryStatus(),
                ComboSources.GetMaritalStatus(), ComboSources.GetInsurance(), ComboSources.GetOwnership(),
                ComboSources.GetHoliday(), ComboSources.GetHouseStatus(), ComboSources.GetStatus(),
                ComboSources.GetLicenseType(), ComboSources.GetGrade(), ComboSources.GetLegalType(),
                ComboSources.GetPlateType(), ComboSources.GetFuelType(), ComboSources.GetSubsidyType()}
    End Function

    ''' <summary>
    ''' The Text of the item whose Value equals the code; "" for Nothing, 0 or an unknown code.
    ''' </summary>
    Private Shared Function Label(list As List(Of ComboItem), code As Object) As String
        Dim n = TryGetNullableInteger(code)
        If n Is Nothing Then Return ""
        Dim item = list.FirstOrDefault(Function(i) CInt(i.Value) = n.Value)
        Return If(item Is Nothing, "", item.Text)
    End Function

    Public Shared Function Gender(code As Object) As String
        Return Label(ComboSources.GetGender(), code)
    End Function

    Public Shared Function Education(code As Object) As String
        Return Label(ComboSources.GetEducation(), code)
    End Function

    Public Shared Function MilitaryStatus(code As Object) As String
        Return Label(ComboSources.GetMilitaryStatus(), code)
    End Function

    Public Shared Function MaritalStatus(code As Object) As String
        Return Label(ComboSources.GetMaritalStatus(), code)
    End Function

    Public Shared Function Insurance(code As Object) As String
        Return Label(ComboSources.GetInsurance(), code)
    End Function

    Public Shared Function Ownership(code As Object) As String
        Return Label(ComboSources.GetOwnership(), code)
    End Function

    Public Shared Function Holiday(code As Object) As String
        Return Label(ComboSources.GetHoliday(), code)
    End Function

    Public Shared Function HouseStatus(code As Object) As String
        Return Label(ComboSources.GetHouseStatus(), code)
    End Function

    Public Shared Function Status(code As Object) As String
        Return Label(ComboSources.GetStatus(), code)
    End Function

    Public Shared Function LicenseType(code As Object) As String
        Return Label(ComboSources.GetLicenseType(), code)
    End Function

    Public Shared Function Grade(code As Object) As String
        Return Label(ComboSources.GetGrade(), code)
    End Function

    Public Shared Function LegalType(code As Object) As String
        Return Label(ComboSources.GetLegalType(), code)
    End Function

    Public Shared Function PlateType(code As Object) As String
        Return Label(ComboSources.GetPlateType(), code)
    End Function

    Public Shared Function FuelType(code As Object) As String
        Return Label(ComboSources.GetFuelType(), code)
    End Function

    Public Shared Function SubsidyType(code As Object) As String
        Return Label(ComboSources.GetSubsidyType(), code)
    End Function

    ''' <summary>
    ''' The title written before a person's name in letter text: "آقای" for a man (1), "خانم"
    ''' for a woman (2), "" otherwise.
    ''' </summary>
    Public Shared Function GenderTitle(code As Object) As String
        Select Case TryGetNullableInteger(code)
            Case 1
                Return "آقای"
            Case 2
                Return "خانم"
            Case Else
                Return ""
        End Select
    End Function

End Class
