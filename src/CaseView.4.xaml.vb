Partial Public Class CaseView
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set to True before LoadComponent is called, so any further call to InitializeComponent
    ''' returns at once and the layout is loaded at most once per instance. If LoadComponent throws,
    ''' the flag stays True, so calling InitializeComponent again will not try the load a second
    ''' time.
    ''' </summary>
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/lorlavo;component/views/caseview/caseview.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

End Class
