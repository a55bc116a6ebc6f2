''' <summary>
''' Gathers the listing ID, relative path, file name and page number of one historical index image,
''' rejecting out-of-range values as each setter is called. Validate copies whatever is held into a
''' ConversionStorage HistoricalIndexImage without checking anything, so unset fields go out as 0 or
''' empty strings.
''' </summary>
Public Class HistoricalIndexImageValidator

    Private iHistoricalIndexListingID As Integer = 0

    Private sRelativePath As String = String.Empty
    Private sFileName As String = String.Empty
    Private iPageNumber As Integer = 0


    Public Sub setIndexListingID(ByVal listingID As Integer)

        ' Zero passes despite the message; only negative IDs throw.
        If listingID < 0 Then
            Throw New System.ArgumentOutOfRangeException("HistoricalIndexListingID", "Historical Index Listing ID must be greater than zero")
        End If

        iHistoricalIndexListingID = listingID

    End Sub

    Public Sub setRelativePath(ByVal path As String)
        ' Path and file name share a 30-character limit, and longer values throw rather than being
        ' truncated.
        If path.Length > 30 Then
            Throw New ArgumentOutOfRangeException("Relative Path", "Historical Index Image relative path must be 30 characters or fewer")
        End If
        sRelativePath = path
    End Sub

    Public Sub setFileName(ByVal fileName As String)
        If fileName.Length > 30 Then
            Throw New ArgumentOutOfRangeException("File Name", "Historical Index Image file name must be 30 characters or fewer")
        End If
        sFileName = fileName
    End Sub

    Public Sub setPageNumber(ByVal page As Integer)
        ' As with the listing ID, 0 is accepted and only negative page numbers throw.
        If page < 0 Then
            Throw New ArgumentOutOfRangeException("PageNumber", "Historical Index Image page number must be greater than zero")
        End If
        iPageNumber = page
    End Sub

    Public Function Validate() As ConversionStorage.Domain.HistoricalIndexImage
        Return New ConversionStorage.Domain.HistoricalIndexImage With {.HistoricalIndexListingID = iHistoricalIndexListingID, .RelativePath = sRelativePath, .FileName = sFileName, .PageNumber = iPageNumber}
    End Function

End Class
