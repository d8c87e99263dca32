// Stand-in for ComponentOne's C1.C1Pdf (a commercial library that can't be had here).
// Only what the projects call: a document of pages with images drawn on them, saved as a
// plain, real PDF file (each image is embedded as a JPEG stream).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.Text;

namespace C1.C1Pdf
{
    public enum FontTypeEnum
    {
        Standard,
        TrueType,
        Embedded
    }

    public class C1PdfDocument : IDisposable
    {
        private class Placed
        {
            public byte[] Jpeg;
            public int PixelWidth;
            public int PixelHeight;
            public RectangleF Rect;
        }

        private readonly List<List<Placed>> _pages = new List<List<Placed>>();
        private SizeF _pageSize;

        /// <summary>
        /// FontType is only stored. This stub draws no text, so unlike the library it has no effect
        /// on the saved file.
        /// </summary>
        public FontTypeEnum FontType { get; set; }

        /// <summary>A new document has one empty page of the given paper size (points).</summary>
        public C1PdfDocument(PaperKind paperKind, bool landscape)
        {
            SizeF size = PaperSizeInPoints(paperKind);
            _pageSize = landscape ? new SizeF(size.Height, size.Width) : size;
            _pages.Add(new List<Placed>());
        }

        /// <summary>A new document has one empty page of the given size in points.</summary>
        public C1PdfDocument(SizeF pageSize)
        {
            _pageSize = pageSize;
            _pages.Add(new List<Placed>());
        }

        public C1PdfDocument() : this(PaperKind.Letter, false)
        {
        }

        /// <summary>The whole current page, in points, with the origin at the top left.</summary>
        public RectangleF PageRectangle
        {
            get { return new RectangleF(0, 0, _pageSize.Width, _pageSize.Height); }
        }

        public int PageCount
        {
            get { return _pages.Count; }
        }

        public void NewPage()
        {
            _pages.Add(new List<Placed>());
        }

        /// <summary>Draws the image stretched into rc (points, top-left origin) on the current page.</summary>
        public void DrawImage(Image img, RectangleF rc)
        {
            if (img == null) throw new ArgumentNullException("img");
            using (var ms = new MemoryStream())
            {
                using (var bmp = new Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb))
                {
                    using (Graphics g = Graphics.FromImage(bmp))
                    {
                        g.Clear(Color.White);
                        g.DrawImage(img, 0, 0, img.Width, img.Height);
                    }
                    bmp.Save(ms, ImageFormat.Jpeg);
                }
                _pages[_pages.Count - 1].Add(new Placed { Jpeg = ms.ToArray(), PixelWidth = img.Width, PixelHeight = img.Height, Rect = rc });
            }
        }

        public void Save(string fileName)
        {
            using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.Write))
            {
                Save(fs);
            }
        }

        public void Save(Stream stream)
        {
            var offsets = new List<long>();
            var body = new MemoryStream();
            Action<string> write = s => { byte[] b = Encoding.ASCII.GetBytes(s); body.Write(b, 0, b.Length); };
            Action<int> begin = n => { while (offsets.Count < n) offsets.Add(0); offsets[n - 1] = body.Position; write(n + " 0 obj\n"); };

            write("%PDF-1.4\n");
            // Object numbers: 1 catalog, 2 page tree, then per page: page, contents, one per image.
            var pageIds = new List<int>();
            int next = 3;
            foreach (var page in _pages)
            {
                pageIds.Add(next);
                next += 2 + page.Count;
            }
            string w = Num(_pageSize.Width), h = Num(_pageSize.Height);

            begin(1);
            write("<< /Type /Catalog /Pages 2 0 R >>\nendobj\n");
            begin(2);
            var kids = new StringBuilder();
            foreach (int id in pageIds) kids.Append(id).Append(" 0 R ");
            write("<< /Type /Pages /Kids [" + kids + "] /Count " + pageIds.Count + " >>\nendobj\n");

            for (int p = 0; p < _pages.Count; p++)
            {
                int pageId = pageIds[p];
                var images = _pages[p];
                var xobjects = new StringBuilder();
                var content = new StringBuilder();
                for (int i = 0; i < images.Count; i++)
                {
                    RectangleF r = images[i].Rect;
                    xobjects.Append("/Im").Append(i).Append(' ').Append(pageId + 2 + i).Append(" 0 R ");
                    // PDF space has its origin at the bottom left.
                    content.Append("q ").Append(Num(r.Width)).Append(" 0 0 ").Append(Num(r.Height)).Append(' ')
                        .Append(Num(r.X)).Append(' ').Append(Num(_pageSize.Height - r.Y - r.Height))
                        .Append(" cm /Im").Append(i).Append(" Do Q\n");
                }
                begin(pageId);
                write("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " + w + " " + h + "] /Resources << /XObject << " + xobjects +
                      ">> >> /Contents " + (pageId + 1) + " 0 R >>\nendobj\n");
                begin(pageId + 1);
                write("<< /Length " + content.Length + " >>\nstream\n" + content + "endstream\nendobj\n");
                for (int i = 0; i < images.Count; i++)
                {
                    Placed im = images[i];
                    begin(pageId + 2 + i);
                    write("<< /Type /XObject /Subtype /Image /Width " + im.PixelWidth + " /Height " + im.PixelHeight +
                          " /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length " + im.Jpeg.Length + " >>\nstream\n");
                    body.Write(im.Jpeg, 0, im.Jpeg.Length);
                    write("\nendstream\nendobj\n");
                }
            }

            long xref = body.Position;
            write("xref\n0 " + (offsets.Count + 1) + "\n0000000000 65535 f \n");
            foreach (long o in offsets) write(o.ToString("0000000000") + " 00000 n \n");
            write("trailer\n<< /Size " + (offsets.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            body.Position = 0;
            body.CopyTo(stream);
        }

        public void Dispose()
        {
            _pages.Clear();
        }

        private static string Num(float value)
        {
            return value.ToString("0.##", CultureInfo.InvariantCulture);
        }

        private static SizeF PaperSizeInPoints(PaperKind kind)
        {
            switch (kind)
            {
                case PaperKind.A3: return new SizeF(842, 1191);
                case PaperKind.A5: return new SizeF(420, 595);
                case PaperKind.Letter: return new SizeF(612, 792);
                case PaperKind.Legal: return new SizeF(612, 1008);
                // Any paper kind other than the four listed falls back to A4 here, whereas the
                // library gives each PaperKind its own size.
                default: return new SizeF(595, 842); // A4
            }
        }
    }
}
