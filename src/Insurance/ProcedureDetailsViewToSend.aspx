<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="ProcedureDetailsViewToSend.aspx.vb" Inherits="NS_DischargeRequest" EnableEventValidation="false" %>
<%@ Import Namespace="System.Web.Script.Services" %>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <title></title>
      <style type="text/css">
        .grdItemStyle td
        {
            white-space:normal;
            text-wrap:normal;
            
         }
         .filedelete
         {
            cursor:pointer; 
         }
          .bif:after {
            animation: blinker 1s cubic-bezier(.5, 0, 1, 1) infinite alternate;
        }
        @keyframes blinker {
        from {
        opacity: 1;
    }

    to {
        opacity: 0.5;
    }
}
        </style>

</head>
<body>
    <script src="../Scripts/jquery.min.js" type="text/javascript"></script>
    <script src="../Scripts/DischargeRequest.js?v=1.0" type="text/javascript"></script>
    <script src="../Scripts/jquery-filestyle.min.js" type="text/javascript"></script>
    <script type="text/javascript">
function View_Claim()
    {
     var url="";

           url = '../Insurance/InsPrintPreview.aspx?Mode=Q&Type=R&Slno=' + '<%=HttpUtility.JavaScriptStringEncode(Request("SlNo"))%>' + "&Mode=Q&Type=R";
                url = '../Insurance/InsPrintPreview.aspx?Mode=Q&Type=R&Slno=' + '<%=HttpUtility.JavaScriptStringEncode(Request("SlNo"))%>'
         window.parent.OnShowReportClick(url, '', '', 'pdf', 'ClaimForm', $(document.getElementById('<%=gridclaimfile_list.ClientID%>')));
    }
    if('<%=HttpUtility.JavaScriptStringEncode(Request("Status"))%>' == "V")
    {
    $("#btngrdreload").click();
     $("#btngrdreload_cl").click();
        setTimeout(function() {
            View_Claim();
          }, 2000);
         updateselect(document.getElementById('op_Status'),'V');
         updateselect(document.getElementById('op_Status'),'V');
       
        document.getElementById('txt_fileupload').setAttribute("disabled","disabled");
        document.getElementById('btn_upload').setAttribute("disabled","disabled");
        document.getElementById('txt_apprfileupload').setAttribute("disabled","disabled");
        document.getElementById('btn_apprupload').setAttribute("disabled","disabled");
        document.getElementById('btngrdreload').setAttribute("disabled","disabled");
        document.getElementById('btngrdreload_cl').setAttribute("disabled","disabled");

        $("#btSave").attr('disabled',true);
         $("#btnCancel").attr('disabled',true);
         }
function readURL(input) {
                if (input.files && input.files[0]) {
                    var reader = new FileReader();
                    sfilename=input.files[0].name;
                    $("#hidfile").val(sfilename);
                    n = sfilename.lastIndexOf('.');
                    ext = sfilename.substring(n + 1);
                    var sAllowedTypes = '<%=sAllowedTypes%>';
                    sAllowedTypes=sAllowedTypes.toLowerCase();
                    var myArray=sAllowedTypes.split(",")
                    if(!myArray.includes(ext.toLowerCase()))
                    {
    
                    $("#proc_fileupload").val("");
                    $("#proc_attachment").click();
                    $("#spfile").html("File Format not Supported Only(" + sAllowedTypes +")");
                    }

                    reader.onload = function (e) {

                    }

                    reader.readAsDataURL(input.files[0]);
                }
            }
            
    </script>
    <form id="DischargeRequest" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server">
    </asp:ScriptManager>
          <asp:UpdateProgress ID="UpdateProgess1" runat="server">
            <ProgressTemplate>
                <div class="divLoadStatus">
                    Processing.. Please Wait...</div>
            </ProgressTemplate>
    </asp:UpdateProgress>
    <!--Header-->
        <div class="bedshift_popup_lft">
            <div class="bedshift_popup_txt2" id="divLbl_pId" runat="server">
            </div>

                    </td>
                    <td style="width:10%;">
                Patient Name
            </td>
                     <td style="width:20%;">  
                           <div class="bedshift_popup_txt2" style="text-transform:uppercase;" id="divLbl_PatientName" runat="server">
            </div></td>
                  <td style="width:10%;">
                Doctor Name
           </td>
                       <td style="width:22%;">   <div class="bedshift_popup_txt2" id="divLbl_DocName" runat="server">
            </div></td>



              </tr>
                <tr>
                 <td style="width:10%;">
                Priority /Type
           </td>
                    <td style="width:20%;">   <div class="bedshift_popup_txt2" id="divLbl_priority" runat="server">
            </div></td>
                    <td style="width:10%;">
                Insurance Company
           </td>
                    <td style="width:20%;">     <div class="bedshift_popup_txt2" id="divLbl_InsComp" runat="server">
            </div></td>
                     <td style="width:10%;">
                TPA Name
         </td>
                       <td style="width:20%;">     <div class="bedshift_popup_txt2" id="divLbl_TpaName" runat="server">
            </div></td>


              </tr>
                <tr>
                  <td style="width:10%;">
                Policy Name
     </td>
                     <td style="width:20%;">  
                            <div class="bedshift_popup_txt2" id="divLbl_PolicyName" runat="server">
            </div></td>
                   <td style="width:10%;">
                Policy Type
          </td>
                      <td style="width:20%;">  
                           <div class="bedshift_popup_txt2" id="divLbl_PolicyType" runat="server">
            </div></td>
                      <td style="width:10%;">
                Policy/Card No
            </td>
                       <td style="width:20%;">  
                               <div class="bedshift_popup_txt2" id="divLbl_PolicyNo" runat="server">
            </div></td>


              </tr>

              <tr>
                  <td style="width:10%;">
                Request From
         </td>
                     <td style="width:20%;">  
                            <div class="bedshift_popup_txt2" id="divLbl_ReqFrom" runat="server">
            </div></td>
                     <td style="width:10%;">
                Requested date
      </td>
                     <td style="width:20%;">  
                           <div class="bedshift_popup_txt2" id="divLbl_reqDate" runat="server">
            </div></td>
                   <td style="width:10%;">
                Scheme
       </td>
                      <td style="width:20%;">  
                             <div class="bedshift_popup_txt2" id="divLbl_Scheme" runat="server">
            </div></td>
              </tr>

              <tr>

                 <td style="width:10%;">
                Claim File Upload
            </td>
                      <td style="width:20%;">  
                        
                <asp:FileUpload ID="txt_fileupload" Width="60%" Style="border-color: #C3C1C1;" runat="server" />
                <asp:Button ID="btn_upload" CssClass="NewButton" runat="server" Text="Upload" />
             
               <img src="../img/view_attachment.png" id="ImgClaim" runat="server" alt="View Attachment" title="View Claim Form" style="height: 25px;float:right; " class="viewattach cssBlink"/>
                          <br />
                          
                    <asp:Label runat="server" ID="lbltypeNames" Style="font-size: 11px !important; font-style: italic;"></asp:Label>
                    </td>
                            <tr>

                 <td style="width:10%;">
                Approval File Upload
            </td>
                      <td style="width:20%;">  
                        
                <asp:FileUpload ID="txt_apprfileupload" Width="60%" Style="border-color: #C3C1C1;" runat="server" />
                <asp:Button ID="btn_apprupload" CssClass="NewButton" runat="server" Text="Upload" />
                &nbsp;
                <img src="../img/view_attachment.png" target="_blank" id="ImageFile" runat="server" alt="View Attachment" title="View File" style=" display:normal;float:right;height:24px;" class="viewattach cssBlink"/>
       
                          <br />
                       
                    <asp:Label runat="server" ID="lblFileNames2" Style="font-size: 11px !important; font-style: italic;">></asp:Label>
                    </td>
            <tr>

            <td style="width:10%;">
                Query Status
            </td>
            <td style="width:20%;">  
            <select id="op_Status" runat="server" class="input_allocate bedshift_popup_txt2"
                      tabindex="1" name="op_Status">
                      <option value="S">Sent</option>
                      <option value="I">Int. Query Asked</option>
                      <option value="E">Int. Query Replied</option>
                                  </select>
            </td>
                <td style="width:10%;">
                Query Asked To
         </td>
                      <td style="width:20%;">  
                         
                <select id="qryAskTo" runat="server" class="input_allocate bedshift_popup_txt2"
                      tabindex="2" name="D1">
                      <option value="I">Insurance</option>
                      <option value="D">Doctor</option>
                      <option value="N">Nurse</option>
                                  </select>

                      </td>
              </tr>
                
              <tr>
                     <td style="width:10%;">
                  <asp:Label runat="server" CssClass=" " Text="Remarks"></asp:Label></td>
                     <td> 
                          <textarea id="txtRemarks" runat="server" tabindex="4" maxlength="500" style="width:87%;resize:none;" rows="2" cols="2"> </textarea>
                     </td>
                     <td>    Query</td>
                     <td>   <textarea id="txtQuery" runat="server" tabindex="5" maxlength="500" style="width:87%;resize:none;" rows="2" cols="2"> </textarea>
                      </td>
              </tr>

            </td>
            </tr>

        </table>
        </div>
        </div>
         <div class="bedshift_popup_rht" style="">
            <asp:GridView ID="grdProcDetls"
              Style="
              " AutoGenerateColumns="false" BorderStyle="None"
                       CellPadding="0" CssClass="CommonTable dataTable"
                       GridLines="none" Width="100%" DataKeyNames="INC_SLNO,PD_CODE" 
                      runat="server">
                        <RowStyle />
                        <AlternatingRowStyle />
                        <HeaderStyle />
                        <PagerSettings FirstPageText="First" LastPageText="Last" Mode="NumericFirstLast" NextPageText="Next" PreviousPageText="Prev." />
                        <PagerStyle CssClass="pgr" />
                        <Columns>
                             <asp:BoundField DataField="SiNo" HeaderText="Sl#"   />
                          <asp:BoundField DataField="CPT_CODE" HeaderText="CPT Code" HeaderStyle-HorizontalAlign="Left"
                                ItemStyle-HorizontalAlign="Left" />
                            <asp:BoundField DataField="PCC_DESC" HeaderText="Category" HeaderStyle-HorizontalAlign="Left"
                                ItemStyle-HorizontalAlign="Left" />
                             <asp:BoundField DataField="PDC_ALIAS" HeaderText="Procedure Code" HeaderStyle-HorizontalAlign="Left"
                                ItemStyle-HorizontalAlign="Left" />
                              <asp:BoundField DataField="PDC_DESC" HeaderText="Procedure" HeaderStyle-HorizontalAlign="Left"
                                ItemStyle-HorizontalAlign="Left" ItemStyle-CssClass="txtAlign" HeaderStyle-CssClass="txtAlign"/>
                             <asp:BoundField DataField="PRN_QTY" HeaderText="Qty" HeaderStyle-HorizontalAlign="Left"
                                ItemStyle-HorizontalAlign="Left" />
                            <asp:BoundField DataField="SCN_OPRATE" HeaderText="Rate" HeaderStyle-CssClass="HDLEFT"
                                ItemStyle-Width="8%" ItemStyle-HorizontalAlign="Right" />
                              <asp:BoundField DataField="SCN_DISCOUNTPER" HeaderText="Discount%" HeaderStyle-CssClass="HDLEFT" HeaderStyle-HorizontalAlign="Left"
                                ItemStyle-Width="8%" ItemStyle-HorizontalAlign="Right" />
                             <asp:BoundField DataField="NetAmnt" HeaderText="Net Amount" HeaderStyle-CssClass="HDLEFT" HeaderStyle-HorizontalAlign="Left"
                                ItemStyle-Width="8%" ItemStyle-HorizontalAlign="Right" />
                                 <asp:BoundField />

                                  <asp:TemplateField>
                     <ItemTemplate>
                        <input type="hidden" runat="server" value='<%#Container.DataItem("pd_code")%>' id="hdn_dpd_code" />
                            <img id="btn_addFile" runat="server" src="../img/addfile.png" style="height: 27px;" class="" onclick="ShowAttachementDiv(this.id);"
                                title="Click here to add attachement" />
                            <input type="hidden" id="hdn_procfilename" runat="server" />
                             
                        </ItemTemplate>
                    </asp:TemplateField>

                     <asp:TemplateField>
                        <ItemTemplate>
                        
                            <a href="" target="_blank" style="display :none" id="lnk_procviewFile" runat="server">
                                <img src="../img/attach.png" id="proc_attachment" runat="server" style="height: 16px;" class="" 
                                alt="" title="Click here to view attachement" /></a>
                        </ItemTemplate>
                    </asp:TemplateField>

                        </Columns>
                    </asp:GridView>
            <div id="DivNoContent" runat="server" style="height: 190px; top: -302px; left: 0px;">
            </div>
        </div>
        <div class="bedshift_popup_lft">
            <div class="bedshift_popup_txt1" runat="server">
            </div>
            <div class="bedshift_popup_txt2" runat="server" style="border: none;">
                <input type="text" id="txt_DischargeDate" runat="server" style="width: 135px; display: none"
                            class="Mandatory" autocomplete="off"/>
            </div>
        </div>
      
           
           <div id="divDetails" runat="server" style="padding:0px; ">

                </div>
       
     
        <asp:UpdatePanel runat="server" ID="UpdatePanel1">
                <ContentTemplate>


                
                        <a id="_a_claim" runat="server" href="javascript:void(0);" onclick="__doPostBack('_a_claim', '');"></a>
                                <a id="_a_file" runat="server" href="javascript:void(0);" onclick="__doPostBack('_a_file', '');"></a>

             
               <asp:GridView runat="server" Style="border-collapse: inherit; text-align: left; margin-top: 0px; padding-top: 0px" 
               CssClass="CommonTable dataTable" ID="gridclaimfile_list"
                AutoGenerateColumns="false" BorderStyle="None"
                       CellPadding="0" 
                       GridLines="none" Width="100%">
                        <RowStyle CssClass="grdItemStyle" />
                        <AlternatingRowStyle CssClass="grdItemStyle" />
                        <HeaderStyle />
                        <PagerSettings FirstPageText="First" LastPageText="Last" Mode="NumericFirstLast" NextPageText="Next" PreviousPageText="Prev." />
                        <PagerStyle CssClass="pgr" />
                        <Columns>
                            <asp:BoundField DataField="SlNo" HeaderText="Sl#" HeaderStyle-Width="10%" />
                            <asp:TemplateField HeaderText="File Name" ItemStyle-Width="60%" HeaderStyle-Width="60%">
                                <ItemTemplate>
                                            <input type="text" id="txt_cl_filename" runat="server" style="box-shadow:none; outline:none; text-wrap:normal;border:none;background:none;width:100%" readonly="readonly" value='<%#Container.DataItem("sfpath")%>' title='<%#Container.DataItem("sfpath")%>'/>
                                        </ItemTemplate>
                            </asp:TemplateField>
                              <asp:TemplateField HeaderStyle-Width="5%" ItemStyle-Width="5%">
                                <ItemTemplate>
                                            <a id="sfilepath" runat="server" target="_blank" href='<%#Container.DataItem("sfilepath")%>'><img id="imgview" src="../img/Attach.png" alt="" style="width:20px" title="View File" /></a>
                                            
                                            
                                            <input type="hidden" id="hid_cl_filepath" runat="server" value='<%#Container.DataItem("sfilepath")%>' />
                                        </ItemTemplate>
                            </asp:TemplateField>
                             <asp:TemplateField HeaderStyle-Width="5%" ItemStyle-Width="5%">
                                <ItemTemplate>
                                            <img id="imgdelete" runat="server" src="../img/delete.png" alt="" style="width:20px" title="Delete File" class="filedelete"/>
                                            
                                            
                                        </ItemTemplate>
                            </asp:TemplateField>
                            <asp:TemplateField HeaderStyle-Width="5%" ItemStyle-Width="5%">
                                <ItemTemplate>
                                            <input type="hidden" id="hidIqcSlno_cl" runat="server" value='<%#Container.DataItem("IQC_SLNO")%>' />
                                           </ItemTemplate>
                            </asp:TemplateField>
                             <asp:TemplateField HeaderStyle-Width="5%" ItemStyle-Width="5%">
                                <ItemTemplate>
                                            <input type="hidden" id="hidseq_cl" runat="server" value='<%#Container.DataItem("pdnslno")%>' />
                                           </ItemTemplate>
                            </asp:TemplateField>
                             <asp:TemplateField HeaderStyle-Width="5%" ItemStyle-Width="5%">
                                <ItemTemplate>
                                            <input type="hidden" id="hidslno" runat="server" value='<%#Container.DataItem("SlNo")%>' />
                                           </ItemTemplate>
                            </asp:TemplateField>
                        </Columns>
                    </asp:GridView>
                            <input type="button" ID="btnreload_cl" runat="server" style="display:none"/>
                            <input type="button" ID="btngrdreload_cl" runat="server" style="display:none"/>
                          <input type="button" ID="btngrdreload_rmcl" runat="server" style="display:none"/>
                         <input type="button" ID="btnreload_opstatus" runat="server" style="display:none"/>
            

                <asp:GridView runat="server" Style="border-collapse: inherit; text-align: left;   padding-top: 0px" 
               CssClass="CommonTable dataTable" ID="grdfilelist"
                AutoGenerateColumns="false" BorderStyle="None"
                       CellPadding="0" 
                       GridLines="none" Width="100%">
                        <RowStyle CssClass="grdItemStyle" />
                        <AlternatingRowStyle CssClass="grdItemStyle" />
                        <HeaderStyle />
                        <PagerSettings FirstPageText="First" LastPageText="Last" Mode="NumericFirstLast" NextPageText="Next" PreviousPageText="Prev." />
                        <PagerStyle CssClass="pgr" />
                        <Columns>
                            <asp:BoundField DataField="SlNo" HeaderText="Sl#" HeaderStyle-Width="5%" />
                            <asp:TemplateField HeaderText="File Name" HeaderStyle-width="60%" ItemStyle-Width="60%">
                                <ItemTemplate>
                                            <input type="text" id="txtfilename" runat="server" readonly="readonly" value='<%#Container.DataItem("apprfile")%>' style="text-wrap:normal;border:none;background:none;width:100%;outline:none;box-shadow:none" title='<%#Container.DataItem("apprfile")%>'/>
                                        </ItemTemplate>
                            </asp:TemplateField>

                             <asp:TemplateField HeaderStyle-Width="2%" ItemStyle-Width="2%">
                                <ItemTemplate>
                                            <a id="filepath" runat="server" target="_blank" href='<%#Container.DataItem("apprfilepath")%>'><img id="imgview" src="../img/Attach.png" alt="" style="width:20px" title="View File" /></a>
                                            
                                            
                                            <input type="hidden" id="hidfilepath" runat="server" value='<%#Container.DataItem("apprfilepath")%>' />
                                        </ItemTemplate>
                            </asp:TemplateField>

                             <asp:TemplateField HeaderStyle-Width="2%" ItemStyle-Width="2%">
                                <ItemTemplate>
                                            <img id="imgdelete" runat="server" src="../img/delete.png" alt="" style="width:20px" title="Delete File" class="filedelete"/>
                                            
                                            
                                        </ItemTemplate>
                            </asp:TemplateField>
                              <asp:TemplateField HeaderStyle-Width="1%" ItemStyle-Width="1%">
                                <ItemTemplate>
                                            <input type="hidden" id="hidIqcSlno" runat="server" value='<%#Container.DataItem("IQC_SLNO")%>' />
                                           </ItemTemplate>
                            </asp:TemplateField>
                             <asp:TemplateField HeaderStyle-Width="1%" ItemStyle-Width="1%">
                                <ItemTemplate>
                                            <input type="hidden" id="hidseq" runat="server" value='<%#Container.DataItem("IDN_SEQUENCE")%>' />
                                             <input type="hidden" id="hid_qseq" runat="server" value='<%#Container.DataItem("IDN_QUERYSEQUENCE")%>' />
                                           </ItemTemplate>
                            </asp:TemplateField>
                             <asp:TemplateField HeaderStyle-Width="1%" ItemStyle-Width="1%">
                                <ItemTemplate>
                                            <input type="hidden" id="hidappslno" runat="server" value='<%#Container.DataItem("SlNo")%>' />
                                           </ItemTemplate>
                            </asp:TemplateField>
                        </Columns>
                    </asp:GridView>
                            <input type="button" ID="btnreload" runat="server" style="display:none"/>
                            <input type="button" ID="btngrdreload" runat="server" style="display:none"/>
                            <input type="button" ID="btngrdreload_rmapp" runat="server" style="display:none"/>
                <div class="bedshift_popup_rht">
                    <div class="bedshift_popup_txt1" id="divlbl_Discharge" runat="server" style="display: none">
                    </div>
                    <div class="bedshift_popup_txt2" id="lbl_DischargeReason" runat="server" style="display: none">
                        <select id="op_DischargeReason" runat="server" class="input_allocate bedshift_popup_txt2"
                             style="width: 100%; display: none">
                              <option value="R">Recovered</option>
                             <option value="E">Expired</option>
                             <option value="T">Transfer to Other Hospital </option>
                             <option value="Q">Discharge On Request</option>
                            <option value="O">Others</option>   
                        </select>
                    </div>
                    <input type="hidden" id="hidSelectedDate" runat="server"/>
                </div>
                <div class="Clear">
                </div>
                
                <div id="divAttach" runat="server" style="display: none"> 
           <table style="width: 100%;background: #E2EDF1;text-align: left; border-collapse: collapse"> 
                                 <tr>
                                     <td style="width:20%">Select Files(<span style="color:#1e7b8d">*</span>)</td>
                                      <td>
                                  <asp:FileUpload ID="proc_fileupload" Width="90%" CssClass="Mandatory" onChange="readURL(this);" runat="server" />
                                  
                                    
                                    <input type="hidden" id="hidfile" runat="server" class="f" />
                                    <br />
                                    <span id="spfile" runat="server" style="color: Red"></span>
                                    <asp:Label runat="server" Style="font-size:12px;" ID="lblAllowedTypes"></asp:Label><br />
                                    <asp:Label runat="server" Style="font-size:12px;" ID="lblMaxFileSize"></asp:Label>
                                    <input type="hidden" id="hdnMaxFileSize" runat="server" />
                                    
                                      <input type="hidden" id="hdn_index" runat="server" />
                                </td>
                            </tr>
                        </tbody>
                    </table>
                  
                </div>
                <div class="Clear">
                </div>

            

<asp:Button ID="btSave" runat="server" name="SaveButton" TabIndex="6" AccessKey="S"
                        CssClass="NewButton" Text="Save[Alt+S] " Style="padding: 5px; height: 30px; width: 100px; top: 0px; left: 1px;" />

                         <asp:Button ID="btnCancel" runat="server"
                        name="SaveButton" AccessKey="C" TabIndex="7" ToolTip="Cancel E-Authorization" CssClass="NewButton" Text="Cancel[Alt+C]" Style="padding: 5px; height: 30px; width: 100px; top: 0px; left: 1px;" />

                         <asp:Button ID="btnCeed" runat="server"
                        name="SaveButton" CssClass="NewButton" TabIndex="8" Text="Ceed Response " Style="padding: 5px; height: 30px; width: 100px; top: 0px; left: 1px;display:none;" />

                <input type="hidden" id="hdn_doctor" runat="server"/>
                    <input type="hidden" id="hdn_vsc_slno" runat="server"/>
                    <input type="hidden" id="hdn_pattype" runat="server"/>
                    <input type="hidden" id="hdn_patientno" runat="server"/>
                    <input type="hidden" id="hdnPreReqStatus" runat="server"/>
                    <input type="hidden" id="hdnIPNo" runat="server"/>
                    <input type="hidden" id="hdnpatyp" runat="server"/>
                    <input type="hidden" id="hdnSlno" runat="server"/>
                    <input type="hidden" id="hdnQueryAttachFile" runat="server"/>
                    <input type="hidden" id="hdnClaimFile" runat="server"/>
                    <input type="hidden" id="hdnCheckFileUploaded1" runat="server"/>
                    <input type="hidden" id="hdnCheckFileUploaded2" runat="server"/>
                    <input type="hidden" id="hidFolderName" runat="server"/>
                    <input type="hidden" id="hidphyslno" runat="server"/>
                    <input type="hidden" id="hdnlblC" runat="server"/>
                    <input type="hidden" id="lblFile" runat="server"/>
                    <input type="hidden" id="lblClaim" runat="server"/>
                       <input type="hidden" id="hidattachfname_app" runat="server"/>
                       <input type="hidden" id="hidattachfname_claim" runat="server"/>
                    <input type="hidden" id="hdnFIleTypes" runat="server"/>
                    <input type="hidden" id="hdn_vslno" runat="server"/>
                    <input type="hidden" id="hdndecimal" runat="server"/>
                    <input type="hidden" id="hdn_incode" runat="server"/>
                    <input type="hidden" id="hdn_tpacode" runat="server"/>
                    <input type="hidden" id="hdn_opstatus" runat="server"/>
                        <input type="hidden" id="hdn_rowslno" runat="server"/>
                             <input type="hidden" id="hdn_approwslno" runat="server"/>
                    
                    
                </div>
            </ContentTemplate>
           </asp:UpdatePanel>
    </div>
    <!--SummaryDiv"-->
    </form>
</body>
</html>
