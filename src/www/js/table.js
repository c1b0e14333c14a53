// Tablas del Servidor Web Dalrenix: un clic en el encabezado de una tabla con clase 'table' la ordena por esa columna
$(document).on('click', 'table.table th', function () {
    var col = $(this).index(), tbl = $(this).closest('table'), asc = !$(this).data('asc');
    var filas = tbl.find('tr').filter(function () { return $(this).find('td').length > 0; }).get();
    filas.sort(function (a, b) {
        var x = $(a).children().eq(col).text(), y = $(b).children().eq(col).text();
        var nx = parseFloat(x.replace(/,/g, '')), ny = parseFloat(y.replace(/,/g, ''));
        var c = (!isNaN(nx) && !isNaN(ny)) ? nx - ny : x.localeCompare(y);
        return asc ? c : -c;
    });
    $(this).data('asc', asc);
    $.each(filas, function (i, f) { tbl.append(f); });
});
