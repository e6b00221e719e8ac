''' <summary>
''' Checks CoreData's case person and ledger calls on a fresh data.mdb, including how ledger changes
''' move the case balance and the sync list.
''' </summary>
<Collection("Data")>
Public Class PersonLedgerDataTests

    <Fact>
    Public Sub SaveCasePersonWritesPartnersAndOtherPersonsApart()
        Using New DataFolder()
            ' Partners (role 2) and other persons (role 3) are read and deleted by case id, person
            ' id and role together.
            Dim partnerId = CoreData.SaveCasePerson(New PersonDto With {.CaseId = 1001, .RoleType = 2, .FirstName = "مریم", .Mobile = "09121234567"})
            Dim otherId = CoreData.SaveCasePerson(New PersonDto With {.CaseId = 1001, .RoleType = 3, .FirstName = "رضا"})
            CoreData.SaveCasePerson(New PersonDto With {.CaseId = 1001, .RoleType = 2, .FirstName = "زهرا"})

            Dim partner = CoreData.GetCasePerson(1001, partnerId, 2)
            Assert.Equal({"مریم", "09121234567"}, {partner.FirstName, partner.Mobile})
            Assert.Equal(2, partner.RoleType)
            Assert.Equal("رضا", CoreData.GetCasePerson(1001, otherId, 3).FirstName)
            ' Partners come first, then the other persons.
            Assert.Equal({2, 2, 3}, CoreData.GetCasePersons(1001).Select(Function(p) p.RoleType.Value))

            ' A wrong case id deletes nothing and returns 0.
            Assert.Equal(0, CoreData.DeleteCasePerson(1002, partnerId, 2))
            Assert.Equal(1, CoreData.DeleteCasePerson(1001, partnerId, 2))
            Assert.Null(CoreData.GetCasePerson(1001, partnerId, 2))
            Assert.Equal(2, CoreData.GetCasePersons(1001).Count())
        End Using
    End Sub

    <Fact>
    Public Sub SaveLedgerAndDeleteLedgerKeepTheCaseBalance()
        Using New DataFolder()
            CoreData.SaveCase(DataFolder.NewCase("0013542419", "علی", "کریمی"))
            ' SaveLedger returns the new balance: a debit of 500 gives 500, then a credit of 200
            ' gives 500 - 200 = 300.
            Assert.Equal(500, CoreData.SaveLedger(New LedgerDto With {.CaseId = 1001, .Debit = 500, .Credit = 0, .EntryDate = "1403/01/01", .Description = "حق عضویت"}))
            Assert.Equal(300, CoreData.SaveLedger(New LedgerDto With {.CaseId = 1001, .Debit = 0, .Credit = 200, .EntryDate = "1403/02/01"}))
            Assert.Equal(300, CoreData.GetCase(1001).DebtBalance)

            Dim entries = CoreData.GetCaseLedger(1001).ToList()
            ' The later entry comes first, so entries(1) is the 500 debit.
            Assert.Equal({0D, 500D}, entries.Select(Function(e) e.Debit.Value))
            Assert.Equal("حق عضویت", entries(1).Description)

            ' Once the case is marked synced, deleting a ledger entry puts it back in the sync
            ' list.
            CoreData.SetCasesSynced({1001})
            ' Removing the 500 debit leaves 300 - 500 = -200; a second delete finds nothing and
            ' returns 0.
            Assert.Equal(-200, CoreData.DeleteLedger(entries(1).LedgerId.Value))
            Assert.Equal(1001, CoreData.GetCasesForSync(10).Single().CaseId)
            Assert.Equal(-200, CoreData.GetCase(1001).DebtBalance)
            Assert.Equal(0, CoreData.DeleteLedger(entries(1).LedgerId.Value))
        End Using
    End Sub

End Class
