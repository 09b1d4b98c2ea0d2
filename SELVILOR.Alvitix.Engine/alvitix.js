/* Mobile forms (Alvitix): when a field marked data-ninkitrigger changes, the form's field values are
   posted to its data-sources-url, and the values that come back are put into the fields they name. */
(function () {
    function fieldValue(el) {
        if (el.type === "checkbox") return el.checked ? "true" : "false";
        return el.value;
    }
    document.addEventListener("change", function (e) {
        var trigger = e.target;
        if (!trigger.getAttribute || trigger.getAttribute("data-ninkitrigger") !== "true") return;
        var form = trigger.closest("[data-sources-url]");
        if (!form) return;
        var data = {};
        var fields = form.querySelectorAll("[data-field]");
        for (var i = 0; i < fields.length; i++) {
            if ("value" in fields[i]) data[fields[i].getAttribute("data-field")] = fieldValue(fields[i]);
        }
        var request = new XMLHttpRequest();
        request.open("POST", form.getAttribute("data-sources-url"));
        request.setRequestHeader("Content-Type", "application/json");
        request.onload = function () {
            if (request.status !== 200 || !request.responseText) return;
            var values = JSON.parse(request.responseText) || [];
            for (var j = 0; j < values.length; j++) {
                var name = values[j].Name || values[j].name;
                var value = values[j].Value !== undefined ? values[j].Value : values[j].value;
                var target = form.querySelector("[data-field='" + name + "']");
                if (!target || value === undefined || value === null) continue;
                if (target.type === "checkbox") target.checked = String(value).toLowerCase() === "true";
                else target.value = value;
            }
        };
        request.send(JSON.stringify({ Trigger: trigger.getAttribute("data-field"), Data: data }));
    });
})();
