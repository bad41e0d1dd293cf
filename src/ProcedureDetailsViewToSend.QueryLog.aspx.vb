' Builds the HTML query log for one procedure request and places it in divDetails. QueryLog reads
' a base web path from InsuranceBLL.Getweblink and joins it with a configured folder, the Pt_No
' query-string value and a fixed subfolder to form the base of attachment links. It then walks the
' rows from GetQueryData for the Slno query-string value in order, emitting date headers plus an
' ask or reply cell per row, with internal and external rows styled differently. The last row also
' fills the txtQuery and qryAskTo fields. Every database value that reaches the markup passes
' through HtmlText.
Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports System.Reflection

Partial Class NS_DischargeRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Renders the whole log in one pass and also sets hidFolderName, txtQuery and qryAskTo as side
    ''' effects. The Type argument is not read by this code.
    ''' </summary>
    Public Sub QueryLog(Optional [Type] As String = "")
        Dim ObjGen As New GenFunction
        Dim objInsurance As New Cylaza.Mediware.CAS.Domain.InsuranceBLL
        Dim weblink As String

        Dim webpath, FolderName As String
        ' Only the first column of the first row is used as the web root. This lookup and the
        ' checks up to the Try run outside the logging Catch, so their failures propagate to the
        ' caller.
        Dim DT As DataTable = objInsurance.Getweblink()
        Dim strQryList As String
        ' A null image path stops rendering with an exception rather than producing links with a
        ' missing root.
        If IsDBNull(DT.Rows(0).Item(0)) Then
            Throw New Exception("Field HOC_WEB_IMAGEPATH in hospital table is empty")
        End If
        webpath = DT.Rows(0).Item(0).ToString()
        ' The hidden field both names the final path segment of the attachment links and carries
        ' that name to the page.
        hidFolderName.Value = "ProcedureRequest"
        ' Three cases: a missing setting falls back to PatientDocs/, an empty setting adds no
        ' folder segment, and any other value gets a trailing slash.
        FolderName = ConfigurationManager.AppSettings("PatientFileFolder")
        If IsNothing(FolderName) Then
            FolderName = "PatientDocs/"
        ElseIf String.IsNullOrEmpty(FolderName) Then
            FolderName = ""
        Else
            FolderName = FolderName + "/"
        End If
        ' With webpath W, setting Docs and Pt_No 123 this gives W/Docs/123/ProcedureRequest. With
        ' no setting it gives W/PatientDocs/123/ProcedureRequest, and with an empty setting
        ' W/123/ProcedureRequest.
        weblink = webpath + "/" + FolderName + Request.QueryString("Pt_No").ToString() + "/" + hidFolderName.Value.Trim()
        Try

            Dim dt1 As DataTable = objInsurance.GetQueryData(Request.QueryString("Slno").ToString(), "R", "")
            ' ExtCount flips from 0 to 1 at the first external row so the external header with the
            ' print icon is written once.
            Dim ExtCount As Integer = 0
            Dim strFile As String = ""
            ' A Nothing table and an empty table both fall through to the No Data Found markup.
            If (Not IsNothing(dt1)) AndAlso dt1.Rows.Count > 0 Then
                strQryList = "<table id='tblIssItem' class='mdl_rigt_cntnt_table CommonTable' style='width:100%;height:auto;colour:black; border:none;padding:7px;'>"
                Dim lastDate As Object
                ' lastDate starts as the first row's date and is shared by the internal and
                ' external branches. A new date header is written only when a row's QDATE differs
                ' from the previous header date. For dates A, A, B the headers appear before rows
                ' one and three.
                lastDate = IIf(IsDBNull(dt1.Rows(0).Item("QDATE")), "", dt1.Rows(0).Item("QDATE"))
                For n = 0 To dt1.Rows.Count - 1
                    If (dt1.Rows(n).Item("IQC_QUERYTYPE") = "I") Then
                        ' The internal header, with its hidden print icon, is written only when
                        ' the very first row is internal. These header cells are styled
                        ' display:none, so internal date groups do not show.
                        If (n = 0) Then
                            strQryList = strQryList + "<tr><td  style=' display:none;'  ><strong>Internal Query-"
                            strQryList = strQryList & IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))
                            strQryList = strQryList + "</strong><img src='../Img/print.png' alt='Print' title='Print Query Log' style='border: none;float:right;display:none;' id='btnPrint'></td></tr>"
                        ElseIf (lastDate <> IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))) Then
                            strQryList = strQryList + "<tr><td  style=' display:none;' ><strong>"
                            strQryList = strQryList & IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))
                            strQryList = strQryList + "</strong></td></tr>"
                            lastDate = IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))
                        End If
                        ' TYPE picks the layout. ASK rows are left aligned with an insurance
                        ' badge, REP rows are right aligned with a badge for who replied. Rows
                        ' with any other TYPE add no cell but still count for dates and the
                        ' last-row fields.
                        If (dt1.Rows(n).Item("TYPE") = "ASK") Then
                            strQryList = strQryList + "<tr>"
                            strQryList = strQryList + "<td align='left' style='padding:3px;align=left;white-space:pre-line;width: 100px; max-width: 100px;word-break: break-word; overflow: hidden; text-overflow: ellipsis;' >"
                            strQryList = strQryList + "<div class='UserType' title='Insurance' style='background:yellow;color:black; !important'>I</div>"
                            If (Not dt1.Rows(n).Item("IQC_QUERYTYPE") = "I") Then
                                strQryList = strQryList + "<img class='UserType' title='External Query' style='width: 15px;' src='../img/Priority03.png' tooltip='External Query'>"
                            End If
                            ' Internal rows show the full date and time next to the asker, because
                            ' their date headers are hidden.
                            strQryList = strQryList & "<div><i><strong>&nbsp;&nbsp;" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("USC_NAME")), "", dt1.Rows(n).Item("USC_NAME"))) & "&nbsp;Asked >" & "</strong></i> "
                            strQryList = strQryList & "<i><strong>" & (IIf(IsDBNull(dt1.Rows(n).Item("QDATETIME")), "", Format(dt1.Rows(n).Item("QDATETIME"), "dd/MM/yyyy hh:mm:ss tt"))) & "</strong></i></div>"
                            ' The query text appears twice: in the title tooltip, prefixed with
                            ' the user name, and as the visible cell text. Both are encoded
                            ' because the tooltip sits inside a single-quoted attribute.
                            strQryList = strQryList & "<div class='Query' title='" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("USC_NAME")), "", dt1.Rows(n).Item("USC_NAME"))) & "&nbsp;Asked :&nbsp;" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY"))) & "' >"
                            strQryList = strQryList & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY")))
                            ' FILEPATH holds comma-separated file names relative to weblink. For
                            ' a.pdf,b.jpg this emits two links, weblink/a.pdf and weblink/b.jpg.
                            ' Split always returns at least one element, so a non-null value
                            ' always yields at least one link.
                            If Not IsDBNull(dt1.Rows(n).Item("FILEPATH")) Then
                                strFile = dt1.Rows(n).Item("FILEPATH")
                                Dim fp() As String = strFile.Split(",")
                                Dim cnt = fp.Length
                                If cnt > 0 Then
                                    For K As Integer = 0 To cnt - 1
                                        strQryList = strQryList + "<a target='_blank' href='" + HtmlText(weblink + "/" + fp(K)) + "'><img title='FileAttached' src='../img/Attach.png' style='width:16px;' >"
                                    Next
                                End If
                            End If

                            strQryList = strQryList + "</div>"
                            strQryList = strQryList + "</td>"
                            strQryList = strQryList + "</tr>"
                        ElseIf (dt1.Rows(n).Item("TYPE") = "REP") Then
                            strQryList = strQryList + "<tr>"
                            strQryList = strQryList + "<td align='right' style='padding:3px;align=left;white-space:pre-line;width: 100px; max-width: 100px;word-break: break-word; overflow: hidden; text-overflow: ellipsis;' >"
                            strQryList = strQryList & "<div><i><strong> < " & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("USC_NAME")), "", dt1.Rows(n).Item("USC_NAME"))) & "&nbsp;Replied " & "</strong></i>"
                            ' ToString turns a null IQC_QUERYASKTO into an empty string, so null
                            ' and unknown values both get the yellow insurance badge. D gives the
                            ' red doctor badge and N the green nurse badge.
                            If (dt1.Rows(n).Item("IQC_QUERYASKTO").ToString = "D") Then
                                strQryList = strQryList + "<div class='RUserType' title='Doctor' style='background:red  !important'>D</div>"
                            ElseIf (dt1.Rows(n).Item("IQC_QUERYASKTO").ToString = "N") Then
                                strQryList = strQryList + "<div class='RUserType' title='Nurse' style='background:green !important'>N</div>"
                            Else
                                strQryList = strQryList + "<div class='RUserType' title='Insurance' style='background:yellow;color:black; !important'>I</div>"
                            End If
                            If (Not dt1.Rows(n).Item("IQC_QUERYTYPE") = "I") Then
                                strQryList = strQryList + "<img class='RUserType' title='External Query' style='width: 15px;' src='../img/Priority03.png' tooltip='External Query'>"
                            End If
                            strQryList = strQryList & "<i><strong>" & (IIf(IsDBNull(dt1.Rows(n).Item("QDATETIME")), "", Format(dt1.Rows(n).Item("QDATETIME"), "dd/MM/yyyy hh:mm:ss tt"))) & "</strong></i></div>"
                            strQryList = strQryList & "<div class='RQuery' title='" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("USC_NAME")), "", dt1.Rows(n).Item("USC_NAME"))) & "&nbsp;Replied :&nbsp;" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY"))) & "' >"
                            strQryList = strQryList & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY")))
                            If Not IsDBNull(dt1.Rows(n).Item("FILEPATH")) Then
                                strFile = dt1.Rows(n).Item("FILEPATH")
                                Dim fp() As String = strFile.Split(",")
                                Dim cnt = fp.Length
                                If cnt > 0 Then
                                    For K As Integer = 0 To cnt - 1
                                        strQryList = strQryList + "<a target='_blank' href='" + HtmlText(weblink + "/" + fp(K)) + "'><img title='FileAttached' src='../img/Attach.png' style='width:16px;' >"
                                    Next
                                End If
                            End If
                            strQryList = strQryList + "</div>"
                            strQryList = strQryList + "</td>"
                            strQryList = strQryList + "</tr>"
                        End If
                        ' Only the final row, whichever layout it used, sets txtQuery, so the
                        ' field ends up holding the latest query text. qryAskTo keeps its previous
                        ' value when that row's IQC_QUERYASKTO is null.
                        If n = dt1.Rows.Count - 1 Then
                            txtQuery.Value = IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY"))
                            If Not IsDBNull(dt1.Rows(n).Item("IQC_QUERYASKTO")) Then
                                qryAskTo.Value = IIf(IsDBNull(dt1.Rows(n).Item("IQC_QUERYASKTO")), "", dt1.Rows(n).Item("IQC_QUERYASKTO"))
                            End If
                        End If
                    Else

                        ' The external header shows its date and a visible print icon. It also
                        ' resets lastDate, so the date check below starts from the first external
                        ' row.
                        If (ExtCount = 0) Then
                            strQryList = strQryList + "<tr><td  class='HeadDt' colspan='1' align='center'><strong>External Query-"
                            strQryList = strQryList & IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))
                            strQryList = strQryList + "</strong><img src='../Img/print.png' alt='Print' title='Print Query Log' style='border: none;float:right;' id='btnPrint'></td></tr>"
                            lastDate = IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))
                            ExtCount = 1
                        ElseIf (lastDate <> IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))) Then
                            strQryList = strQryList + "<tr><td  class='HeadDt' colspan='1' align='center'><strong>"
                            strQryList = strQryList & IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))
                            strQryList = strQryList + "</strong></td></tr>"
                            lastDate = IIf(IsDBNull(dt1.Rows(n).Item("QDATE")), "", dt1.Rows(n).Item("QDATE"))
                        End If


                        If (dt1.Rows(n).Item("TYPE") = "ASK") Then
                            strQryList = strQryList + "<tr>"
                            strQryList = strQryList + "<td align='left' style='padding:3px;align=left;white-space:pre-line;width: 100px; max-width: 100px;word-break: break-word; overflow: hidden; text-overflow: ellipsis;' >"
                            strQryList = strQryList + "<div class='UserType' title='Insurance' style='background:yellow;color:black; !important'>I</div>"
                            ' Every row reaching this branch has a query type other than I, so
                            ' this condition holds and the external-query icon is added to each
                            ' external row.
                            If (Not dt1.Rows(n).Item("IQC_QUERYTYPE") = "I") Then
                                strQryList = strQryList + "<img class='UserType' title='External Query' style='width: 15px;' src='../img/Priority03.png' tooltip='External Query'>"
                            End If
                            strQryList = strQryList & "<i><strong>&nbsp;&nbsp;" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("USC_NAME")), "", dt1.Rows(n).Item("USC_NAME"))) & "&nbsp;Asked ></strong></i><br>"
                            ' External rows show only the time in 12-hour form with an AM/PM
                            ' designator, because the date is already in the visible group header
                            ' above.
                            strQryList = strQryList & "<div><i><strong>" & (IIf(IsDBNull(dt1.Rows(n).Item("QDATETIME")), "", Format(dt1.Rows(n).Item("QDATETIME"), "hh:mm:ss tt"))) & "</strong></i></div>"
                            strQryList = strQryList & "<div class='Query' title='" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("USC_NAME")), "", dt1.Rows(n).Item("USC_NAME"))) & "&nbsp;Asked :&nbsp;" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY"))) & "' >"
                            strQryList = strQryList & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY")))
                            If Not IsDBNull(dt1.Rows(n).Item("FILEPATH")) Then
                                strFile = dt1.Rows(n).Item("FILEPATH")
                                Dim fp() As String = strFile.Split(",")
                                Dim cnt = fp.Length
                                If cnt > 0 Then
                                    For K As Integer = 0 To cnt - 1
                                        strQryList = strQryList + "<a target='_blank' href='" + HtmlText(weblink + "/" + fp(K)) + "'><img title='FileAttached' src='../img/Attach.png' style='width:16px;' >"
                                    Next
                                End If
                            End If
                            strQryList = strQryList + "</div>"
                            strQryList = strQryList + "</td>"
                            strQryList = strQryList + "</tr>"
                        ElseIf (dt1.Rows(n).Item("TYPE") = "REP") Then
                            strQryList = strQryList + "<tr>"
                            strQryList = strQryList + "<td align='right' style='padding:3px;align=left;white-space:pre-line;width: 100px; max-width: 100px;word-break: break-word; overflow: hidden; text-overflow: ellipsis;' >"
                            strQryList = strQryList & "<i><strong> < " & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("USC_NAME")), "", dt1.Rows(n).Item("USC_NAME"))) & "&nbsp;Replied " & "</strong></i>"


                            ' The same D, N and fallback badge mapping is used as for internal
                            ' replies.
                            If (dt1.Rows(n).Item("IQC_QUERYASKTO").ToString = "D") Then
                                strQryList = strQryList + "<div class='RUserType' title='Doctor' style='background:red  !important'>D</div>"
                            ElseIf (dt1.Rows(n).Item("IQC_QUERYASKTO").ToString = "N") Then
                                strQryList = strQryList + "<div class='RUserType' title='Nurse' style='background:green !important'>N</div>"
                            Else
                                strQryList = strQryList + "<div class='RUserType' title='Insurance' style='background:yellow;color:black; !important'>I</div>"
                            End If
                            If (Not dt1.Rows(n).Item("IQC_QUERYTYPE") = "I") Then
                                strQryList = strQryList + "<img class='RUserType' title='External Query' style='width: 15px;' src='../img/Priority03.png' tooltip='External Query'>"
                            End If
                            ' The break puts the reply time on its own line under the replier's
                            ' name and badges.
                            strQryList = strQryList & "<br><div><i><strong>" & (IIf(IsDBNull(dt1.Rows(n).Item("QDATETIME")), "", Format(dt1.Rows(n).Item("QDATETIME"), "hh:mm:ss tt"))) & "</strong></i></div>"
                            strQryList = strQryList & "<div class='RQuery' title='" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("USC_NAME")), "", dt1.Rows(n).Item("USC_NAME"))) & "&nbsp;Replied :&nbsp;" & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY"))) & "' >"
                            strQryList = strQryList & HtmlText(IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY")))
                            If Not IsDBNull(dt1.Rows(n).Item("FILEPATH")) Then
                                strFile = dt1.Rows(n).Item("FILEPATH")
                                Dim fp() As String = strFile.Split(",")
                                Dim cnt = fp.Length
                                If cnt > 0 Then
                                    For K As Integer = 0 To cnt - 1
                                        strQryList = strQryList + "<a target='_blank' href='" + HtmlText(weblink + "/" + fp(K)) + "'><img title='FileAttached' src='../img/Attach.png' style='width:16px;' >"
                                    Next
                                End If
                            End If
                            strQryList = strQryList + "</div>"
                            strQryList = strQryList + "</td>"
                            strQryList = strQryList + "</tr>"
                        End If
                        ' This repeats the last-row handling of the internal branch, so the hidden
                        ' fields reflect the final row whether it is internal or external.
                        If n = dt1.Rows.Count - 1 Then
                            txtQuery.Value = IIf(IsDBNull(dt1.Rows(n).Item("QUERY")), "", dt1.Rows(n).Item("QUERY"))
                            If Not IsDBNull(dt1.Rows(n).Item("IQC_QUERYASKTO")) Then
                                qryAskTo.Value = IIf(IsDBNull(dt1.Rows(n).Item("IQC_QUERYASKTO")), "", dt1.Rows(n).Item("IQC_QUERYASKTO"))
                            End If
                        End If
                    End If
                Next
                strQryList = strQryList + "</table>"
            Else
                ' The empty-result table has the same id and classes as the populated table, so
                ' page styling still applies to it.
                strQryList = "<table id='tblIssItem' class='mdl_rigt_cntnt_table CommonTable'  ><tr><td>No Data Found.</td></tr></table>"
            End If
            ' The legend explaining the Ext. Query icon and the I, D and N badges is appended in
            ' both the populated and the empty case. It is pinned to a fixed position near the
            ' bottom of the view.
            strQryList = strQryList + "<div style='position:fixed;bottom:120px;font-size: 11px; '> <table class='mdl_rigt_cntnt_table' style='width:100%;height:auto;colour:black; border:none;padding:0px;'><tr><td  align='left'><img class='UserType' title='External Query' style='width: 15px;' src='../img/Priority03.png' tooltip='External Query'><span class='UserTypeText' >Ext. Query</span><span class='UserType' title='Insurance' style='background:yellow;color:black; !important'>I</span><span class='UserTypeText' >Insurance</span><span class='UserType' title='Doctor' style='background:red !important'>D</span><span class='UserTypeText' >Doctor</span><span class='UserType' title='Nurse' style='background:green !important'>N</span><span class='UserTypeText' >Nurse</span></td></tr></table> </div>"
            ' The markup is assigned only after the whole string is built. If an exception occurs
            ' earlier, divDetails keeps whatever content it had before.
            divDetails.InnerHtml = strQryList


        Catch ex As Exception
            ' Errors inside the Try are logged with the method name, the message and the raw
            ' request URL, and are not rethrown, so the page still renders.
            ObjGen.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Convert.ToString turns DBNull and Nothing into an empty string before encoding, so null
    ''' columns render as blank text. HtmlEncode escapes markup characters so stored names, queries
    ''' and file paths display as text instead of being parsed as HTML.
    ''' </summary>
    Private Shared Function HtmlText(value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function
End Class
