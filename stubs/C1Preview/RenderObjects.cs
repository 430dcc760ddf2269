// Stand-in for ComponentOne's C1Preview (C1.C1Preview): render objects, their fragments, measuring, flowing into pages and drawing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text.RegularExpressions;

namespace C1.C1Preview
{
    internal struct Edges
    {
        public double L, T, R, B;
        public double H => L + R;
        public double V => T + B;
    }

    /// <summary>Text measuring in twips through a pixel-unit Graphics.</summary>
    internal static class Measure
    {
        private static readonly Bitmap s_bmp = new Bitmap(1, 1);
        private static readonly Graphics s_g = CreateGraphics();
        internal static readonly StringFormat Format = CreateFormat();

        private static Graphics CreateGraphics()
        {
            Graphics g = Graphics.FromImage(s_bmp);
            g.PageUnit = GraphicsUnit.Pixel;
            return g;
        }

        private static StringFormat CreateFormat()
        {
            var f = new StringFormat(StringFormat.GenericTypographic);
            f.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces | StringFormatFlags.NoWrap;
            return f;
        }

        internal static double TextWidth(string s, Font font)
        {
            if (string.IsNullOrEmpty(s)) return 0;
            lock (s_g) return s_g.MeasureString(s, font, PointF.Empty, Format).Width * 1440.0 / s_g.DpiX;
        }

        internal static double LineHeight(Font font)
        {
            lock (s_g) return font.GetHeight(s_g) * 1440.0 / s_g.DpiY;
        }
    }

    /// <summary>Where drawing goes: a Graphics in pixels at a resolution, with the page origin.</summary>
    internal sealed class DrawContext : IDisposable
    {
        private readonly Dictionary<Font, Font> _fonts = new Dictionary<Font, Font>();
        internal Graphics G;
        internal float DpiX, DpiY, OX, OY;
        internal Page Page;
        internal PageDrawParams Params;
        internal bool Mono;

        internal float PX(double tw) => OX + (float)(tw * DpiX / 1440.0);
        internal float PY(double tw) => OY + (float)(tw * DpiY / 1440.0);
        internal float LX(double tw) => (float)(tw * DpiX / 1440.0);
        internal float LY(double tw) => (float)(tw * DpiY / 1440.0);
        internal RectangleF Rect(double x, double y, double w, double h) => new RectangleF(PX(x), PY(y), LX(w), LY(h));

        internal Color C(Color c)
        {
            if (!Mono || c.A == 0) return c;
            int v = (int)(c.R * 0.3 + c.G * 0.59 + c.B * 0.11);
            return Color.FromArgb(c.A, v, v, v);
        }

        /// <summary>The font sized in pixels for this resolution.</summary>
        internal Font PixelFont(Font f)
        {
            if (!_fonts.TryGetValue(f, out Font pf))
            {
                pf = new Font(f.FontFamily, (float)(f.SizeInPoints * DpiY / 72.0), f.Style, GraphicsUnit.Pixel);
                _fonts[f] = pf;
            }
            return pf;
        }

        public void Dispose()
        {
            foreach (Font f in _fonts.Values) f.Dispose();
            _fonts.Clear();
        }
    }

    /// <summary>Flows objects down the body of pages and page columns.</summary>
    internal sealed class Paginator
    {
        internal Page Page;
        internal double Y, Top, Bottom, ColX;
        internal bool Fixed;
        internal Action StartPage;
        internal double[] ColXs = { 0 };
        internal int Col;

        internal double Remaining => Bottom - Y;
        internal bool AtTop => Y <= Top + 0.5;

        internal void Break()
        {
            if (Fixed) return;
            if (Col + 1 < ColXs.Length)
            {
                Col++;
                ColX = ColXs[Col];
                Y = Top;
            }
            else StartPage();
        }
    }

    /// <summary>The piece of a render object that lies on one page.</summary>
    public class RenderFragment
    {
        internal Page Page;
        internal double X, Y, W, H;
        internal int First, Count;
        internal bool IsFirst = true, IsLast = true;
        internal object Data;

        internal RenderFragment(RenderObject ro, Page page)
        {
            RenderObject = ro;
            Page = page;
            if (ro.GenerationId != page.GenerationId)
            {
                ro.Fragments.Clear();
                ro.GenerationId = page.GenerationId;
            }
            IndexInRenderObject = ro.Fragments.Count;
            ro.Fragments.Add(this);
        }

        public RenderObject RenderObject { get; }
        public RenderFragment Parent { get; private set; }
        public List<RenderFragment> Children { get; } = new List<RenderFragment>();
        public int IndexInParent { get; private set; }
        public int IndexInRenderObject { get; }

        internal void AddChild(RenderFragment child)
        {
            child.Parent = this;
            child.IndexInParent = Children.Count;
            Children.Add(child);
        }
    }

    public class RenderTableFragment : RenderFragment
    {
        internal RenderTableFragment(RenderTable table, Page page) : base(table, page) { }
        public new RenderTable RenderObject => (RenderTable)base.RenderObject;
        internal int HeaderRows, FooterRows;
        internal object Rows;
        public int RowCount => Count;
        public int TopHeaderRowCount => HeaderRows;
        public int BottomFooterRowCount => FooterRows;
    }

    /// <summary>Base of everything that can be put in a document.</summary>
    public class RenderObject
    {
        internal C1PrintDocument OwnerDocument;
        internal long GenerationId = -1;

        public RenderObject()
        {
            Style = new Style { Containers = ContainerStyles };
        }

        public Style Style { get; }
        public object UserData { get; set; }
        public RenderObject Parent { get; internal set; }
        public TableCell TableCell { get; internal set; }
        public List<RenderFragment> Fragments { get; } = new List<RenderFragment>();
        /// <summary>Page: the object starts a new page (honoured by the objects that this base places).</summary>
        public BreakEnum BreakBefore { get; set; }

        public C1PrintDocument Document
        {
            get
            {
                for (RenderObject o = this; o != null; o = o.Parent)
                    if (o.OwnerDocument != null) return o.OwnerDocument;
                return null;
            }
        }

        private IEnumerable<Style> ContainerStyles()
        {
            if (TableCell != null) yield return TableCell.Style;
            else if (Parent != null) yield return Parent.Style;
            else if (Document != null) yield return Document.Style;
        }

        internal UnitTypeEnum DefUnit => Document?.DefaultUnit ?? UnitTypeEnum.Inch;
        internal double Tw(Unit u) => u.ToTwips(DefUnit);

        internal Edges SpacingEdges
        {
            get
            {
                Offsets s = Style.Spacing;
                return new Edges { L = Tw(s.Left), T = Tw(s.Top), R = Tw(s.Right), B = Tw(s.Bottom) };
            }
        }

        internal Edges InnerEdges
        {
            get
            {
                Offsets p = Style.Padding;
                Borders b = Style.Borders;
                return new Edges
                {
                    L = Tw(p.Left) + LineTw(b.Left), T = Tw(p.Top) + LineTw(b.Top),
                    R = Tw(p.Right) + LineTw(b.Right), B = Tw(p.Bottom) + LineTw(b.Bottom)
                };
            }
        }

        private double LineTw(LineDef l) => l == null ? 0 : Tw(l.Width);

        /// <summary>Height of the content alone at a content width (twips).</summary>
        internal virtual double ContentHeight(double width) => 0;
        /// <summary>Width the content takes unwrapped (twips).</summary>
        internal virtual double ContentNaturalWidth() => 0;

        internal double OuterHeight(double width)
        {
            Edges s = SpacingEdges, i = InnerEdges;
            return s.V + i.V + ContentHeight(width - s.H - i.H);
        }

        /// <summary>Measures this object, which must be in a document, in the document's ResolvedUnit.</summary>
        public SizeD CalcSize(Unit width, Unit height)
        {
            C1PrintDocument doc = Document;
            if (doc == null) throw new InvalidOperationException("The object must be in a document to be measured.");
            Edges s = SpacingEdges, i = InnerEdges;
            double w = width.IsAuto ? ContentNaturalWidth() + s.H + i.H : Tw(width);
            double h = height.IsAuto ? OuterHeight(w) : Tw(height);
            double per = Unit.TwipsPer(doc.ResolvedUnit);
            return new SizeD(w / per, h / per);
        }

        internal RenderFragment NewFragment(Paginator p, double dx, double width, double height)
        {
            Edges s = SpacingEdges;
            var f = this is RenderTable t ? new RenderTableFragment(t, p.Page) : new RenderFragment(this, p.Page);
            f.X = p.ColX + dx + s.L;
            f.Y = p.Y + s.T;
            f.W = width - s.H;
            f.H = height - s.V;
            return f;
        }

        /// <summary>Puts this object on the current page (moving on when it does not fit) at dx from the column.</summary>
        internal virtual void Place(Paginator p, double dx, double width, Action<RenderFragment> attach)
        {
            double h = OuterHeight(width);
            if ((h > p.Remaining || BreakBefore == BreakEnum.Page) && !p.AtTop) p.Break();
            attach(NewFragment(p, dx, width, h));
            p.Y += h;
        }

        internal void DrawFragment(RenderFragment f, DrawContext dc)
        {
            Color back = Style.BackColor;
            if (back.A > 0) using (var b = new SolidBrush(dc.C(back))) dc.G.FillRectangle(b, dc.Rect(f.X, f.Y, f.W, f.H));
            Borders bd = Style.Borders;
            if (f.IsFirst) DrawLine(dc, bd.Top, f.X, f.Y, f.X + f.W, f.Y);
            if (f.IsLast) DrawLine(dc, bd.Bottom, f.X, f.Y + f.H, f.X + f.W, f.Y + f.H);
            DrawLine(dc, bd.Left, f.X, f.Y, f.X, f.Y + f.H);
            DrawLine(dc, bd.Right, f.X + f.W, f.Y, f.X + f.W, f.Y + f.H);
            Edges i = InnerEdges;
            DrawContent(f, dc, f.X + i.L, f.Y + (f.IsFirst ? i.T : 0), f.W - i.H);
            foreach (RenderFragment c in f.Children) c.RenderObject.DrawFragment(c, dc);
        }

        private void DrawLine(DrawContext dc, LineDef l, double x1, double y1, double x2, double y2)
        {
            if (l == null) return;
            using (var pen = new Pen(dc.C(l.Color), Math.Max(1f, dc.LX(Tw(l.Width)))))
                dc.G.DrawLine(pen, dc.PX(x1), dc.PY(y1), dc.PX(x2), dc.PY(y2));
        }

        internal virtual void DrawContent(RenderFragment f, DrawContext dc, double x, double y, double width) { }
    }

    /// <summary>A piece of text in one style.</summary>
    public class ParagraphText
    {
        internal ParagraphText(string text, Style style) { Text = text; Style = style; }
        public string Text { get; set; }
        public Style Style { get; }
    }

    /// <summary>Text, wrapped to its width, split between pages by lines.</summary>
    public class RenderText : RenderObject
    {
        private static readonly Regex s_words = new Regex(@"\S+\s*|\s+");

        public RenderText() { }
        public RenderText(string text) { Text = text; }
        public RenderText(string text, Style style) { Text = text; Style.Parent = style; }

        public RenderText(string text, Font font)
        {
            Text = text;
            Style.FontName = font.Name;
            Style.FontSize = font.SizeInPoints;
            Style.FontBold = font.Bold;
            Style.FontItalic = font.Italic;
            Style.FontUnderline = font.Underline;
        }

        public string Text { get; set; } = "";

        /// <summary>The styled pieces of the text, in order.</summary>
        internal virtual List<ParagraphText> Runs() => new List<ParagraphText> { new ParagraphText(Text ?? "", Style) };

        internal double LineHeight(List<ParagraphText> line)
        {
            double h = 0;
            foreach (ParagraphText r in line) h = Math.Max(h, Measure.LineHeight(r.Style.Font));
            return h > 0 ? h : Measure.LineHeight(Style.Font);
        }

        private static double Width(List<ParagraphText> line)
        {
            double w = 0;
            foreach (ParagraphText r in line) w += Measure.TextWidth(r.Text, r.Style.Font);
            return w;
        }

        /// <summary>The text broken into lines of styled pieces, wrapped at words to width (0: no wrap).</summary>
        internal List<List<ParagraphText>> Lines(double width)
        {
            var lines = new List<List<ParagraphText>>();
            bool wrap = Style.WordWrap && Style.TextAngle == 0 && width > 0;
            var cur = new List<ParagraphText>();
            double curW = 0;
            foreach (ParagraphText run in Runs())
            {
                string[] parts = (run.Text ?? "").Replace("\r\n", "\n").Split('\n');
                for (int i = 0; i < parts.Length; i++)
                {
                    if (i > 0) { lines.Add(cur); cur = new List<ParagraphText>(); curW = 0; }
                    Font font = run.Style.Font;
                    foreach (Match m in s_words.Matches(parts[i]))
                    {
                        string token = m.Value;
                        double tw = Measure.TextWidth(token, font);
                        if (wrap && curW + tw > width && cur.Count > 0) { lines.Add(cur); cur = new List<ParagraphText>(); curW = 0; }
                        while (wrap && token.Length > 1 && tw > width)
                        {
                            int n = token.Length - 1;
                            while (n > 1 && Measure.TextWidth(token.Substring(0, n), font) > width) n--;
                            lines.Add(new List<ParagraphText> { new ParagraphText(token.Substring(0, n), run.Style) });
                            token = token.Substring(n);
                            tw = Measure.TextWidth(token, font);
                        }
                        cur.Add(new ParagraphText(token, run.Style));
                        curW += tw;
                    }
                }
            }
            lines.Add(cur);
            for (int i = 0; i < lines.Count; i++) lines[i] = Join(lines[i]);
            return lines;
        }

        /// <summary>Neighbouring pieces in the same style made one.</summary>
        private static List<ParagraphText> Join(List<ParagraphText> line)
        {
            var joined = new List<ParagraphText>();
            foreach (ParagraphText r in line)
                if (joined.Count > 0 && ReferenceEquals(joined[joined.Count - 1].Style, r.Style)) joined[joined.Count - 1].Text += r.Text;
                else joined.Add(new ParagraphText(r.Text, r.Style));
            return joined;
        }

        internal double NaturalTextWidth()
        {
            double w = 0;
            foreach (List<ParagraphText> l in Lines(0)) w = Math.Max(w, Width(l));
            return w;
        }

        private double Height(List<List<ParagraphText>> lines, int from, int count)
        {
            double h = 0;
            for (int i = from; i < from + count; i++) h += LineHeight(lines[i]);
            return h;
        }

        internal override double ContentNaturalWidth() => Style.TextAngle != 0 ? LineHeight(Runs()) : NaturalTextWidth();

        internal override double ContentHeight(double width)
        {
            if (Style.TextAngle != 0) return NaturalTextWidth();
            List<List<ParagraphText>> lines = Lines(width);
            return Height(lines, 0, lines.Count);
        }

        internal override void Place(Paginator p, double dx, double width, Action<RenderFragment> attach)
        {
            if (Style.TextAngle != 0) { base.Place(p, dx, width, attach); return; }
            Edges s = SpacingEdges, i = InnerEdges;
            List<List<ParagraphText>> lines = Lines(width - s.H - i.H);
            int idx = 0;
            bool first = true;
            while (true)
            {
                double top = first ? s.T + i.T : 0, bottom = i.B + s.B;
                int rest = lines.Count - idx;
                double restH = Height(lines, idx, rest);
                if (top + restH + bottom <= p.Remaining || (p.AtTop && top + restH <= p.Remaining) || (p.AtTop && rest == 1))
                {
                    Add(p, dx, width, attach, lines, idx, rest, first, true, top + restH + bottom);
                    return;
                }
                int n = 0;
                double h = top;
                while (n < rest && h + LineHeight(lines[idx + n]) <= p.Remaining) h += LineHeight(lines[idx + n++]);
                if (n == 0)
                {
                    if (!p.AtTop) { p.Break(); continue; }
                    h += LineHeight(lines[idx]);
                    n = 1;
                }
                Add(p, dx, width, attach, lines, idx, n, first, false, h);
                idx += n;
                first = false;
                p.Break();
            }
        }

        private void Add(Paginator p, double dx, double width, Action<RenderFragment> attach, List<List<ParagraphText>> lines, int idx, int n, bool first, bool last, double height)
        {
            Edges s = SpacingEdges;
            RenderFragment f = NewFragment(p, dx, width, height);
            f.Y = p.Y + (first ? s.T : 0);
            f.H = height - (first ? s.T : 0) - (last ? s.B : 0);
            f.First = idx;
            f.Count = n;
            f.IsFirst = first;
            f.IsLast = last;
            f.Data = lines;
            attach(f);
            p.Y += height;
        }

        internal override void DrawContent(RenderFragment f, DrawContext dc, double x, double y, double width)
        {
            if (Style.TextAngle != 0)
            {
                using (var brush = new SolidBrush(dc.C(Style.TextColor)))
                {
                    var state = dc.G.Save();
                    dc.G.TranslateTransform(dc.PX(x), dc.PY(y + NaturalTextWidth()));
                    dc.G.RotateTransform(-Style.TextAngle);
                    dc.G.DrawString(f.Page.ReplaceTags(Text), dc.PixelFont(Style.Font), brush, 0, 0, Measure.Format);
                    dc.G.Restore(state);
                }
                return;
            }
            var lines = (List<List<ParagraphText>>)f.Data ?? Lines(width);
            int count = f.Data == null ? lines.Count : f.Count;
            for (int k = 0; k < count; k++)
            {
                var line = new List<ParagraphText>();
                foreach (ParagraphText r in lines[f.First + k]) line.Add(new ParagraphText(f.Page.ReplaceTags(r.Text), r.Style));
                double lx = x, lh = LineHeight(line);
                AlignHorzEnum a = Style.TextAlignHorz;
                if (a == AlignHorzEnum.Right) lx += width - Width(line);
                else if (a == AlignHorzEnum.Center) lx += (width - Width(line)) / 2;
                foreach (ParagraphText r in line)
                {
                    double w = Measure.TextWidth(r.Text, r.Style.Font);
                    if (!ReferenceEquals(r.Style, Style) && r.Style.BackColor.A > 0)
                        using (var back = new SolidBrush(dc.C(r.Style.BackColor))) dc.G.FillRectangle(back, dc.Rect(lx, y, w, lh));
                    using (var brush = new SolidBrush(dc.C(r.Style.TextColor)))
                        dc.G.DrawString(r.Text, dc.PixelFont(r.Style.Font), brush, dc.PX(lx), dc.PY(y + lh - Measure.LineHeight(r.Style.Font)), Measure.Format);
                    lx += w;
                }
                y += lh;
            }
        }
    }

    /// <summary>A paragraph: pieces of text each in its own style (Content), in the paragraph's style.</summary>
    public class RenderParagraph : RenderText
    {
        public RenderParagraph(Style style)
        {
            Style.Parent = style;
            Content = new ParagraphContent(this);
        }

        public ParagraphContent Content { get; }

        internal override List<ParagraphText> Runs() => Content.List.Count == 0 ? base.Runs() : Content.List;
    }

    public class ParagraphContent
    {
        private readonly RenderParagraph _owner;
        internal readonly List<ParagraphText> List = new List<ParagraphText>();
        internal ParagraphContent(RenderParagraph owner) { _owner = owner; }

        /// <summary>Adds a piece of text; attributes its style does not set come from the paragraph.</summary>
        public ParagraphText AddText(string text, Style style)
        {
            var s = new Style { Parent = style, Containers = () => new[] { _owner.Style } };
            var t = new ParagraphText(text, s);
            List.Add(t);
            return t;
        }

        public int Count => List.Count;
    }

    public class RenderObjectCollection
    {
        private readonly RenderObject _owner;
        private readonly List<RenderObject> _list = new List<RenderObject>();
        internal RenderObjectCollection(RenderObject owner) { _owner = owner; }

        public int Add(RenderObject ro)
        {
            ro.Parent = _owner;
            _list.Add(ro);
            return _list.Count - 1;
        }

        public void Remove(RenderObject ro)
        {
            if (_list.Remove(ro)) ro.Parent = null;
        }

        public int Count => _list.Count;
        public RenderObject this[int index] => _list[index];
        internal List<RenderObject> List => _list;
    }

    /// <summary>A container whose children stack one under the other.</summary>
    public class RenderArea : RenderObject
    {
        public RenderArea() { Children = new RenderObjectCollection(this); }
        public RenderObjectCollection Children { get; }

        internal override double ContentHeight(double width)
        {
            double h = 0;
            foreach (RenderObject c in Children.List) h += c.OuterHeight(width);
            return h;
        }

        internal override double ContentNaturalWidth()
        {
            double w = 0;
            foreach (RenderObject c in Children.List) w = Math.Max(w, c.ContentNaturalWidth() + c.SpacingEdges.H + c.InnerEdges.H);
            return w;
        }

        internal override void Place(Paginator p, double dx, double width, Action<RenderFragment> attach)
        {
            Edges s = SpacingEdges, i = InnerEdges;
            RenderFragment area = null;
            Action<RenderFragment> attachChild = f =>
            {
                if (area == null || area.Page != f.Page)
                {
                    area = NewFragment(p, dx, width, s.V);
                    area.Y = f.Y - i.T;
                    area.H = 0;
                    attach(area);
                }
                area.AddChild(f);
                area.H = Math.Max(area.H, f.Y + f.H + f.RenderObject.SpacingEdges.B + i.B - area.Y);
            };
            p.Y += s.T + i.T;
            foreach (RenderObject c in Children.List.ToArray()) c.Place(p, dx + s.L + i.L, width - s.H - i.H, attachChild);
            p.Y += i.B + s.B;
        }
    }

    /// <summary>An object with no content, such as a page break.</summary>
    public class RenderEmpty : RenderObject { }

    /// <summary>A picture at its own size, scaled down to the width it gets.</summary>
    public class RenderImage : RenderObject
    {
        public RenderImage(Image image) { Image = image; }
        public Image Image { get; set; }

        internal override double ContentNaturalWidth() => Image == null ? 0 : Image.Width * 1440.0 / Image.HorizontalResolution;
        private double Scale(double width) => Image == null ? 0 : Math.Min(1, width / ContentNaturalWidth());
        internal override double ContentHeight(double width) => Image == null ? 0 : Image.Height * 1440.0 / Image.VerticalResolution * Scale(width);

        internal override void DrawContent(RenderFragment f, DrawContext dc, double x, double y, double width)
        {
            if (Image == null) return;
            double w = ContentNaturalWidth() * Scale(width);
            double dx = Style.TextAlignHorz == AlignHorzEnum.Center ? (width - w) / 2 : Style.TextAlignHorz == AlignHorzEnum.Right ? width - w : 0;
            dc.G.DrawImage(Image, dc.Rect(x + dx, y, w, ContentHeight(width)));
        }
    }

    /// <summary>A shape drawn by DrawShape over its whole area (in a table cell: the cell).</summary>
    public class RenderShapeBase : RenderObject
    {
        protected struct ShapeParams
        {
            /// <summary>The fragment being drawn.</summary>
            public object Context;
        }

        protected virtual void DrawShape(Graphics g, Rectangle drawBoundsPx, ShapeParams shapeParams, PageDrawParams pdp) { }

        internal override void DrawContent(RenderFragment f, DrawContext dc, double x, double y, double width)
        {
            var r = Rectangle.Round(dc.Rect(f.X, f.Y, f.W, f.H));
            DrawShape(dc.G, r, new ShapeParams { Context = f }, dc.Params);
        }
    }

    public class RenderRectangle : RenderShapeBase
    {
        protected override void DrawShape(Graphics g, Rectangle drawBoundsPx, ShapeParams shapeParams, PageDrawParams pdp)
        {
            // The outline is always a 1-pixel pen in Style.TextColor with no fill in this stub,
            // where C1Preview draws shapes with the shape line and fill of their style.
            using (var pen = new Pen(Style.TextColor)) g.DrawRectangle(pen, drawBoundsPx);
        }
    }

    /// <summary>Marks a place in a document by name.</summary>
    public class C1Anchor
    {
        public C1Anchor(string name) { Name = name; }
        public string Name { get; }
    }

    /// <summary>A table of contents: one line per item, with the page its target starts on.</summary>
    public class RenderToc : RenderArea
    {
        public RenderTocItem AddItem(string text, RenderObject target, int level)
        {
            var item = new RenderTocItem(text, target);
            item.Style.Padding.Left = new Unit(Math.Max(0, level - 1) * 0.25, UnitTypeEnum.Inch);
            Children.Add(item);
            return item;
        }
    }

    public class RenderTocItem : RenderText
    {
        internal RenderTocItem(string text, RenderObject target) : base(text) { Target = target; }
        public RenderObject Target { get; }

        internal override void DrawContent(RenderFragment f, DrawContext dc, double x, double y, double width)
        {
            base.DrawContent(f, dc, x, y, width);
            if (Target == null || Target.Fragments.Count == 0) return;
            string page = (Target.Fragments[0].Page.Index + 1).ToString();
            Font font = Style.Font;
            using (var brush = new SolidBrush(dc.C(Style.TextColor)))
                dc.G.DrawString(page, dc.PixelFont(font), brush, dc.PX(x + width - Measure.TextWidth(page, font)), dc.PY(y), Measure.Format);
        }
    }
}
