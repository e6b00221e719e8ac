Partial Public Class NationalId

	''' <summary>
	''' تعیین شهر محل صدور شناسنامه بر اساس کد ملی.
	''' </summary>
	''' <param name="nationalCode">کد ملی 10 رقمی. می تواند شامل صفرهای سمت چب نیز باشد.</param>
	''' <returns>در صورت وجود اطلاعات در جدول وگرنه رشته خالی برمی گرداند.</returns>
	Public Shared Function GetIssuePlace(ByVal nationalCode As String) As String
		If String.IsNullOrEmpty(nationalCode) Then
			Return ""
		End If

		' Substring(0, 3) would throw on a shorter string. Input is not trimmed or checked with
		' IsValid here; the first three characters are used as they stand.
		If nationalCode.Length < 3 Then
			Return ""
		End If

		Return GetIssuePlaceByCode(nationalCode.Substring(0, 3))
	End Function

	''' <summary>
	''' تعیین شهر محل صدور شناسنامه بر اساس 3 رقم اول کد ملی.
	''' </summary>
	''' <param name="code3Digit">3 رقم اول از کد ملی. می تواند شامل صفرهای سمت چب نیز باشد.</param>
	''' <returns>در صورت وجود اطلاعات در جدول وگرنه رشته خالی برمی گرداند.</returns>
	Public Shared Function GetIssuePlaceByCode(ByVal code3Digit As String) As String
		Dim s As String = ""
		' An absent key and a key mapped to an empty name both come back as an empty string.
		If _issuePlaces.TryGetValue(code3Digit, s) Then
			Return s
		End If

		Return ""
	End Function
End Class
