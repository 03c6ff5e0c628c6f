// Dwell labels and highlights for the image maps that DefaultPageCreator writes.
// RasterConfigs holds one RasterConfig a map name, made from that chart's dwell settings.
var RasterConfigs = window.RasterConfigs || {};

function createArray(text) {
    if (!text) return [];
    return decodeURIComponent(text.replace(/\+/g, ' ')).split(',');
}

function rasterColor(value, opacity) {
    if (!value) return '';
    var parts = String(value).split(',');
    if (parts.length == 3) parts.push(opacity === undefined || opacity === '' ? '1' : opacity);
    return parts.length == 4 ? 'rgba(' + parts.join(',') + ')' : value;
}

function RasterConfig(settings) {
    for (var name in settings) this[name] = settings[name];
    this.boxes = {};
}

// The area's bounding box in page coordinates, from its coords and the image that uses its map.
RasterConfig.prototype.bounds = function (area) {
    var image = document.querySelector('img[usemap="#' + area.parentNode.name + '"]');
    var frame = image.getBoundingClientRect();
    var c = area.coords.split(',').map(Number);
    var box;
    if (area.shape.toLowerCase() == 'circle') {
        box = [c[0] - c[2], c[1] - c[2], c[0] + c[2], c[1] + c[2]];
    } else {
        var xs = c.filter(function (v, i) { return i % 2 == 0; }), ys = c.filter(function (v, i) { return i % 2 == 1; });
        box = [Math.min.apply(null, xs), Math.min.apply(null, ys), Math.max.apply(null, xs), Math.max.apply(null, ys)];
    }
    var left = frame.left + window.pageXOffset, top = frame.top + window.pageYOffset;
    return { left: left + box[0], top: top + box[1], width: box[2] - box[0], height: box[3] - box[1] };
};

RasterConfig.prototype.box = function (key, b, className) {
    var div = document.createElement('div');
    div.className = className;
    div.style.position = 'absolute';
    div.style.left = b.left + 'px';
    div.style.top = b.top + 'px';
    div.style.pointerEvents = 'none';
    document.body.appendChild(div);
    this.boxes[key] = div;
    return div;
};

RasterConfig.prototype.remove = function (key) {
    var div = this.boxes[key];
    if (div) div.parentNode.removeChild(div);
    delete this.boxes[key];
};

RasterConfig.prototype.showLabel = function (area, text) {
    this.hideLabel(area);
    var b = this.bounds(area);
    var div = this.box('label', { left: b.left + b.width / 2, top: b.top }, 'dwellLabel');
    div.appendChild(document.createTextNode(text));
    div.style.transform = 'translate(-50%, -100%)';
    div.style.whiteSpace = 'nowrap';
    div.style.padding = '2px 4px';
    div.style.background = rasterColor(this.DwellColor) || 'rgb(255, 255, 225)';
    div.style.fontFamily = this.DwellFont;
    div.style.fontSize = this.DwellFontSize + 'pt';
    div.style.color = rasterColor(this.DwellFontColor) || 'black';
    div.style.textAlign = this.DwellAlignment;
    div.style.border = this.DwellBorderSize + 'px solid ' + (rasterColor(this.DwellBorderColor) || 'black');
};

RasterConfig.prototype.hideLabel = function (area) {
    this.remove('label');
};

RasterConfig.prototype.highlight = function (area, className) {
    this.removeHighlight(area, className);
    var b = this.bounds(area), h = this.DwellHighlight || {};
    var div = this.box('highlight', b, className);
    div.style.width = b.width + 'px';
    div.style.height = b.height + 'px';
    div.style.boxSizing = 'border-box';
    div.style.background = rasterColor(h.FillColor, h.FillColorOpacity);
    if (h.BorderColor) div.style.border = (h.Thickness || 1) + 'px solid ' + rasterColor(h.BorderColor, h.BorderColorOpacity);
};

RasterConfig.prototype.removeHighlight = function (area, className) {
    this.remove('highlight');
};
