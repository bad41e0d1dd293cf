Partial Public Class NS_DischargeRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    '''<summary>
    '''Control ScriptManager1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''Control UpdateProgess1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UpdateProgess1 As Global.System.Web.UI.UpdateProgress

    '''<summary>
    '''Control txt_fileupload.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_fileupload As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''Control btn_upload.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_upload As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control btn_apprupload.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_apprupload As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Control qryAskTo.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents qryAskTo As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''Control txtQuery.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtQuery As Global.System.Web.UI.HtmlControls.HtmlTextArea

    '''<summary>
    '''Control txt_DischargeDate.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_DischargeDate As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''Control divDetails.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Control btnreload_cl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnreload_cl As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Control btngrdreload_cl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btngrdreload_cl As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Control btngrdreload_rmcl.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btngrdreload_rmcl As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Control btnreload_opstatus.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnreload_opstatus As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''Control btnreload.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnreload As Global.System.Web.UI.HtmlControls.HtmlInputButton

    ''' <summary>
    ''' Public rather than Protected, so any code holding this page instance can read or replace the
    ''' list, not just the page and its markup. It holds Nothing until something assigns it, so code
    ''' that splits or searches it must handle that case first.
    ''' </summary>
    Public sAllowedTypes As String
    ''' <summary>
    ''' Dim at class level makes this Private to the page class. The table is created new with every
    ''' page instance, and ASP.NET builds a new instance on each request and postback, so rows added
    ''' here do not carry over to the next postback unless they are stored somewhere else. It starts
    ''' with no columns, so any code that adds rows must define the columns first.
    ''' </summary>
    Dim _Dt1 As New DataTable

    ''' <summary>
    ''' ASP.NET creates the page through a public parameterless constructor, so this signature must
    ''' stay public and take no arguments. The body is empty, but Visual Basic still runs the field
    ''' initializers when it executes, after the base Page constructor. That is when _Dt1 gets its
    ''' new table, before any page event handler can touch it.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
