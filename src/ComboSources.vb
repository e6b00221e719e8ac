' Builds the item lists that selection controls bind to, each entry pairing a display Text with a
' Value. Every call creates a new list, so callers can change theirs without affecting others.
' Most lists use fixed integer codes starting at 1, but some use string keys, a Double or an enum
' member, so a consumer must compare Value using the type that list assigns. GetJobs reads its
' entries from CoreData, and GetFonts includes only font families installed on the machine.
Imports System.Windows.Media

Public Class ComboSources
    ''' <summary>
    ''' Values here are ApplicationMode members rather than numbers, so the selection maps straight
    ''' to the enum.
    ''' </summary>
    Public Shared Function GetAppMode() As List(Of ComboItem)
        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "محلی", .Value = ApplicationMode.Local},
            New ComboItem() With {.Text = "میزبان", .Value = ApplicationMode.Server},
            New ComboItem() With {.Text = "کاربر شبکه", .Value = ApplicationMode.Client}
            }
    End Function
    ''' <summary>
    ''' Codes 1 and 2, so a stored 0 matches no entry.
    ''' </summary>
    Public Shared Function GetGender() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "مرد", .Value = 1},
            New ComboItem() With {.Text = "زن", .Value = 2}
            }
    End Function
    ''' <summary>
    ''' Codes 1 and 2, with no entry for 0.
    ''' </summary>
    Public Shared Function GetMaritalStatus() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "مجرد", .Value = 1},
            New ComboItem() With {.Text = "متاهل", .Value = 2}
            }
    End Function
    ''' <summary>
    ''' Codes 1 through 9 rise with the level of education, so comparing codes orders the levels.
    ''' </summary>
    Public Shared Function GetEducation() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "ابتدایی", .Value = 1},
            New ComboItem() With {.Text = "راهنمایی", .Value = 2},
            New ComboItem() With {.Text = "سیکل", .Value = 3},
            New ComboItem() With {.Text = "متوسطه", .Value = 4},
            New ComboItem() With {.Text = "دیپلم", .Value = 5},
            New ComboItem() With {.Text = "فوق دیپلم", .Value = 6},
            New ComboItem() With {.Text = "لیسانس", .Value = 7},
            New ComboItem() With {.Text = "فوق لیسانس", .Value = 8},
            New ComboItem() With {.Text = "دکتری", .Value = 9}
            }
    End Function
    ''' <summary>
    ''' Codes 1 through 5, with 5 as the catch-all "other" entry.
    ''' </summary>
    Public Shared Function GetMilitaryStatus() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "پایان خدمت", .Value = 1},
            New ComboItem() With {.Text = "معافیت دائم", .Value = 2},
            New ComboItem() With {.Text = "معافیت تحصیلی", .Value = 3},
            New ComboItem() With {.Text = "معافیت پزشکی", .Value = 4},
            New ComboItem() With {.Text = "سایر", .Value = 5}
            }
    End Function
    ''' <summary>
    ''' Code 1 means no insurance, so "none" is a real selection and not an empty value.
    ''' </summary>
    Public Shared Function GetInsurance() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "ندارد", .Value = 1},
            New ComboItem() With {.Text = "تامین اجتماعی", .Value = 2},
            New ComboItem() With {.Text = "خدمات درمانی", .Value = 3},
            New ComboItem() With {.Text = "سازمانهای بیمه ای", .Value = 4}
            }
    End Function
    ''' <summary>
    ''' Codes 1 through 3.
    ''' </summary>
    Public Shared Function GetOwnership() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "استیجاری", .Value = 1},
            New ComboItem() With {.Text = "ملکی", .Value = 2},
            New ComboItem() With {.Text = "وکالتی", .Value = 3}
            }
    End Function
    ''' <summary>
    ''' Codes 1 and 2.
    ''' </summary>
    Public Shared Function GetHouseStatus() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "مالک", .Value = 1},
            New ComboItem() With {.Text = "مستاجر", .Value = 2}
            }
    End Function
    ''' <summary>
    ''' Each label's ordinal word matches its code, 1 through 4.
    ''' </summary>
    Public Shared Function GetSubsidyType() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "نوع یک", .Value = 1},
            New ComboItem() With {.Text = "نوع دو", .Value = 2},
            New ComboItem() With {.Text = "نوع سه", .Value = 3},
            New ComboItem() With {.Text = "نوع چهار", .Value = 4}
            }
    End Function
    ''' <summary>
    ''' Codes 1 through 3, where 3 is the dual-fuel option.
    ''' </summary>
    Public Shared Function GetFuelType() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "بنزین", .Value = 1},
            New ComboItem() With {.Text = "گازوئیل", .Value = 2},
            New ComboItem() With {.Text = "دوگانه", .Value = 3}
            }
    End Function
    ''' <summary>
    ''' Codes 1 and 2.
    ''' </summary>
    Public Shared Function GetPlateType() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "شخصی", .Value = 1},
            New ComboItem() With {.Text = "عمومی", .Value = 2}
            }
    End Function
    ''' <summary>
    ''' Weekdays run from Saturday = 1 to Friday = 7, so these codes do not follow DayOfWeek
    ''' numbering.
    ''' </summary>
    Public Shared Function GetHoliday() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "شنبه", .Value = 1},
            New ComboItem() With {.Text = "یکشنبه", .Value = 2},
            New ComboItem() With {.Text = "دوشنبه", .Value = 3},
            New ComboItem() With {.Text = "سه شنبه", .Value = 4},
            New ComboItem() With {.Text = "چهارشنبه", .Value = 5},
            New ComboItem() With {.Text = "پنجشنبه", .Value = 6},
            New ComboItem() With {.Text = "جمعه", .Value = 7}
            }
    End Function
    ''' <summary>
    ''' Codes 1 through 7.
    ''' </summary>
    Public Shared Function GetLicenseType() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "تولیدی", .Value = 1},
            New ComboItem() With {.Text = "خدمات فنی", .Value = 2},
            New ComboItem() With {.Text = "توزیعی", .Value = 3},
            New ComboItem() With {.Text = "خدمات", .Value = 4},
            New ComboItem() With {.Text = "سیار", .Value = 5},
            New ComboItem() With {.Text = "کارت شهری", .Value = 6},
            New ComboItem() With {.Text = "کارت فنی", .Value = 7}
            }
    End Function
    ''' <summary>
    ''' List order is 3, 2, 1, 4, 5, so an item's position differs from its Value; select by Value,
    ''' not by index.
    ''' </summary>
    Public Shared Function GetGrade() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "سه", .Value = 3},
            New ComboItem() With {.Text = "دو", .Value = 2},
            New ComboItem() With {.Text = "یک", .Value = 1},
            New ComboItem() With {.Text = "ممتاز", .Value = 4},
            New ComboItem() With {.Text = "لوکس", .Value = 5}
            }
    End Function
    ''' <summary>
    ''' Codes 1 through 6 in the order the labels are listed.
    ''' </summary>
    Public Shared Function GetStatus() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "اقدام", .Value = 1},
            New ComboItem() With {.Text = "فعال", .Value = 2},
            New ComboItem() With {.Text = "تمدید", .Value = 3},
            New ComboItem() With {.Text = "تغییرمحل", .Value = 4},
            New ComboItem() With {.Text = "باطل", .Value = 5},
            New ComboItem() With {.Text = "حذف", .Value = 6}
            }
    End Function
    ''' <summary>
    ''' Each Value equals the number of years in its label (10, 5, 3, 1), listed from longest to
    ''' shortest.
    ''' </summary>
    Public Shared Function GetValidity() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "ده سال", .Value = 10},
            New ComboItem() With {.Text = "پنج سال", .Value = 5},
            New ComboItem() With {.Text = "سه سال", .Value = 3},
            New ComboItem() With {.Text = "یک سال", .Value = 1}
            }
    End Function
    ''' <summary>
    ''' Code 1 is a natural person and code 2 is a legal entity.
    ''' </summary>
    Public Shared Function GetLegalType() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "حقیقی", .Value = 1},
            New ComboItem() With {.Text = "حقوقی", .Value = 2}
            }
    End Function
    ''' <summary>
    ''' Text and Value are the same string, so the stored value is the letter itself.
    ''' </summary>
    Public Shared Function GetSerial3() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "الف", .Value = "الف"},
            New ComboItem() With {.Text = "ب", .Value = "ب"},
            New ComboItem() With {.Text = "ج", .Value = "ج"},
            New ComboItem() With {.Text = "د", .Value = "د"}
            }
    End Function
    ''' <summary>
    ''' Numeric sizes 64, 100 and 150 for small, medium and large.
    ''' </summary>
    Public Shared Function GetAvatarSize() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "کوچک", .Value = 64},
            New ComboItem() With {.Text = "متوسط", .Value = 100},
            New ComboItem() With {.Text = "بزرگ", .Value = 150}
            }
    End Function
    ''' <summary>
    ''' Single-letter string codes "S" and "R" rather than integers.
    ''' </summary>
    Public Shared Function GetLetterType() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "ارسالی", .Value = "S"},
            New ComboItem() With {.Text = "رسیده", .Value = "R"}
            }
    End Function
    ''' <summary>
    ''' Values are string keys that name letter templates.
    ''' </summary>
    Public Shared Function GetLetterTemp() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "تقاضا نامه", .Value = "Tagaza"},
            New ComboItem() With {.Text = "استعلام بهداشت", .Value = "Behdasht"},
            New ComboItem() With {.Text = "آزمون فنی و حرفه ای", .Value = "AzmonFani"},
            New ComboItem() With {.Text = "آموزش احکام تجارت", .Value = "AhkamTejarat"},
            New ComboItem() With {.Text = "گواهی در دست اقدام", .Value = "Egdam"},
            New ComboItem() With {.Text = "گواهی اصالت پروانه", .Value = "Esalat"},
            New ComboItem() With {.Text = "گواهی ابطال پروانه", .Value = "Canceled"},
            New ComboItem() With {.Text = "تعهد اجاره نامه عادی", .Value = "EjarehNameh"}
            }
    End Function
    ''' <summary>
    ''' A subset of GetLetterTemp using the same keys, so a key renamed there must be renamed here
    ''' as well.
    ''' </summary>
    Public Shared Function GetPersonLetterTemp() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "استعلام بهداشت", .Value = "Behdasht"},
            New ComboItem() With {.Text = "آزمون فنی و حرفه ای", .Value = "AzmonFani"},
            New ComboItem() With {.Text = "آموزش احکام تجارت", .Value = "AhkamTejarat"}
            }
    End Function
    ''' <summary>
    ''' String keys "Debit" and "Credit" rather than numeric codes.
    ''' </summary>
    Public Shared Function GetLedgerType() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "بدهکار", .Value = "Debit"},
            New ComboItem() With {.Text = "بستانکار", .Value = "Credit"}
            }
    End Function

    ''' <summary>
    ''' Mixes membership-status filters with date-based options (ACTION_DATE, ISSUE_DATE,
    ''' EXPIRY_DATE) in one list, and "ALL" selects every member.
    ''' </summary>
    Public Shared Function GetStatusFilter() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "همه اعضاء", .Value = "ALL"},
            New ComboItem() With {.Text = "دارای اعتبار", .Value = "ACTIVE"},
            New ComboItem() With {.Text = "منقضی شده", .Value = "EXPIRED"},
            New ComboItem() With {.Text = "دردست اقدام", .Value = "IN_PROGRESS"},
            New ComboItem() With {.Text = "تمدید", .Value = "RENEWAL"},
            New ComboItem() With {.Text = "تغییرمحل", .Value = "TRANSFER"},
            New ComboItem() With {.Text = "باطل شده", .Value = "CANCELLED"},
            New ComboItem() With {.Text = "غیر از باطل شده ها", .Value = "NOT_CANCELLED"},
            New ComboItem() With {.Text = "حذف شده", .Value = "DELETED"},
            New ComboItem() With {.Text = "علامتگذاری شده", .Value = "FLAGGED"},
            New ComboItem() With {.Text = "تاریخ اقدام", .Value = "ACTION_DATE"},
            New ComboItem() With {.Text = "تاریخ صدور", .Value = "ISSUE_DATE"},
            New ComboItem() With {.Text = "تاریخ انقضاء", .Value = "EXPIRY_DATE"}
            }
    End Function
    ''' <summary>
    ''' ISSUE_DATE and EXPIRY_DATE are the same keys used in GetStatusFilter.
    ''' </summary>
    Public Shared Function GetOrderBy() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "شماره پرونده", .Value = "CASE_ID"},
            New ComboItem() With {.Text = "نام خانوادگی", .Value = "LAST_NAME"},
            New ComboItem() With {.Text = "آدرس واحد صنفی", .Value = "WORK_ADDRESS"},
            New ComboItem() With {.Text = "پلاک واحد صنفی", .Value = "WORK_ADDRESS_NO"},
            New ComboItem() With {.Text = "تاریخ صدور", .Value = "ISSUE_DATE"},
            New ComboItem() With {.Text = "تاریخ انقضاء", .Value = "EXPIRY_DATE"}
            }
    End Function
    ''' <summary>
    ''' Values are the strings "1" to "4", not integers, so comparing them with a number needs a
    ''' conversion.
    ''' </summary>
    Public Shared Function GetReportType() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "لیست کلی", .Value = "1"},
            New ComboItem() With {.Text = "لیست انتخابات", .Value = "2"},
            New ComboItem() With {.Text = "لیست بازرسی عمودی", .Value = "3"},
            New ComboItem() With {.Text = "لیست بازرسی افقی", .Value = "4"}
            }
    End Function
    ''' <summary>
    ''' Codes start at 2, and there is no entry for 1.
    ''' </summary>
    Public Shared Function GetRoleType() As List(Of ComboItem)
        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "شریک", .Value = 2},
            New ComboItem() With {.Text = "مباشر", .Value = 3}
            }
    End Function
    ''' <summary>
    ''' Codes 1 through 11.
    ''' </summary>
    Public Shared Function GetCorrespondent() As List(Of ComboItem)
        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "ریاست محترم اتاق اصناف", .Value = 1},
            New ComboItem() With {.Text = "ریاست محترم اتاق اصناف - ستاد اجرایی", .Value = 2},
            New ComboItem() With {.Text = "ریاست محترم اتاق اصناف - بازرسی و نظارت", .Value = 3},
            New ComboItem() With {.Text = "ریاست محترم اداره امور اصناف", .Value = 4},
            New ComboItem() With {.Text = "ریاست محترم اداره امور مالیاتی", .Value = 5},
            New ComboItem() With {.Text = "ریاست محترم شهرداری منطقه مربوطه", .Value = 6},
            New ComboItem() With {.Text = "ریاست محترم سازمان تامین اجتماعی شعبه مربوطه", .Value = 7},
            New ComboItem() With {.Text = "ریاست محترم بانک", .Value = 8},
            New ComboItem() With {.Text = "ریاست محترم اداره نظارت بر اماکن عمومی ", .Value = 9},
            New ComboItem() With {.Text = "ریاست محترم غله و خدمات بازرگانی", .Value = 10},
            New ComboItem() With {.Text = "مدیرعامل محترم شرکت غله و خدمات بازرگانی", .Value = 11}
            }
    End Function
    ''' <summary>
    ''' Codes 1 through 14. Item 11 uses the literal text "20%" as its label.
    ''' </summary>
    Public Shared Function GetDescription() As List(Of ComboItem)
        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "واریز الکترونیکی", .Value = 1},
            New ComboItem() With {.Text = "واریز فیش", .Value = 2},
            New ComboItem() With {.Text = "واگذاری چک ", .Value = 3},
            New ComboItem() With {.Text = "پرداخت نقدی", .Value = 4},
            New ComboItem() With {.Text = "اعمال تخفیف", .Value = 5},
            New ComboItem() With {.Text = "ورودیه", .Value = 6},
            New ComboItem() With {.Text = "اتاق اصناف ایران", .Value = 7},
            New ComboItem() With {.Text = "اتاق اصناف استان", .Value = 8},
            New ComboItem() With {.Text = "نظارت و بازرسی", .Value = 9},
            New ComboItem() With {.Text = "بازرگانی", .Value = 10},
            New ComboItem() With {.Text = "20%", .Value = 11},
            New ComboItem() With {.Text = "هزینه بازرسی", .Value = 12},
            New ComboItem() With {.Text = "هزینه آزمون", .Value = 13},
            New ComboItem() With {.Text = "حق عضویت سال", .Value = 14}
            }
    End Function

    ''' <summary>
    ''' Converts the job records from CoreData into items, with the job code as Value and the
    ''' record's LicenseType kept in Tag for callers.
    ''' </summary>
    Public Shared Function GetJobs() As List(Of ComboItem)
        Dim Result As New List(Of ComboItem)
        Try
            Dim Jobs = CoreData.GetJobs
            ' A null source gives an empty list, not an error.
            If Jobs Is Nothing Then Return Result

            For Each item In Jobs
                Dim Name As String = item.JobName
                ' A missing job name becomes an empty string, so every item has non-null Text.
                If Name Is Nothing Then Name = ""
                Result.Add(New ComboItem() With {
                      .Text = Name,
                      .Value = item.JobCode,
                      .Tag = item.LicenseType
                  })
            Next

        Catch ex As Exception
            ' Any failure, whether from CoreData or from reading a record, is rethrown with this
            ' message and the original exception kept as the inner exception.
            Throw New Exception("ساخت لیست رسته ها با خطا مواجه شد", ex)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Call order sets list order: the Persian fonts come first, then the general system fonts.
    ''' Only installed families are added, so the list can be shorter than the candidate list or
    ''' empty.
    ''' </summary>
    Public Shared Function GetFonts() As List(Of ComboItem)

        Dim List As New List(Of ComboItem)

        ' فونت‌های فارسی که احتمالاً در سیستم کاربر وجود دارند
        ' ترتیب بر اساس اولویت (فونت‌های زیباتر اول)
        AddFontIfExists(List, "B Titr", "B Titr")
        AddFontIfExists(List, "B Mitra", "B Mitra")
        AddFontIfExists(List, "B Nazanin", "B Nazanin")
        AddFontIfExists(List, "B Traffic", "B Traffic")
        AddFontIfExists(List, "B Zar", "B Zar")

        ' فونت‌های مدرن
        AddFontIfExists(List, "IRANSans", "IRANSans")
        ' The one entry whose lookup name differs from its display name.
        AddFontIfExists(List, "IRANSansWeb", "IRANSans Web")
        AddFontIfExists(List, "Vazir", "Vazir")
        AddFontIfExists(List, "Vazirmatn", "Vazirmatn")

        ' فونت‌های عمومی
        AddFontIfExists(List, "Segoe UI", "Segoe UI")
        AddFontIfExists(List, "Tahoma", "Tahoma")
        AddFontIfExists(List, "Arial", "Arial")

        Return List
    End Function
    ''' <summary>
    ''' Scans every installed family for each candidate, comparing Source case-insensitively. It
    ''' adds at most one entry per call because of Exit For and adds nothing when the font is
    ''' absent. Value receives FontName, not DisplayName.
    ''' </summary>
    Private Shared Sub AddFontIfExists(List As List(Of ComboItem), FontName As String, DisplayName As String)

        For Each font As FontFamily In Fonts.SystemFontFamilies
            If String.Compare(font.Source, FontName, True) = 0 Then
                List.Add(New ComboItem() With {
                .Text = DisplayName,
                .Value = FontName
            })
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values are Double multipliers, and each label's percentage equals Value * 100, for example
    ''' 1.25 shown as 125%.
    ''' </summary>
    Public Shared Function GetFontScale() As List(Of ComboItem)

        Return New List(Of ComboItem) From {
            New ComboItem() With {.Text = "کوچک (90%)", .Value = 0.9},
            New ComboItem() With {.Text = "معمولی (100%)", .Value = 1.0},
            New ComboItem() With {.Text = "بزرگ (110%)", .Value = 1.1},
            New ComboItem() With {.Text = "خیلی بزرگ (125%)", .Value = 1.25}
            }
    End Function
End Class
