''' <summary>
''' Checks how CoreData saves, reads, searches and filters cases, with each test working in its own
''' DataFolder that is disposed at End Using. Collection("Data") places these tests in one xUnit
''' collection, so they never run in parallel with the other classes in it.
''' </summary>
<Collection("Data")>
Public Class CaseDataTests

    <Fact>
    Public Sub SaveCaseNumbersFrom1001RefusesTheSameActionAndUpdates()
        Using New DataFolder()
            Dim c = DataFolder.NewCase("0013542419", "علی", "کریمی")
            Dim saved = CoreData.SaveCase(c)
            Assert.True(saved.Success)
            ' In an empty store the first case gets id 1001, and SaveCase stamps ActionDate with
            ' today's Shamsi date.
            Assert.Equal(1001, saved.Data)
            Assert.Equal(ServerClock.TodayShamsi(), c.ActionDate)

            Dim again = DataFolder.NewCase("0013542419", "رضا", "کریمی")
            again.ActionDate = c.ActionDate
            ' The same national id on the same action date is refused, and Data carries the id of
            ' the existing case, 1001.
            Dim refused = CoreData.SaveCase(again)
            Assert.False(refused.Success)
            Assert.Equal(1001, refused.Data)

            c.FirstName = "حسن"
            c.Status = 5
            ' Saving the same object again counts as an update and succeeds.
            Assert.True(CoreData.SaveCase(c).Success)
            CoreData.SaveCasePerson(New PersonDto With {.CaseId = 1001, .RoleType = 2, .FirstName = "مریم", .NationalId = "0013542419"})
            Dim got = CoreData.GetCase(1001)
            Assert.Equal({"حسن", "کریمی", "0013542419"}, {got.FirstName, got.LastName, got.NationalId})
            Assert.Equal(5, got.Status)
            ' The RoleType 2 person saved for case 1001 comes back as its single partner.
            Assert.Equal("مریم", got.Partners.Single().FirstName)
            Assert.Null(CoreData.GetCase(1002))
        End Using
    End Sub

    <Fact>
    Public Sub SearchCasesFindsByNameInBothLetterFormsNationalIdMobileAndId()
        Using data As New DataFolder()
            Dim c = DataFolder.NewCase("0013542419", "علی", "کریمی")
            c.Mobile = "09121234567"
            CoreData.SaveCase(c)
            CoreData.SaveCase(DataFolder.NewCase("0067749828", "رضا", "احمدی"))
            ' This raw row uses the Arabic forms of yeh and keheh, which the Persian-letter search
            ' must still match.
            data.Execute("INSERT INTO table1 (id, nam, namkha) VALUES (1003, 'علي', 'كريمي')")

            Dim byName = CoreData.SearchCases("علی کریمی")
            ' The raw row 1003 is expected before 1001.
            Assert.Equal({1003, 1001}, byName.Select(Function(x) x.CaseId.Value))
            ' The first hit is row 1003, stored with Arabic letters, yet its last name comes back
            ' in Persian letter forms.
            Assert.Equal("کریمی", byName.First().LastName)
            Assert.Equal(1001, CoreData.SearchCases("0013542419").Single().CaseId)
            Assert.Equal(1001, CoreData.SearchCases("09121234567").Single().CaseId)
            ' A numeric query also matches a case id.
            Assert.Equal("رضا", CoreData.SearchCases("1002").Single().FirstName)
        End Using
    End Sub

    <Fact>
    Public Sub FilterCasesSplitsActiveFromExpiredAtTodayAndFiltersByLicenceAndSubsidyType()
        Using New DataFolder()
            Dim today = ServerClock.TodayShamsi()
            CoreData.SaveCase(DataFolder.NewCase("0013542419", "علی", "کریمی", 2, 1, ServerClock.AddDaysShamsi(today, 30)))
            CoreData.SaveCase(DataFolder.NewCase("0067749828", "رضا", "احمدی", 2, 1, today))
            Dim third = DataFolder.NewCase("0075315629", "سارا", "بهرامی", 1, 3)
            third.SubsidyType = 2
            CoreData.SaveCase(third)

            Assert.Equal(1001, CoreData.FilterCases(New FilterCasesRequestDto With {.StatusFilter = "ACTIVE"}).Single().CaseId)
            ' An expiry equal to today counts as expired, while the case expiring 30 days ahead is
            ' the only active one.
            Assert.Equal(1002, CoreData.FilterCases(New FilterCasesRequestDto With {.StatusFilter = "EXPIRED"}).Single().CaseId)
            Dim licence1 = CoreData.FilterCases(New FilterCasesRequestDto With {.LicenseType = 1, .OrderBy = "LAST_NAME"})
            Assert.Equal({"احمدی", "کریمی"}, licence1.Select(Function(x) x.LastName))
            ' The FuelType filter matches the SubsidyType that was set only on the third case.
            Assert.Equal(1003, CoreData.FilterCases(New FilterCasesRequestDto With {.FuelType = 2}).Single().CaseId)
        End Using
    End Sub

End Class
