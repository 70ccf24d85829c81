// The image slider the pages' startup scripts construct:
//   slider_1 = new slider("slider_1", base, images, positions, "<caption id>", captions, hrefs)
// It shows base + images[i] as the background of the element whose id is the slider's name,
// writes captions[i] into the caption element, follows hrefs[i] on a click (when not empty), and
// moves to the next image every five seconds.
function slider(name, base, images, positions, caption_id, captions, hrefs) {
    var self = this;
    this.index = 0;
    this.show = function (i) {
        var box = document.getElementById(name), caption = document.getElementById(caption_id);
        if (!box || images.length === 0) return;
        self.index = (i + images.length) % images.length;
        box.style.backgroundImage = "url('" + base + images[self.index] + "')";
        box.style.backgroundPosition = positions[self.index] || "";
        if (caption) caption.textContent = captions[self.index] || "";
        box.onclick = hrefs[self.index] ? function () { location.href = hrefs[self.index]; } : null;
    };
    this.next = function () { self.show(self.index + 1); };
    this.show(0);
    if (images.length > 1) setInterval(this.next, 5000);
}
