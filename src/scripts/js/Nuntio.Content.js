// Tabs of the Edit control: shows the pane of the tab whose index txtSelectedTab holds and
// switches panes on a click, keeping the index in txtSelectedTab for the next postback.
(function () {
    function init() {
        var box = document.querySelector('input[name$="txtSelectedTab"]');
        var links = document.querySelectorAll('.nc_tablist a');
        if (!box || !links.length) return;
        function show(index) {
            for (var i = 0; i < links.length; i++) {
                var pane = document.getElementById(links[i].hash.substring(1));
                if (pane) pane.style.display = i === index ? '' : 'none';
                links[i].parentNode.className = i === index ? 'nc_tab nc_tab_selected' : 'nc_tab';
            }
            box.value = index;
        }
        for (var i = 0; i < links.length; i++) {
            links[i].onclick = (function (index) { return function () { show(index); return false; }; })(i);
        }
        show(parseInt(box.value, 10) || 0);
    }
    function start() {
        init();
        // A partial postback of the UpdatePanel renders the tabs anew.
        if (window.Sys && Sys.WebForms) Sys.WebForms.PageRequestManager.getInstance().add_endRequest(init);
    }
    if (document.readyState === 'loading') document.addEventListener('DOMContentLoaded', start); else start();
})();
