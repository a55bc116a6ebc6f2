''' <summary>
''' Checks that image file names pad the page number to four digits yet keep a longer number whole,
''' and that storing a historical index image never replaces a file already at the target, even
''' under CopyOverwrite.
''' </summary>
Public Class ImageFileTests
    Inherits ZalsaLiaTest

    <Fact>
    Public Sub ImageFilesAreNamedAndCopiedWithoutOverwriting()
        Assert.Equal("12345-0007.tif", NameImageFile("12345", 7))
        Assert.Equal("12345-12345.tif", NameImageFile("12345", 12345))

        Dim folder As String = NewFolder()
        Dim source As String = Path.Combine(folder, "old.tif")
        Dim target As String = Path.Combine(folder, "new.tif")
        File.WriteAllText(source, "first")
        StoreHistoricalIndexImage(source, target, CopyOrMoveImage.Move)
        Assert.Equal("first", File.ReadAllText(target))
        ' Move is still expected to leave the source file in place.
        Assert.True(File.Exists(source))

        ' The refused copy is logged to the destination's ConversionLog.
        Using d As Destination = New Destination().Selected()
            File.WriteAllText(source, "second")
            StoreHistoricalIndexImage(source, target, CopyOrMoveImage.CopyOverwrite)
            Assert.Equal("first", File.ReadAllText(target))
        End Using
    End Sub
End Class
