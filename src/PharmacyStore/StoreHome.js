// Tiles of the store dashboard (StoreHome.aspx): each loads through its page method.
function LoadPurchaseOrders() {
    PageMethods.LoadPurchaseOrders($('#hdnOrderType').val() || 'R', $('#cmbDaysPURCHASEORDERS').val(), function (result) {
        ShowTable('#divPURCHASEORDERS', result.Table);
    });
}

function LoadalertMessages(tab) {
    PageMethods.LoadAlertMessages(tab, function (result) {
        ShowTable('#divALERTMESSAGES', result.Table);
    });
}

function LoadPurchaseAndIssue() {
    PageMethods.LoadPurchaseAndIssue($('#cmbPURCHASEANDISSUE').val(), function (xml) {
        DrawChart('divPURCHASEANDISSUE', xml);
    });
}

function LoadTop10ItemsAndSuppliers() {
    PageMethods.LoadTop10ItemsAndSuppliers($('#cmbTypeTOP10SUPPLIERS').val(), $('#cmbTOP10SUPPLIERS').val(), function (xml) {
        DrawChart('divTOP10SUPPLIERS', xml);
    });
}

function ShowTable(div, html) {
    $(div).html(html || "<p class='NoRecords'>No records</p>");
}

// The chart type comes from the tile's data-type and data-dim, e.g. MSColumn and 3D: mscolumn3d.
function DrawChart(id, xml) {
    var div = $('#' + id), old = FusionCharts.items[id + 'Chart'];
    if (old) old.dispose();
    if (!xml) return ShowTable(div, '');
    new FusionCharts({ id: id + 'Chart', type: (div.data('type') + div.data('dim')).toLowerCase(), renderAt: id,
        width: '100%', height: '200', dataFormat: 'xml', dataSource: xml }).render();
}

// Bound once on the document, so they still work after the UpdatePanel redraws the tiles.
$(document).on('click', '#btnRecent, #btnPending, #btnCompleted', function () {
    $('#hdnOrderType').val({ btnRecent: 'R', btnPending: 'P', btnCompleted: 'C' }[this.id]);
    LoadPurchaseOrders();
});
$(document).on('change', '#cmbDaysPURCHASEORDERS', LoadPurchaseOrders);
$(document).on('change', '#cmbPURCHASEANDISSUE', LoadPurchaseAndIssue);
$(document).on('change', '#cmbTOP10SUPPLIERS, #cmbTypeTOP10SUPPLIERS', LoadTop10ItemsAndSuppliers);
$(document).on('click', '#tabs_container a', function (e) {
    e.preventDefault();
    $('#tabs_container a').removeClass('active');
    $(this).addClass('active');
    LoadalertMessages({ '#divExpiry': 'E', '#divMinStock': 'M', '#divMaxStock': 'O' }[$(this).attr('href')]);
});
