''' <summary>
''' Checks what CoreData gives the dashboard and the sync: license statistics, the notification text
''' and the synced flag. Each test runs on its own DataFolder. Collection("Data") keeps them from
''' running in parallel with CaseDataTests.
''' </summary>
<Collection("Data")>
Public Class DashboardSyncDataTests

    <Fact>
    Public Sub GetLicenseStatisticsCountsStatusesExpiryAndDebt()
        Using New DataFolder()
            Dim today = ServerClock.TodayShamsi()
            CoreData.SaveCase(DataFolder.NewCase("0013542419", "علی", "کریمی", 2, 1, ServerClock.AddDaysShamsi(today, 30)))
            CoreData.SaveCase(DataFolder.NewCase("0067749828", "رضا", "احمدی", 2, 1, ServerClock.AddDaysShamsi(today, -1)))
            CoreData.SaveCase(DataFolder.NewCase("0075315629", "سارا", "بهرامی", 1))
            CoreData.SaveCase(DataFolder.NewCase("0084575948", "مینا", "رحیمی", 5))
            CoreData.SaveLedger(New LedgerDto With {.CaseId = 1002, .Debit = 700, .Credit = 0})
            CoreData.SaveLedger(New LedgerDto With {.CaseId = 1004, .Debit = 50, .Credit = 0})

            Dim s = CoreData.GetLicenseStatistics()
            ' Four cases, one each pending, canceled, valid and expired; two carry a positive
            ' ledger debt and two none.
            Assert.Equal({4, 1, 1, 1, 1, 2, 2}, {s.Total, s.Pending, s.Canceled, s.Valid, s.Expire, s.PositiveDebt, s.ZeroDebt})
            ' The total is 700, not 750: the 50 on case 1004 is left out of the total, though that
            ' case still counts toward PositiveDebt.
            Assert.Equal(700D, s.TotalDebt)
            Assert.Equal(11, s.Years.Count)
            ' Eleven year buckets, with all four cases in the last one.
            Assert.Equal(4, s.Years.Last().Count)
        End Using
    End Sub

    <Fact>
    Public Sub GetNotificationNamesCasesWhoseNotesHoldADateOfTheComingWeek()
        Using New DataFolder()
            Dim c = DataFolder.NewCase("0013542419", "علی", "کریمی")
            CoreData.SaveCase(c)
            ' Returns an empty string, not Nothing, when no note holds a date.
            Assert.Equal("", CoreData.GetNotification())

            ' A date three days ahead falls within the coming week, and the message names the case
            ' id and full name.
            c.Notes = "پیگیری در " & ServerClock.AddDaysShamsi(ServerClock.TodayShamsi(), 3)
            CoreData.SaveCase(c)
            Assert.Contains("پرونده 1001 علی کریمی", CoreData.GetNotification())
        End Using
    End Sub

    <Fact>
    Public Sub SetCasesSyncedMarksCasesSoNothingIsLeftToSync()
        Using New DataFolder()
            CoreData.SaveCase(DataFolder.NewCase("0013542419", "علی", "کریمی"))
            CoreData.SaveCase(DataFolder.NewCase("0067749828", "رضا", "احمدی"))

            Assert.Equal({1001, 1002}, CoreData.GetCasesForSync(10).Select(Function(x) x.CaseId.Value))
            ' The argument caps the count, and the lowest id comes first.
            Assert.Equal(1001, CoreData.GetCasesForSync(1).Single().CaseId)
            ' The repeated id 1001 is counted once, so two cases are reported as marked.
            Assert.Equal(2, CoreData.SetCasesSynced({1001, 1002, 1001}))
            Assert.Empty(CoreData.GetCasesForSync(10))
        End Using
    End Sub

End Class
