// Client functions of Insurance/ProcedureDetailsViewToSend.aspx and of the scripts its code registers.
// jQuery is loaded before this file.

var sPageUrl = 'ProcedureDetailsViewToSend.aspx';

// A field of a grid row by its server id: AutoID renders "grid_ctl02_name", Predictable "grid_name_0".
function rowField(row, name) {
    var re = new RegExp('(^|_)' + name + '(_\\d+)?$');
    return $(row).find('[id]').filter(function () { return re.test(this.id); }).first();
}

// Calls a web method of the page with a JSON body; done gets the answer's d.
function callPageMethod(method, param, done) {
    $.ajax({
        type: 'POST',
        url: sPageUrl + '/' + method,
        data: JSON.stringify(param),
        contentType: 'application/json; charset=utf-8',
        dataType: 'json',
        success: function (result) { done(result.d); },
        error: function () { ShowError('Error', 'The server could not be reached.'); }
    });
}

// Messages
function messageDiv() {
    var div = $('#divMessage');
    if (div.length == 0) {
        div = $('<div id="divMessage"></div>').css({
            position: 'fixed', top: '10px', left: '30%', width: '40%', padding: '10px',
            border: '1px solid #999', background: '#fff', 'z-index': 1000, cursor: 'pointer'
        }).appendTo('body');
    }
    return div;
}

function showMessageText(title, text, color) {
    var div = messageDiv();
    div.empty().append($('<strong></strong>').text(title)).append($('<div></div>').text(text));
    div.css('border-color', color).css('color', color).stop(true, true).show();
}

function ShowError(title, text) {
    showMessageText(title, text, '#b00020');
}

function ShowSuccess() {
    showMessageText('Success', 'Saved successfully.', '#1e7b34');
}

$(document).on('click', '#divMessage', function () {
    $(this).hide();
});

// Query log
function LoadQuery() {
    $(function () {
        $('#divDetails').show();
    });
}

// Query Status: S Sent needs the remarks, I and E the query and whom it is asked to.
function setStatus() {
    $(function () {
        var status = $('#op_Status').val();
        var query = (status == 'I' || status == 'E');
        $('#txtQuery, #qryAskTo').toggle(query);
        $('#txtRemarks').toggle(status == 'S');
    });
}

$(document).on('change', '#op_Status', setStatus);
$(setStatus);

function updateselect(select, value) {
    if (!select) {
        return;
    }
    for (var i = 0; i < select.options.length; i++) {
        if (select.options[i].value == value) {
            select.selectedIndex = i;
        }
    }
}

function Blink() {
    $(function () {
        $('.cssBlink').css('animation', 'blinker 1s cubic-bezier(.5, 0, 1, 1) infinite alternate');
    });
}

// Attachment of a procedure row
function ShowAttachementDiv(id) {
    $('#hdn_index').val(id);
    $('#spfile').html('');
    $('#proc_fileupload').val('');
    $('#divAttach').show();
}

// readURL (the input's onChange) runs first and empties the input when the type is not allowed.
$(document).on('change', '#proc_fileupload', function () {
    if (this.files && this.files.length > 0) {
        UploadAttachFile(this.files[0]);
    }
});

function UploadAttachFile(file) {
    var row = $(document.getElementById($('#hdn_index').val())).closest('tr');
    var reader = new FileReader();
    reader.onload = function (e) {
        var data = e.target.result;
        data = data.substring(data.indexOf(',') + 1);
        callPageMethod('UploadAttachFile', { data: data, ptno: $('#hdn_patientno').val() || '', filename: file.name }, function (result) {
            if (result && result.Flag == 'Success') {
                rowField(row, 'hdn_procfilename').val(result.Filename);
                rowField(row, 'lnk_procviewFile').attr('href', result.Filepath).show();
                $('#divAttach').hide();
                ShowError('Information', 'File attached.');
            } else {
                ShowError('Error', 'Failed to upload the file.');
            }
        });
    };
    reader.readAsDataURL(file);
}

// Delete icon of the approval (grdfilelist) and claim (gridclaimfile_list) file grids
$(document).on('click', 'img.filedelete', function () {
    var row = $(this).closest('tr');
    var claim = $(this).closest('table').is('#gridclaimfile_list');
    var param = {
        ptno: $('#hdn_patientno').val() || '',
        pattype: $('#hdn_pattype').val() || '',
        vscslno: $('#hdn_vsc_slno').val() || '',
        qseq: claim ? '' : (rowField(row, 'hid_qseq').val() || ''),
        divId: claim ? 'C' : 'A',
        slno: rowField(row, claim ? 'hidseq_cl' : 'hidseq').val() || '',
        // a row not saved yet has no sequence: the page only drops it from the grid
        flag: rowField(row, claim ? 'hidseq_cl' : 'hidseq').val() ? '0' : (claim ? '1' : '2')
    };
    callPageMethod('btnRemovAFileSatus', { paramData: param }, function (result) {
        if (result == 'False') {
            ShowError('Error', 'Failed to remove the file.');
            return;
        }
        if (claim) {
            rowField(row, 'hidIqcSlno_cl').val('');
            $('#hidattachfname_claim').val(rowField(row, 'txt_cl_filename').val());
            $('#btngrdreload_cl').click();
        } else {
            rowField(row, 'hidIqcSlno').val('');
            $('#hidattachfname_app').val(rowField(row, 'txtfilename').val());
            $('#btngrdreload').click();
        }
    });
});

// Ceed Response: the e-authorization log of the visit, without a postback
$(document).on('click', '#btnCeed', function (e) {
    e.preventDefault();
    var param = {
        visitNo: $('#hdn_vslno').val() || '',
        ptno: $('#hdn_patientno').val() || '',
        doCode: $('#hdn_doctor').val() || ''
    };
    callPageMethod('LoadResponse', { paramData: param }, function (html) {
        var box = $('#divCeedResponse');
        if (box.length == 0) {
            box = $('<div id="divCeedResponse"></div>').css({
                position: 'fixed', top: '60px', left: '15%', width: '70%', 'max-height': '70%', overflow: 'auto',
                padding: '10px', border: '1px solid #999', background: '#fff', 'z-index': 999
            }).appendTo('body');
        }
        box.html('<div style="text-align:right"><span class="ceedClose" style="cursor:pointer">Close</span></div>');
        box.append($('<div></div>').html(html || 'No response found.'));
        box.show();
    });
});

$(document).on('click', '#divCeedResponse .ceedClose', function () {
    $('#divCeedResponse').hide();
});
