// The viewer page's signer object; FormDocumentPDF has WebView2 run this on every new document.
// Messages go back to the window with chrome.webview.postMessage.
window.signer = {
    data: "",

    // Keeps the PDF (Base64), shows it and lists its signature fields as buttons; a click on a
    // field whose name contains "Timestamp" posts FireSignature with that field's place.
    load: function (b64) {
        signer.data = b64;
        var bin = atob(b64);
        var bytes = Uint8Array.from(bin, function (c) { return c.charCodeAt(0); });
        document.getElementById("doc").src = URL.createObjectURL(new Blob([bytes], { type: "application/pdf" }));
        var list = document.getElementById("fields");
        list.innerHTML = "";
        signer.fields(bin).forEach(function (f) {
            var b = document.createElement("button");
            b.textContent = "Seite " + (f.page + 1) + ": " + f.name;
            b.disabled = f.name.indexOf("Timestamp") < 0;
            b.onclick = function () {
                chrome.webview.postMessage({
                    type: "FireSignature", Rect: f.name, Rect_left: Math.round(f.rect[0]),
                    Rect_top: Math.round(f.height - f.rect[3]), Page_id: f.page, CropRect: f.rect,
                    SignerName: document.getElementById("user").textContent, Data: signer.data
                });
            };
            list.appendChild(b);
        });
    },

    start: function () { },

    sign: function () {
        chrome.webview.postMessage({ type: "DocumentInfos", FileName: location.href });
    },

    documentInfos: function () {
        chrome.webview.postMessage({ type: "FireSignature", Data: signer.data });
    },

    // The signature fields (/FT /Sig) of a PDF whose objects are not packed in object streams:
    // name, zero-based page, /Rect [left, bottom, right, top] and the page's height.
    fields: function (bin) {
        var objs = {}, m, re = /(\d+) 0 obj([\s\S]*?)endobj/g;
        while ((m = re.exec(bin))) objs[m[1]] = m[2];
        var ref = function (body, key) {
            var r = new RegExp(key + "\\s*(\\d+) 0 R").exec(body);
            return r ? objs[r[1]] : "";
        };
        var nums = function (body, key) {
            var r = new RegExp(key + "\\s*\\[([^\\]]*)\\]").exec(body);
            return r ? r[1].trim().split(/\s+/).map(Number) : null;
        };
        var pages = [];
        var walk = function (body) {
            var kids = /\/Kids\s*\[([^\]]*)\]/.exec(body);
            if (!kids) { pages.push(body); return; }
            kids[1].match(/\d+ 0 R/g).forEach(function (k) { walk(objs[parseInt(k)]); });
        };
        walk(ref(ref(bin, "/Root"), "/Pages"));
        var found = [];
        pages.forEach(function (page, p) {
            var annots = /\/Annots\s*(\[[^\]]*\]|\d+ 0 R)/.exec(page);
            if (!annots) return;
            var list = annots[1][0] === "[" ? annots[1] : objs[parseInt(annots[1])];
            (list.match(/\d+ 0 R/g) || []).forEach(function (a) {
                var annot = objs[parseInt(a)];
                var field = /\/FT/.test(annot) ? annot : ref(annot, "/Parent");
                if (!/\/FT\s*\/Sig/.test(field)) return;
                var box = nums(page, "/MediaBox") || [0, 0, 595, 842];
                found.push({ name: (/\/T\s*\(([^)]*)\)/.exec(field) || ["", ""])[1], page: p,
                             rect: nums(annot, "/Rect"), height: box[3] - box[1] });
            });
        });
        return found;
    }
};
