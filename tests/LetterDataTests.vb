''' <summary>
''' Saves two letters through CoreData and finds them by id, by case, by free-text search and by
''' field filters.
''' </summary>
<Collection("Data")>
Public Class LetterDataTests

    <Fact>
    Public Sub SaveLetterNumbersFrom1001AndTheLetterIsFoundEveryWay()
        Using New DataFolder()
            Dim letter As New LetterDto With {.LetterType = "S", .Correspondent = "شهرداری", .Subject = "تمدید پروانه", .Content = "متن نامه", .CaseId = 1001}
            ' Letter ids start at 1001 in a fresh data folder, and the second letter gets 1002.
            Assert.Equal(1001, CoreData.SaveLetter(letter))
            Assert.Equal(1002, CoreData.SaveLetter(New LetterDto With {.LetterType = "R", .Correspondent = "دارایی", .Subject = "مالیات", .CaseId = 1002}))

            letter.Subject = "ابطال پروانه"
            ' Saving the same object again updates letter 1001 instead of adding a third letter.
            Assert.Equal(1001, CoreData.SaveLetter(letter))
            Dim got = CoreData.GetLetter(1001)
            ' The registry number is the id as text, and the letter date is today's Shamsi date.
            Assert.Equal({"ابطال پروانه", "1001", ServerClock.TodayShamsi()}, {got.Subject, got.RegistryNumber, got.LetterDate})

            Assert.Equal(1001, CoreData.GetCaseLetters(1001).Single().LetterId)
            ' An empty search returns every letter, highest id first.
            Assert.Equal({1002, 1001}, CoreData.SearchLetters("").Select(Function(l) l.LetterId.Value))
            Assert.Equal("دارایی", CoreData.SearchLetters("1002").Single().Correspondent)
            Assert.Equal(1001, CoreData.SearchLetters("ابطال").Single().LetterId)
            Assert.Equal(1002, CoreData.FilterLetters(New FilterLettersRequestDto With {.LetterType = "R"}).Single().LetterId)
            ' The correspondent and content filters match on part of the text.
            Assert.Equal(1001, CoreData.FilterLetters(New FilterLettersRequestDto With {.Correspondent = "شهر", .Content = "متن"}).Single().LetterId)
        End Using
    End Sub

End Class
