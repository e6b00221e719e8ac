''' <summary>
''' Checks that DatabaseManager.ResetOleDbProvider succeeds over a fresh data folder and returns
''' False once data.mdb is deleted.
''' </summary>
<Collection("Data")>
Public Class DatabaseManagerTests

    <Fact>
    Public Sub ResetOleDbProviderOpensDataMdbAndFailsWithoutIt()
        Using data As New DataFolder()
            Assert.True(DatabaseManager.ResetOleDbProvider())
            File.Delete(Path.Combine(data.Folder, "data.mdb"))
            Assert.False(DatabaseManager.ResetOleDbProvider())
        End Using
    End Sub

End Class
