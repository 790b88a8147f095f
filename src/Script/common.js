// Functions the pages' server code calls in the scripts it registers.

// Shows a message to the user under its title, in a box that OK closes.
function ShowError(title, message) {
    var box = $('#divMessage');
    if (box.length == 0) {
        box = $('<div id="divMessage" role="alertdialog" style="position:fixed;top:30%;left:50%;width:300px;margin-left:-150px;' +
                'z-index:1000;background:#fff;border:1px solid #054771;box-shadow:0 2px 8px #888;font:12px sans-serif">' +
                '<div class="title" style="background:#054771;color:#fff;padding:4px 8px;font-weight:bold"></div>' +
                '<div class="message" style="padding:12px 8px"></div>' +
                '<div style="text-align:right;padding:0 8px 8px"><button type="button">OK</button></div></div>').appendTo('body');
        box.find('button').click(function () { box.hide(); });
    }
    box.find('.title').text(title);
    box.find('.message').text(message);
    box.show().find('button').focus();
}

// Closes the window that the page was opened in on its own (SinglePage=Y).
function CloseWindow() {
    window.close();
}

// Hands on to the next page of the window that holds this one.
function NextPage() {
    if (window.parent !== window && typeof window.parent.NextPage === 'function') {
        window.parent.NextPage();
    }
}
