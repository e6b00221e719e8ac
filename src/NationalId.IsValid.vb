''' <summary>
''' سرویس های مربوط به شناسه ملی
''' </summary>
Partial Public Class NationalId
	''' <summary>
	''' اعتبار سنجی کد 10 رقمی ملی
	''' </summary>
	''' <param name="nationalCode">می تواند شامل صفهای عقب کد هم باشد.</param>
	''' <returns>اعتبار</returns>
	Public Shared Function IsValid(ByVal nationalCode As String) As Boolean
		If String.IsNullOrEmpty(nationalCode) Then
			Return False
		End If

		' Surrounding spaces are dropped before the length check, so " 0013542419 " is treated as
		' ten digits.
		nationalCode = nationalCode.Trim()

		If nationalCode.Length <> 10 Then
			Return False
		End If

		If Not nationalCode.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
			Return False
		End If

		' Repeated digits can pass the checksum. For 1111111111 the sum is 54, 54 mod 11 is 10,
		' and 11 - 10 = 1 matches the last digit. So they are rejected outright.
		Dim invalids() As String = New String(9) {"0000000000", "1111111111", "2222222222", "3333333333", "4444444444", "5555555555", "6666666666", "7777777777", "8888888888", "9999999999"}
		For Each k As String In invalids
			If nationalCode = k Then
				Return False
			End If
		Next

		Const MinIndex As Integer = 0
		Const MaxIndex As Integer = 8
		Dim sum As Integer = 0
		' The first nine digits get weights 10 down to 2. For 0013542419 the sum is 101, and 101
		' mod 11 is 2.
		For p As Integer = MinIndex To MaxIndex
			sum += CInt(nationalCode.Substring(p, 1)) * (10 - p)
		Next

		Dim remainder As Integer = sum Mod 11
		Dim checkDigit As Integer = CInt(nationalCode.Substring(9, 1))

		' A remainder of 0 or 1 is itself the check digit. Otherwise the check digit is 11 minus
		' the remainder, so 2 needs 9 and 0013542419 is valid.
		If remainder < 2 Then
			Return checkDigit = remainder
		End If

		Return checkDigit = (11 - remainder)
	End Function

End Class
