Imports System.Drawing

<Collection("Data")>
Public Class FileDataTests

    <Fact>
    Public Sub SaveFileGetFilesGetImageAndDeleteFileStayInTheDataFolder()
        Using New DataFolder()
            Dim png As Byte()
            Using bmp As New Bitmap(40, 20), ms As New MemoryStream()
                bmp.Save(ms, Imaging.ImageFormat.Png)
                png = ms.ToArray()
            End Using

            ' With no flag and with True the same name comes back and no new file is added; False
            ' keeps both files and returns the next free name with -1, so two files match
            ' afterwards.
            Assert.Equal("1001.png", CoreData.SaveFile("madarek", "1001.png", png))
            Assert.Equal("1001.png", CoreData.SaveFile("madarek", "1001.png", png, True))
            Assert.Equal("1001-1.png", CoreData.SaveFile("madarek", "1001.png", png, False))
            Assert.Equal(2, CoreData.GetFiles("madarek", 1001, ".png,.jpg").Count)

            ' Width 10 with height 0 scales the 40 by 20 image by its ratio, so the height comes
            ' out 5.
            Using img = Image.FromStream(New MemoryStream(CoreData.GetImage("madarek\1001.png", 10, 0)))
                Assert.Equal({10, 5}, {img.Width, img.Height})
            End Using

            Assert.True(CoreData.DeleteFile("madarek\1001.png"))
            Assert.False(CoreData.DeleteFile("madarek\1001.png"))
            Assert.Single(CoreData.GetFiles("madarek", 1001, ""))
            ' A folder of .. is refused with Nothing, keeping files inside the data folder.
            Assert.Null(CoreData.SaveFile("..", "1001.png", png))
        End Using
    End Sub

End Class
