Partial Class NS_DischargeRequest
    ''' <summary>
    ''' Under Mono, Style.Remove changes the style collection but not the rendered style attribute:
    ''' writing the collection back before rendering shows btnCeed where the code removes its display.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        btnCeed.Style.Value = btnCeed.Style.Value
    End Sub
End Class
