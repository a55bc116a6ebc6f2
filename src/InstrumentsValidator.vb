''' <summary>
''' Collects an instrument's name and code, shortening each to its limit and logging every cut to
''' the caller's ConversionLog list under the Instruments section. Validate then builds a
''' ConversionStorage Instrument from those two values only, and the other fields keep the defaults
''' set here.
''' </summary>
Public Class InstrumentsValidator
    Private iBookTypeID As Integer = 0
    Private iFeeStructureID As Integer = 0
    Private sName As String = String.Empty
    Private sCode As String = String.Empty
    Private bIsDocumentType As Boolean = True
    Private sParty1 As String = String.Empty
    Private sParty2 As String = String.Empty
    Private bActive As Boolean = True
    Private bCanRelease As Boolean = False
    Private bRestricted As Boolean = False
    Private iFieldGroupID As Integer = 0
    Private bShowMainTab As Boolean = True
    Private bShowFeeTab As Boolean = True
    Private bShowRelatingTab As Boolean = True
    Private bShowLegalsTab As Boolean = True
    Private bShowExtendedTab As Boolean = True
    Private bShowAssessorTab As Boolean = True
    Private bShowCollateralTab As Boolean = True
    Private sDocLabel As String = String.Empty
    Private bLienSearch As Boolean = False
    Private iWorkflowSchemaID As Integer = 0
    Private sDocLabel2 As String = String.Empty
    Private bSalesReport As Boolean = False
    Private beRecord As Boolean = False
    Private bMortgageRegistration As Boolean = False
    Private bPT55 As Boolean = False
    Private iFileNumberGroupID As Integer = 0
    Private bHasLabelsDefined As Boolean = False
    Private ieRecordingSchemaID As Integer = 0
    Private bExportToiDoc As Boolean = False


    ''' <summary>
    ''' A name over 50 characters keeps its first 50 and adds a Truncation entry holding both
    ''' values; the entry carries an empty DocNumber and DocID 0, since no document is involved.
    ''' </summary>
    Public Sub setInstrumentName(ByVal Name As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Name.Length > 50 Then
            sName = Name.Substring(0, 50)
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = String.Empty, .DocID = 0, .OriginalValue = Name, .NewValue = sName, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Truncating instrument name", .ConversionSection = GlobalMethods.ConversionSections.Instruments.ToString, .Type = GlobalMethods.EventType.Truncation.ToString})
        Else
            sName = Name
        End If
    End Sub

    ''' <summary>
    ''' A code over 15 characters is cut to 15. n is appended to the log comment to show which
    ''' instrument was affected.
    ''' </summary>
    Public Sub setCode(ByVal Code As String, ByVal n As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Code.Length > 15 Then
            sCode = Code.Substring(0, 15)
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = String.Empty, .DocID = 0, .OriginalValue = Code, .NewValue = sCode, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Truncating instrument code for " & n, .ConversionSection = GlobalMethods.ConversionSections.Instruments.ToString, .Type = GlobalMethods.EventType.Truncation.ToString})
        Else
            sCode = Code
        End If
    End Sub

    ''' <summary>
    ''' Only name and code are copied, and each is an empty string if its setter was never called.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.Instrument
        Return New ConversionStorage.Domain.Instrument With {.Name = sName, .Code = sCode}
    End Function
End Class
