// The generic and brand look-up of the drug allergy entry row, from the hospital's drug list
// (DrugLookup.ashx). Choosing a generic fills hidFooterGenericCode; choosing a brand of it fills
// hidFootItemCode. The entry row is redrawn by every partial postback, and ASP.NET AJAX calls
// pageLoad() after each, so the look-up binds again there.
function pageLoad() {
    var row = $('input[id$=_txtGeneric]').closest('tr');
    bindLookup(row.find('input[id$=_txtGeneric]'), row.find('input[id$=_hidFooterGenericCode]'), function () { return {}; },
        function () { row.find('input[id$=_txtBrand], input[id$=_hidFootItemCode]').val(''); });
    bindLookup(row.find('input[id$=_txtBrand]'), row.find('input[id$=_hidFootItemCode]'),
        function () { return { generic: row.find('input[id$=_hidFooterGenericCode]').val() }; }, function () { });
}

// Offers the matches of what is typed in the field; choosing one keeps its code in the hidden field,
// and text that was not chosen from the list keeps none.
function bindLookup(field, code, query, chosen) {
    field.autocomplete({
        minLength: 1,
        source: function (request, response) {
            $.getJSON('DrugLookup.ashx', $.extend({ term: request.term }, query()), function (rows) {
                response($.map(rows, function (row) { return { label: row.name, value: row.name, code: row.code }; }));
            });
        },
        select: function (event, ui) { code.val(ui.item.code); chosen(); },
        change: function (event, ui) { if (!ui.item) { code.val(''); } }
    });
    field.autocomplete('widget').css({ position: 'absolute', listStyle: 'none', margin: 0, padding: '2px',
        background: '#fff', border: '1px solid #888', cursor: 'pointer', zIndex: 1000 });
}
