Namespace TelnetSamples.Pages
    ''' <summary>
    ''' A page of the Settings dialog that shows and applies some of the terminal's settings.
    ''' </summary>
    Friend MustInherit Class BasePage
        Inherits UserControl

        ''' <summary>
        ''' Shows the terminal's settings when updateUi is True; otherwise applies the page's values to it.
        ''' </summary>
        Public MustOverride Sub UpdateData(ByVal updateUi As Boolean)

        ''' <summary>
        ''' Puts the page's default values into its fields.
        ''' </summary>
        Public MustOverride Sub Reset()
    End Class
End Namespace
