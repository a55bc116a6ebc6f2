''' <summary>
''' Collects one page image's document ID, page number, file name, relative path and ID, and
''' Validate copies them into a ConversionStorage Image. Document ID and page number must be above
''' zero, and the two strings are limited to 30 characters, each setter throwing when its rule
''' fails.
''' </summary>
Public Class ImagesValidator
    ''' <summary>
    ''' These fields have no initializers, so an image whose setters are skipped goes out with 0 for
    ''' the numbers and Nothing for the strings.
    ''' </summary>
    Private iDocID As Integer
    Private sFileName As String
    Private iID As Integer
    Private iPageNumber As Integer
    Private sRelativePath As String


    Public Sub setDocID(ByVal DocID As Integer)
        If DocID > 0 Then
            iDocID = DocID
        Else
            Throw New System.ArgumentOutOfRangeException("Images", "DocID must be greater than zero")
        End If
    End Sub

    Public Sub setFileName(ByVal FileName As String)
        If FileName.Length > 30 Then
            Throw New System.ArgumentOutOfRangeException("FileName", "FileName must be 30 characters or fewer")
        End If
        sFileName = FileName
    End Sub

    ''' <summary>
    ''' ID is stored without a check, so 0 is allowed here even though DocID and PageNumber reject
    ''' it.
    ''' </summary>
    Public Sub setID(ByVal ID As Integer)
        iID = ID
    End Sub

    Public Sub setPageNumber(ByVal PageNumber As Integer)
        If PageNumber > 0 Then
            iPageNumber = PageNumber
        Else
            Throw New System.ArgumentOutOfRangeException("PageNumber", "PageNumber must be greater than zero")
        End If
    End Sub

    Public Sub setRelativePath(ByVal RelativePath As String)
        If RelativePath.Length > 30 Then
            Throw New System.ArgumentOutOfRangeException("RelativePath", "RelativePath must be 30 characters or fewer")
        End If
        sRelativePath = RelativePath
    End Sub

    Public Function Validate() As ConversionStorage.Domain.Image
        Return New ConversionStorage.Domain.Image With {.ID = iID, .DocID = iDocID, .FileName = sFileName, .PageNumber = iPageNumber, .RelativePath = sRelativePath}

    End Function

End Class
