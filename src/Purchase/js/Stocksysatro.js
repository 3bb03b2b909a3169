// Scripts of the pharmacy store's canteen returns page (PharmacyStore/Stocksysatro.aspx).

// Posts back through the hidden btndummy inside the UpdatePanel, which shows the ticked returns' items.
function GetCheckedItems(chk) {
    $('#btndummy').click();
}

// Ticks or unticks every return, then shows their items.
function CheckAll(chk) {
    $('input[id*=chkItems]').prop('checked', chk.checked);
    GetCheckedItems(chk);
}

// Shows a message; type is Error, Warning or info.
function ShowError(type, text) {
    swal({ text: text, icon: type.toLowerCase() });
}

// Keeps in hdnChkIsChecked whether any return is ticked.
function CheckBoxValueCheckedCheck() {
    $('#hdnChkIsChecked').val($('input[id*=chkItems]:checked').length > 0 ? 'Y' : 'N');
}

// Search Item: Enter puts the item code typed into hdnItemcode and refreshes the list through Show; an empty box shows every return.
$(document).on('keydown', '#txtItemSearch', function (e) {
    if (e.which !== 13) return;
    e.preventDefault();
    $('#hdnItemcode').val($.trim(this.value));
    $('#btnShow').click();
});
