<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the main window that GlobalMethods reads, and a way through the modal
''' message box that ends each report.
''' </summary>
Friend Module TestSupport

    Friend ReadOnly Property MainForm As frmMain
        Get
            Return Global.ZalsaLia.My.Forms.frmMain
        End Get
    End Property

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zalsalia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Runs action and closes every modal box it opens; gives the number of boxes closed.
    ''' </summary>
    Friend Function CloseModalBoxes(action As Action) As Integer
        Dim closed As Integer = 0
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                       f.Close()
                                       closed += 1
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        Return closed
    End Function
End Module
