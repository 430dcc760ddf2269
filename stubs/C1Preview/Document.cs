// Stand-in for ComponentOne's C1Preview (C1.C1Preview): documents, page layouts, pages, the image dictionary and the multi-document.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.IO;
using System.Threading;

namespace C1.C1Preview
{
    public class C1PageSettings
    {
        public bool Color { get; set; } = true;
        public bool Landscape { get; set; }
        public PaperKind PaperKind { get; set; } = PaperKind.Letter;
        public Unit LeftMargin { get; set; } = new Unit(1, UnitTypeEnum.Inch);
        public Unit TopMargin { get; set; } = new Unit(1, UnitTypeEnum.Inch);
        public Unit RightMargin { get; set; } = new Unit(1, UnitTypeEnum.Inch);
        public Unit BottomMargin { get; set; } = new Unit(1, UnitTypeEnum.Inch);

        /// <summary>Portrait paper size in millimetres; unknown kinds are Letter.</summary>
        private SizeF PaperMm
        {
            get
            {
                switch (PaperKind)
                {
                    case PaperKind.A3: return new SizeF(297, 420);
                    case PaperKind.A4: return new SizeF(210, 297);
                    case PaperKind.A5: return new SizeF(148, 210);
                    case PaperKind.Legal: return new SizeF(215.9f, 355.6f);
                    case PaperKind.Executive: return new SizeF(184.15f, 266.7f);
                    case PaperKind.Tabloid: return new SizeF(279.4f, 431.8f);
                    // Paper kinds other than these six get Letter size in this stub, while
                    // C1Preview sizes every PaperKind it is given.
                    default: return new SizeF(215.9f, 279.4f);
                }
            }
        }

        public Unit Width => new Unit(Landscape ? PaperMm.Height : PaperMm.Width, UnitTypeEnum.Mm);
        public Unit Height => new Unit(Landscape ? PaperMm.Width : PaperMm.Height, UnitTypeEnum.Mm);
    }

    public class ColumnDef { }

    public class ColumnDefCollection
    {
        private readonly List<ColumnDef> _list = new List<ColumnDef>();
        public ColumnDef Add() { var c = new ColumnDef(); _list.Add(c); return c; }
        public int Count => _list.Count;
        public void Clear() => _list.Clear();
    }

    public class PageLayout
    {
        private readonly C1PrintDocument _doc;
        private RenderObject _header, _footer, _watermark;
        internal PageLayout(C1PrintDocument doc) { _doc = doc; }

        public C1PageSettings PageSettings { get; } = new C1PageSettings();
        public ColumnDefCollection Columns { get; } = new ColumnDefCollection();

        public RenderObject PageHeader
        {
            get => _header;
            set { _header = value; if (value != null) value.OwnerDocument = _doc; }
        }

        public RenderObject PageFooter
        {
            get => _footer;
            set { _footer = value; if (value != null) value.OwnerDocument = _doc; }
        }

        /// <summary>Drawn on every page under everything else, from the top-left of the margins.</summary>
        public RenderObject Watermark
        {
            get => _watermark;
            set { _watermark = value; if (value != null) value.OwnerDocument = _doc; }
        }
    }

    public class PageLayouts
    {
        internal PageLayouts(C1PrintDocument doc) { Default = new PageLayout(doc); }
        public PageLayout Default { get; }
        public bool PrintHeaderOnFirstPage { get; set; } = true;
        public bool PrintFooterOnFirstPage { get; set; } = true;
    }

    public class DictionaryItem
    {
        public DictionaryItem(string name) { Name = name; }
        public string Name { get; }
    }

    public class DictionaryImage : DictionaryItem
    {
        public DictionaryImage(string name, Image image) : base(name) { Image = image; }
        public Image Image { get; }
    }

    /// <summary>Named items (images) kept with a document.</summary>
    public class Dictionary
    {
        private readonly List<DictionaryItem> _items = new List<DictionaryItem>();

        public int IndexOfName(string name) => _items.FindIndex(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase));
        public void Add(DictionaryItem item) => _items.Add(item);
        public int Count => _items.Count;
        public DictionaryItem this[string name] { get { int i = IndexOfName(name); return i < 0 ? null : _items[i]; } }
    }

    /// <summary>One generated page: the fragments on it, drawn with System.Drawing.</summary>
    public class Page
    {
        internal readonly List<RenderFragment> Fragments = new List<RenderFragment>();
        internal readonly C1PrintDocument Document;
        internal readonly long GenerationId;
        internal readonly bool Color;

        internal Page(C1PrintDocument doc, int index, double width, double height)
        {
            Document = doc;
            Index = index;
            WidthTwips = width;
            HeightTwips = height;
            GenerationId = doc.GenerationId;
            Color = doc.PageLayout.PageSettings.Color;
        }

        /// <summary>0-based number of the page in its document.</summary>
        public int Index { get; }
        public double WidthTwips { get; }
        public double HeightTwips { get; }

        internal string ReplaceTags(string s)
        {
            if (string.IsNullOrEmpty(s)) return s;
            string o = Document.TagOpenParen, c = Document.TagCloseParen;
            // Only the PageNo and PageCount tags are expanded here; other page tags that C1Preview
            // expands stay in the text as written.
            return s.Replace(o + "PageNo" + c, (Index + 1).ToString()).Replace(o + "PageCount" + c, Document.Pages.Count.ToString());
        }

        /// <summary>Draws the page at a resolution with its top-left corner at originPx.</summary>
        internal void Draw(Graphics g, float dpiX, float dpiY, PointF originPx)
        {
            g.PageUnit = GraphicsUnit.Pixel;
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
            using (var dc = new DrawContext { G = g, DpiX = dpiX, DpiY = dpiY, OX = originPx.X, OY = originPx.Y, Page = this, Params = new PageDrawParams(this), Mono = !Color })
                foreach (RenderFragment f in Fragments) f.RenderObject.DrawFragment(f, dc);
        }

        /// <summary>The page as a white bitmap at a resolution.</summary>
        internal Bitmap ToBitmap(float dpi)
        {
            var bmp = new Bitmap(Math.Max(1, (int)(WidthTwips * dpi / 1440)), Math.Max(1, (int)(HeightTwips * dpi / 1440)));
            bmp.SetResolution(dpi, dpi);
            using (Graphics g = Graphics.FromImage(bmp))
            {
                g.Clear(System.Drawing.Color.White);
                Draw(g, dpi, dpi, PointF.Empty);
            }
            return bmp;
        }

        /// <summary>Writes pages as one image per page: "name.png" gives name_1.png, name_2.png...</summary>
        internal static string[] Export(IList<Page> pages, string fileName)
        {
            string ext = Path.GetExtension(fileName).ToLowerInvariant();
            // Pages always become raster images here: an extension that names no image format,
            // such as .pdf, gives PNG files, where C1Preview exports to the document format that
            // the extension names.
            ImageFormat format = ext == ".bmp" ? ImageFormat.Bmp : ext == ".jpg" || ext == ".jpeg" ? ImageFormat.Jpeg : ext == ".gif" ? ImageFormat.Gif : ext == ".tif" || ext == ".tiff" ? ImageFormat.Tiff : ImageFormat.Png;
            if (format == ImageFormat.Png) ext = ".png";
            string dir = Path.GetDirectoryName(Path.GetFullPath(fileName));
            Directory.CreateDirectory(dir);
            var files = new string[pages.Count];
            for (int i = 0; i < pages.Count; i++)
            {
                files[i] = Path.Combine(dir, Path.GetFileNameWithoutExtension(fileName) + "_" + (i + 1) + ext);
                using (Bitmap bmp = pages[i].ToBitmap(150)) bmp.Save(files[i], format);
            }
            return files;
        }
    }

    /// <summary>A document: Body, page layout with header/footer, styles; Generate flows it into pages.</summary>
    public class C1PrintDocument : IDisposable
    {
        private static long s_generation;
        private readonly List<Page> _pages = new List<Page>();
        internal long GenerationId;

        public C1PrintDocument()
        {
            Body = new RenderArea { OwnerDocument = this };
            PageLayouts = new PageLayouts(this);
        }

        public Style Style { get; } = new Style();
        public RenderArea Body { get; }
        public PageLayouts PageLayouts { get; }
        public PageLayout PageLayout => PageLayouts.Default;
        public Dictionary Dictionary { get; } = new Dictionary();
        public bool AllowNonReflowableDocs { get; set; }
        public string TagOpenParen { get; set; } = "[";
        public string TagCloseParen { get; set; } = "]";
        public UnitTypeEnum ResolvedUnit { get; set; } = UnitTypeEnum.Inch;
        public UnitTypeEnum DefaultUnit { get; set; } = UnitTypeEnum.Inch;
        /// <summary>
        /// Nothing in this stub reads this flag, so the page settings stay as set; C1Preview takes
        /// the default page settings from the printer when it is true.
        /// </summary>
        public bool UsePrinterForDefaultPageSettings { get; set; }
        public MeasurementDeviceEnum MeasurementDevice { get; set; }
        public BusyStateEnum BusyState { get; private set; }
        public IList<Page> Pages => _pages.AsReadOnly();

        /// <summary>Lays the body out into pages, with header, footer and columns on each.</summary>
        public void Generate()
        {
            BusyState = BusyStateEnum.Generating;
            try
            {
                GenerationId = Interlocked.Increment(ref s_generation);
                _pages.Clear();
                C1PageSettings ps = PageLayout.PageSettings;
                double pw = ps.Width.ToTwips(DefaultUnit), ph = ps.Height.ToTwips(DefaultUnit);
                double l = ps.LeftMargin.ToTwips(DefaultUnit), t = ps.TopMargin.ToTwips(DefaultUnit);
                double w = pw - l - ps.RightMargin.ToTwips(DefaultUnit), bottom = ph - ps.BottomMargin.ToTwips(DefaultUnit);
                RenderObject header = PageLayout.PageHeader, footer = PageLayout.PageFooter;
                double hh = header?.OuterHeight(w) ?? 0, fh = footer?.OuterHeight(w) ?? 0;
                int cols = Math.Max(1, PageLayout.Columns.Count);
                // ColumnDef carries no width or spacing in this stub, so columns are always equal
                // with a fixed 360-twip gap, while C1Preview lets each column set its own.
                double gap = cols > 1 ? 360 : 0, cw = (w - gap * (cols - 1)) / cols;
                var p = new Paginator { ColXs = new double[cols] };
                for (int i = 0; i < cols; i++) p.ColXs[i] = l + i * (cw + gap);
                p.StartPage = () =>
                {
                    var page = new Page(this, _pages.Count, pw, ph);
                    _pages.Add(page);
                    bool firstPage = page.Index == 0;
                    p.Page = page;
                    p.Col = 0;
                    p.ColX = l;
                    p.Top = t;
                    p.Bottom = bottom;
                    if (PageLayout.Watermark != null) PlaceFixed(PageLayout.Watermark, page, l, t, w);
                    if (header != null && (!firstPage || PageLayouts.PrintHeaderOnFirstPage))
                    {
                        PlaceFixed(header, page, l, t, w);
                        p.Top += hh;
                    }
                    if (footer != null && (!firstPage || PageLayouts.PrintFooterOnFirstPage))
                    {
                        PlaceFixed(footer, page, l, bottom - fh, w);
                        p.Bottom -= fh;
                    }
                    p.Y = p.Top;
                };
                p.StartPage();
                foreach (RenderObject ro in Body.Children.List.ToArray()) ro.Place(p, 0, cw, f => f.Page.Fragments.Add(f));
            }
            finally
            {
                BusyState = BusyStateEnum.Finished;
            }
        }

        private static void PlaceFixed(RenderObject ro, Page page, double x, double y, double w)
        {
            var fp = new Paginator { Page = page, Y = y, Top = y, Bottom = double.MaxValue, ColX = x, Fixed = true };
            ro.Place(fp, 0, w, f => page.Fragments.Add(f));
        }

        /// <summary>Generates and writes one image per page (see Page.Export).</summary>
        public string[] Export(string fileName)
        {
            Generate();
            return Page.Export(Pages, fileName);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }

    public class C1MultiDocumentItem
    {
        internal C1MultiDocumentItem(C1PrintDocument doc)
        {
            if (doc.BusyState != BusyStateEnum.Finished) doc.Generate();
            Document = doc;
            Pages = new List<Page>(doc.Pages);
        }

        public C1PrintDocument Document { get; }
        internal readonly List<Page> Pages;
    }

    public class C1MultiDocumentItemCollection
    {
        private readonly List<C1MultiDocumentItem> _items = new List<C1MultiDocumentItem>();

        /// <summary>Generates the document now, so the caller may dispose it afterwards.</summary>
        public C1MultiDocumentItem Add(C1PrintDocument doc) { var i = new C1MultiDocumentItem(doc); _items.Add(i); return i; }
        public C1MultiDocumentItem Insert(int index, C1PrintDocument doc) { var i = new C1MultiDocumentItem(doc); _items.Insert(Math.Min(Math.Max(0, index), _items.Count), i); return i; }
        public int Count => _items.Count;
        public C1MultiDocumentItem this[int index] => _items[index];
        internal List<C1MultiDocumentItem> List => _items;
    }

    /// <summary>Several documents shown, printed and exported as one run of pages.</summary>
    public class C1MultiDocument : IDisposable
    {
        public C1MultiDocumentItemCollection Items { get; } = new C1MultiDocumentItemCollection();
        public bool DoEvents { get; set; }
        public BusyStateEnum BusyState { get; private set; }
        public StorageType Storage { get; private set; }

        /// <summary>
        /// Only stores the value: this stub keeps every page in memory whatever storage is chosen,
        /// where C1Preview keeps them in the storage named.
        /// </summary>
        public void SetStorage(StorageType storage) => Storage = storage;

        public IList<Page> Pages
        {
            get
            {
                var all = new List<Page>();
                foreach (C1MultiDocumentItem i in Items.List) all.AddRange(i.Pages);
                return all.AsReadOnly();
            }
        }

        public string[] Export(string fileName) => Page.Export(Pages, fileName);

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) { }
    }
}
