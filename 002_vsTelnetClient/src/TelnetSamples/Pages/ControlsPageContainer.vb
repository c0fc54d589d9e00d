' Holds the current settings page. Assigning a new page clears the panel, docks the page to fill
' it and adds it. Assigning Nothing leaves the panel empty.
Namespace TelnetSamples.Pages
    ''' <summary>
    ''' A panel that shows one settings page at a time.
    ''' </summary>
    Friend Class ControlsPageContainer
        Inherits Panel

        Private _controlsPage As BasePage

        Public Property ControlsPage() As BasePage
            Get
                Return _controlsPage
            End Get
            Set(ByVal value As BasePage)
                ' Reassigning the current page returns early, so the page is not removed and
                ' re-added.
                If value Is _controlsPage Then
                    Return
                End If
                Controls.Clear()
                _controlsPage = value
                If value IsNot Nothing Then
                    value.Dock = DockStyle.Fill
                    Controls.Add(value)
                End If
            End Set
        End Property
    End Class
End Namespace
