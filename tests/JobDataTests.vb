''' <summary>
''' Runs CoreData's job calls against a fresh data.mdb: SaveJob inserts new jobs and updates one
''' read back from GetJobs, each reporting one row, and DeleteJob reports zero once the row is gone.
''' </summary>
<Collection("Data")>
Public Class JobDataTests

    <Fact>
    Public Sub SaveJobInsertsAndUpdatesThenDeleteJobRemoves()
        Using New DataFolder()
            Assert.Equal(1, CoreData.SaveJob(New JobDto With {.JobName = "قنادی", .JobCode = 12, .LicenseType = 1}).Data)
            CoreData.SaveJob(New JobDto With {.JobName = "نانوایی", .JobCode = 7, .LicenseType = 2})
            Dim job = CoreData.GetJobs().First()
            Assert.Equal({"قنادی", 12, 1}, {job.JobName, job.JobCode, job.LicenseType})

            job.JobName = "آهنگری"
            job.LicenseType = 3
            ' The job carries the JobId that GetJobs gave it, so this updates the row and the list
            ' still holds two jobs.
            Assert.Equal(1, CoreData.SaveJob(job).Data)
            Assert.Equal({"آهنگری", "نانوایی"}, CoreData.GetJobs().Select(Function(j) j.JobName))
            Assert.Equal(3, CoreData.GetJobs().First().LicenseType)

            Assert.Equal(1, CoreData.DeleteJob(job.JobId.Value).Data)
            Assert.Equal(0, CoreData.DeleteJob(job.JobId.Value).Data)
            Assert.Single(CoreData.GetJobs())
        End Using
    End Sub

End Class
