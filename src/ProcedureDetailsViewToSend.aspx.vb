' Code-behind for a form page that checks the session and calls ShowMessage with empty text on
' every request. Only on the first request it fills the decimal-format hidden field, loads page
' content, writes a query log and builds the allowed-upload-type labels from the DocumentFileTypes
' app setting. That setting is kept in ViewState so that postbacks can restore the allowed types
' without reading the configuration again. Every request ends by setting up the pager and focusing
' the status control.
#Region "Imports"
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI
Imports System.IO
Imports System.Configuration
#End Region

Partial Class NS_DischargeRequest : Inherits System.Web.UI.Page

#Region "Controls"

    Protected WithEvents lbltypeNames As System.Web.UI.WebControls.Label

    Protected WithEvents lblFileNames2 As System.Web.UI.WebControls.Label

    Protected WithEvents btngrdreload As System.Web.UI.HtmlControls.HtmlInputButton

    'Discharge reason
    Protected WithEvents btngrdreload_rmapp As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents divlbl_Discharge As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents op_DischargeReason As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents lbl_DischargeReason As System.Web.UI.HtmlControls.HtmlGenericControl

    'Attachment notes
    Protected WithEvents hidSelectedDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents proc_fileupload As System.Web.UI.WebControls.FileUpload
    Protected WithEvents hidfile As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents spfile As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblAllowedTypes As System.Web.UI.WebControls.Label
    Protected WithEvents lblMaxFileSize As System.Web.UI.WebControls.Label
    Protected WithEvents hdnMaxFileSize As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_index As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents divAttach As System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents btSave As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents btnCeed As System.Web.UI.WebControls.Button

    'Sub pre auth
    Protected WithEvents hdnQueryAttachFile As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnClaimFile As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidphyslno As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnlblC As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblFile As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblClaim As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidattachfname_app As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidattachfname_claim As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnFIleTypes As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdndecimal As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hdn_opstatus As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_rowslno As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_approwslno As System.Web.UI.HtmlControls.HtmlInputHidden


    Protected WithEvents UpdatePanel1 As System.Web.UI.UpdatePanel

    Protected WithEvents DischargeRequest As System.Web.UI.HtmlControls.HtmlForm
#End Region

#Region "PageLoad"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objGen As New GenFunction()
        Dim objIns As New Cylaza.Mediware.CAS.Domain.InsuranceBLL
        ' The session check comes before anything else, so no page content is built when it fails.
        objGen.CheckSession()
        ShowMessage("", True)
        ' Everything in this block runs only on the first request; postbacks rely on ViewState and
        ' the values the controls keep.
        If Not (IsPostBack) Then
            hdndecimal.Value = objIns.FormatDecimal()
            LoadPageContent()
            QueryLog("")

            'File Upload - Insurance setup Document type
            Me.ViewState("sFileTypes") = ConfigurationManager.AppSettings("DocumentFileTypes")
            ' The DocumentFileTypes setting must exist, or this ToString call fails on Nothing.
            Dim ofiles As String = Me.ViewState("sFileTypes").ToString()
            Dim myarr() As String = ofiles.Split(","c)
            ' The list gets a space after each comma for display, for example "pdf,jpg" becomes
            ' "pdf, jpg".
            Dim ftypes As String = String.Join(", ", myarr)
            lbltypeNames.Text = ftypes
            lblFileNames2.Text = ftypes

            'File Upload
            lblAllowedTypes.Text = "Upload " & lbltypeNames.Text & " Files"
            ' The hidden field carries the same prompt text as the visible label so the client
            ' side can use it.
            hdnFIleTypes.Value = "Upload " & lbltypeNames.Text & " Files"

            btnCancel.Visible = False

        End If
        ' This runs on every request and depends on the first-load block having stored sFileTypes
        ' in ViewState.
        sAllowedTypes = Me.ViewState("sFileTypes")
        SetPager()
        op_Status.Focus()
    End Sub

#End Region

End Class
