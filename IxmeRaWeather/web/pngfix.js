// Shows the weather icons' PNG transparency in Internet Explorer 5.5 and 6, the only browsers
// that load this file: each PNG image is replaced by a span drawn with the AlphaImageLoader filter.
(function () {
    var version = parseFloat(navigator.appVersion.split("MSIE")[1]);
    if (!(version >= 5.5) || !document.body.filters) return;
    for (var i = document.images.length - 1; i >= 0; i--) {
        var img = document.images[i];
        if (!/\.png$/i.test(img.src)) continue;
        var span = document.createElement("span");
        span.title = img.alt;
        span.style.cssText = "display:inline-block;width:" + img.width + "px;height:" + img.height + "px;" +
            "filter:progid:DXImageTransform.Microsoft.AlphaImageLoader(src='" + img.src + "',sizingMethod='scale')";
        img.parentNode.replaceChild(span, img);
    }
})();
