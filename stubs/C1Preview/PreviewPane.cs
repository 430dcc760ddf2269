// Stand-in for ComponentOne's C1Preview (C1.Win.C1Preview): the WinForms preview pane, its zoom and layout enums, and printing.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;
using C1.C1Preview;

namespace C1.Win.C1Preview
{
    public enum ZoomModeEnum { ActualSize = 0, FullPage = 1, PageWidth = 2, TwoPages = 3, Custom = 4 }
    public enum PageLayoutEnum { Normal, Facing }

    /// <summary>
    /// Only None is defined in this stub, while the C1Preview enum has a flag for each action of
    /// the pane.
    /// </summary>
    [Flags]
    public enum C1PreviewActionFlags { None = 0 }

    /// <summary>
    /// Shows the pages of a C1PrintDocument or C1MultiDocument: one page (two when facing or
    /// zoomed to two pages), or all of them one under the other when Continuous.
    /// </summary>
    public class C1PreviewPane : ScrollableControl, INotifyPropertyChanged
    {
        private const int Gap = 10;
        private object _document;
        private IList<Page> _pages = new List<Page>();
        private int _startPageIdx;
        private ZoomModeEnum _zoomMode = ZoomModeEnum.FullPage;
        private float _zoomFactor = 1f;
        private bool _continuous, _busy;
        private PageLayoutEnum _pageLayout = PageLayoutEnum.Normal;

        public C1PreviewPane()
        {
            DoubleBuffered = true;
            AutoScroll = true;
            BackColor = SystemColors.AppWorkspace;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        /// <summary>A C1PrintDocument (generated here) or a C1MultiDocument, or Nothing.</summary>
        public object Document
        {
            get => _document;
            set
            {
                _document = value;
                Busy = true;
                try
                {
                    if (value is C1PrintDocument doc)
                    {
                        doc.Generate();
                        _pages = doc.Pages;
                    }
                    else if (value is C1MultiDocument multi) _pages = multi.Pages;
                    else _pages = new List<Page>();
                }
                finally
                {
                    Busy = false;
                }
                _startPageIdx = 0;
                OnPropertyChanged("Pages");
                UpdateLayout();
            }
        }

        public IList<Page> Pages => _pages;

        public bool Busy
        {
            get => _busy;
            private set { if (_busy != value) { _busy = value; OnPropertyChanged("Busy"); } }
        }

        public int StartPageIdx
        {
            get => _startPageIdx;
            set
            {
                int v = Math.Max(0, Math.Min(value, _pages.Count - 1));
                if (v == _startPageIdx) return;
                _startPageIdx = v;
                if (_continuous) AutoScrollPosition = new Point(-AutoScrollPosition.X, RowTop(v / PerRow));
                OnPropertyChanged("StartPageIdx");
                Invalidate();
            }
        }

        public ZoomModeEnum ZoomMode
        {
            get => _zoomMode;
            set { _zoomMode = value; OnPropertyChanged("ZoomMode"); UpdateLayout(); }
        }

        /// <summary>The zoom in use; setting it takes effect in ZoomModeEnum.Custom.</summary>
        public float ZoomFactor
        {
            get => EffectiveZoom();
            set { _zoomFactor = value > 0 ? value : 1f; OnPropertyChanged("ZoomFactor"); UpdateLayout(); }
        }

        public bool Continuous
        {
            get => _continuous;
            set { _continuous = value; OnPropertyChanged("Continuous"); UpdateLayout(); }
        }

        public PageLayoutEnum PageLayout
        {
            get => _pageLayout;
            set { _pageLayout = value; OnPropertyChanged("PageLayout"); UpdateLayout(); }
        }

        /// <summary>Used by Print when set (for instance a PreviewPrintController).</summary>
        public PrintController PrintController { get; set; }

        public bool DoScrollTop() => Go(0);
        public bool DoScrollBottom() => Go(_pages.Count - 1);
        public bool DoGoNextPage() => Go(_startPageIdx + PerRow);
        public bool DoGoPreviousPage() => Go(_startPageIdx - PerRow);

        private bool Go(int index)
        {
            if (_pages.Count == 0 || index < 0 || index >= _pages.Count || index == _startPageIdx) return false;
            StartPageIdx = index;
            return true;
        }

        private int PerRow => _pageLayout == PageLayoutEnum.Facing || _zoomMode == ZoomModeEnum.TwoPages ? 2 : 1;

        private SizeF PageSize96(Page p) => new SizeF((float)(p.WidthTwips / 15.0), (float)(p.HeightTwips / 15.0));

        private float EffectiveZoom()
        {
            if (_pages.Count == 0) return _zoomMode == ZoomModeEnum.Custom ? _zoomFactor : 1f;
            SizeF s = PageSize96(_pages[Math.Min(_startPageIdx, _pages.Count - 1)]);
            float cw = Math.Max(1, ClientSize.Width - 2 * Gap - SystemInformation.VerticalScrollBarWidth), ch = Math.Max(1, ClientSize.Height - 2 * Gap);
            switch (_zoomMode)
            {
                case ZoomModeEnum.ActualSize: return 1f;
                case ZoomModeEnum.FullPage: return Math.Min(cw / s.Width, ch / s.Height);
                case ZoomModeEnum.PageWidth: return cw / s.Width;
                case ZoomModeEnum.TwoPages: return Math.Min((cw - Gap) / (2 * s.Width), ch / s.Height);
                default: return _zoomFactor;
            }
        }

        private int RowTop(int row)
        {
            int y = Gap;
            float z = EffectiveZoom();
            for (int r = 0; r < row; r++) y += (int)(PageSize96(_pages[r * PerRow]).Height * z) + Gap;
            return y;
        }

        private void UpdateLayout()
        {
            float z = EffectiveZoom();
            int w = 0, rows = _continuous ? (_pages.Count + PerRow - 1) / PerRow : 1;
            foreach (Page p in _pages) w = Math.Max(w, (int)(PageSize96(p).Width * z));
            AutoScrollMinSize = _pages.Count == 0 ? Size.Empty : new Size(w * PerRow + Gap * (PerRow + 1), RowTop(rows));
            Invalidate();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            UpdateLayout();
        }

        protected override void OnScroll(ScrollEventArgs se)
        {
            base.OnScroll(se);
            if (_continuous && _pages.Count > 0)
            {
                int row = 0, top = -AutoScrollPosition.Y;
                while ((row + 1) * PerRow < _pages.Count && RowTop(row + 1) <= top + Gap) row++;
                if (_startPageIdx != row * PerRow) { _startPageIdx = row * PerRow; OnPropertyChanged("StartPageIdx"); }
            }
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (_pages.Count == 0) return;
            float z = EffectiveZoom(), dpi = 96f * z;
            int first = _continuous ? 0 : _startPageIdx / PerRow * PerRow;
            int last = _continuous ? _pages.Count - 1 : Math.Min(_pages.Count - 1, first + PerRow - 1);
            for (int i = first; i <= last; i++)
            {
                int row = i / PerRow - (_continuous ? 0 : first / PerRow);
                SizeF s = PageSize96(_pages[i]);
                var r = new Rectangle(AutoScrollPosition.X + Gap + (i % PerRow) * ((int)(s.Width * z) + Gap), AutoScrollPosition.Y + RowTop(row), (int)(s.Width * z), (int)(s.Height * z));
                if (!r.IntersectsWith(e.ClipRectangle)) continue;
                e.Graphics.FillRectangle(Brushes.White, r);
                e.Graphics.DrawRectangle(Pens.Black, r);
                var state = e.Graphics.Save();
                e.Graphics.SetClip(r);
                _pages[i].Draw(e.Graphics, dpi, dpi, r.Location);
                e.Graphics.Restore(state);
            }
        }

        /// <summary>Prints every page through a System.Drawing.Printing.PrintDocument.</summary>
        public void Print(PrinterSettings settings)
        {
            if (_pages.Count == 0) return;
            using (var pd = new PrintDocument())
            {
                if (settings != null) pd.PrinterSettings = settings;
                if (PrintController != null) pd.PrintController = PrintController;
                int next = 0;
                pd.QueryPageSettings += (s, e) => e.PageSettings.Landscape = _pages[next].WidthTwips > _pages[next].HeightTwips;
                pd.PrintPage += (s, e) =>
                {
                    Page page = _pages[next++];
                    var state = e.Graphics.Save();
                    e.Graphics.PageUnit = GraphicsUnit.Pixel;
                    page.Draw(e.Graphics, e.Graphics.DpiX, e.Graphics.DpiY, PointF.Empty);
                    e.Graphics.Restore(state);
                    e.HasMorePages = next < _pages.Count;
                };
                pd.Print();
            }
        }

        /// <summary>Writes one image per page (see C1PrintDocument.Export).</summary>
        public string[] Export(string fileName) => Page.Export(_pages, fileName);
    }
}
