// Stand-in for the image half of the system clipboard, which Mono's X11 clipboard does not carry: the
// program hands GdPicture images over through the clipboard (CopyToClipboard, then Clipboard.GetImage).
// It sits in the global namespace, so the program's unqualified Clipboard binds to it before its
// System.Windows.Forms import; images stay in this process, text goes on to the real clipboard.
using System.Drawing;

public static class Clipboard
{
    static Image image;

    public static void SetImage(Image img)
    {
        lock (typeof(Clipboard)) { image?.Dispose(); image = img == null ? null : new Bitmap(img); }
    }

    public static Image GetImage()
    {
        lock (typeof(Clipboard)) return image == null ? null : new Bitmap(image);
    }

    public static void Clear()
    {
        lock (typeof(Clipboard)) { image?.Dispose(); image = null; }
        System.Windows.Forms.Clipboard.Clear();
    }

    public static void SetText(string text) => System.Windows.Forms.Clipboard.SetText(text);
}
