' Settings dialog that shows one page per tree node and caches each page by its Type, so a page is
' created once and reused. Selecting a node fetches that page, calls UpdateData(True) on it and
' hands it to the panel. OK calls UpdateData(False) on every cached page, Reset resets them and
' Cancel just closes. All pages share the terminal control given to the constructor.
Imports vsTelnetClient.TelnetSamples.Pages

Public Class Config
    ''' <summary>
    ''' Only pages the user has opened are in here, so OK and Reset act on visited pages alone.
    ''' </summary>
    Private ReadOnly _controlsPages As New Dictionary(Of Type, BasePage)()

    Public Sub New(ByVal ctrl As ComponentPro.Net.Terminal.TelnetTerminalControl)
        InitializeComponent()

        options.ExpandAll()

        Dim nodeSettings As TreeNode = options.Nodes(0)
        ' Node tags carry the page Type that DisplayCurrentPage resolves; untagged nodes fall back
        ' to TerminalPage.
        nodeSettings.Nodes.Item(0).Tag = GetType(TerminalPage)
        nodeSettings.Nodes.Item(1).Tag = GetType(AppearancePage)

        AddHandler options.AfterSelect, AddressOf options_AfterSelect

        options.PerformLayout()

        'init control pages
        AppearancePage._ctrl = ctrl
        ' Set before DisplayCurrentPage below, because the first page is created and filled there.
        TerminalPage._ctrl = ctrl

        DisplayCurrentPage()
    End Sub

    Private Function GetControlsPage(ByVal type As Type) As BasePage
        If type Is Nothing Then
            Throw New ArgumentNullException("type")
        End If

        If Not type.IsSubclassOf(GetType(UserControl)) Then
            Return Nothing
        End If

        Dim page As BasePage = Nothing
        If _controlsPages.TryGetValue(type, page) Then
            Return page
        Else
            ' Built with its parameterless constructor on first request, then cached for reuse.
            page = DirectCast(System.Activator.CreateInstance(type), BasePage)
            _controlsPages.Add(type, page)
            Return page
        End If
    End Function

    Private Sub options_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs)
        DisplayCurrentPage()
    End Sub

    Private Sub DisplayCurrentPage()
        Dim page As BasePage = Nothing
        If options.SelectedNode IsNot Nothing Then
            Dim type As Type = TryCast(options.SelectedNode.Tag, Type)
            If type Is Nothing Then
                type = GetType(TerminalPage)
            End If

            page = GetControlsPage(type)
            page.UpdateData(True)
        End If

        ' With no node selected, page stays Nothing and the panel is given Nothing.
        panel.ControlsPage = page
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK

        For Each page As BasePage In _controlsPages.Values
            page.UpdateData(False)
        Next page

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        For Each page As BasePage In _controlsPages.Values
            page.Reset()
        Next page
    End Sub

    Private Sub Config_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.ProductName
    End Sub
End Class
