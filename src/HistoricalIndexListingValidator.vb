''' <summary>
''' Holds a historical index listing's name, parent ID and restricted flag, and Validate copies them
''' into a ConversionStorage HistoricalIndexListing.
''' </summary>
Public Class HistoricalIndexListingValidator

    Private sName As String = String.Empty
    Private iParentId As Integer = 0
    Private bRestricted As Boolean


    Public Sub setName(ByVal Name As String)
        ' Only the name is checked, throwing above 100 characters; the parent ID is taken as given
        ' and stays 0 if setParentID is never called.
        If Name.Length > 100 Then
            Throw New System.ArgumentOutOfRangeException("Listing", "Historical Index Listing Name must be 100 characters or fewer")
        End If
        sName = Name
    End Sub

    Public Sub setParentID(ByVal parentID As Integer)
        iParentId = parentID
    End Sub

    Public Sub setRestricted(ByVal restricted As Boolean)
        bRestricted = restricted
    End Sub

    Public Function Validate() As ConversionStorage.Domain.HistoricalIndexListing
        Return New ConversionStorage.Domain.HistoricalIndexListing With {.Name = sName, .ParentID = iParentId, .Restricted = bRestricted}
    End Function

End Class
