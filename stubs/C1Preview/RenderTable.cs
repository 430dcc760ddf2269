// Stand-in for ComponentOne's C1Preview (C1.C1Preview.RenderTable): tables whose rows, columns and cells grow when written past the end.
using System;
using System.Collections.Generic;

namespace C1.C1Preview
{
    public class TableCell
    {
        private RenderObject _ro;
        internal readonly TableRow RowObject;
        private readonly int _col;

        internal TableCell(TableRow row, int col)
        {
            RowObject = row;
            _col = col;
            CellStyle = new Style { Containers = CellContainers };
            Style = new Style { Containers = () => new[] { CellStyle } };
        }

        private IEnumerable<Style> CellContainers()
        {
            RenderTable t = RowObject.Table;
            int r = Row;
            yield return RowObject.Style;
            foreach (TableVectorGroup g in t.RowGroups.List)
                if (r >= g.Start && r < g.Start + g.Count) yield return g.Style;
            yield return t.Cols[_col].Style;
            yield return t.Style;
        }

        public int Row => RowObject.Index;
        public int Col => _col;
        public int SpanRows
        {
            get => _spanRows;
            set { _spanRows = value; RowObject.Table.MaxSpanRows = Math.Max(RowObject.Table.MaxSpanRows, value); }
        }
        private int _spanRows = 1;
        public int SpanCols { get; set; } = 1;
        /// <summary>Style of the cell's content.</summary>
        public Style Style { get; }
        /// <summary>Style of the cell itself (its background).</summary>
        public Style CellStyle { get; }

        public RenderObject RenderObject
        {
            get => _ro;
            set
            {
                if (_ro != null) { _ro.Parent = null; _ro.TableCell = null; }
                _ro = value;
                if (_ro != null) { _ro.Parent = RowObject.Table; _ro.TableCell = this; }
            }
        }

        /// <summary>Sets the content to a text.</summary>
        public string Text
        {
            get => (_ro as RenderText)?.Text;
            set => RenderObject = new RenderText(value);
        }
    }

    public class TableRow
    {
        internal readonly RenderTable Table;
        internal readonly Dictionary<int, TableCell> Cells = new Dictionary<int, TableCell>();
        internal int Index;
        internal TableRow(RenderTable table) { Table = table; }
        public Style Style { get; } = new Style();
        /// <summary>
        /// SplitBehavior is stored but never read, so in this stub a row that does not fit on a
        /// page always moves whole to the next page, while C1Preview can split a row's content
        /// across pages when its split behaviour allows it.
        /// </summary>
        public SplitBehaviorEnum SplitBehavior { get; set; } = SplitBehaviorEnum.SplitIfLarge;
        /// <summary>Page: the row starts a new page.</summary>
        public BreakEnum BreakBefore { get; set; }
    }

    public class TableCol
    {
        public Style Style { get; } = new Style();
        /// <summary>Auto: the column shares the width the sized columns leave.</summary>
        public Unit Width { get; set; } = Unit.Auto;
    }

    public class TableRowCollection
    {
        private readonly RenderTable _table;
        private readonly List<TableRow> _rows = new List<TableRow>();
        internal TableRowCollection(RenderTable table) { _table = table; }

        public int Count => _rows.Count;

        public TableRow this[int index]
        {
            get
            {
                while (_rows.Count <= index) _rows.Add(new TableRow(_table) { Index = _rows.Count });
                return _rows[index];
            }
        }

        /// <summary>Inserts empty rows; the rows and row groups from index on move down.</summary>
        public void Insert(int index, int count)
        {
            if (index < 0 || index > _rows.Count) throw new ArgumentOutOfRangeException(nameof(index));
            for (int i = 0; i < count; i++) _rows.Insert(index, new TableRow(_table));
            for (int i = index; i < _rows.Count; i++) _rows[i].Index = i;
            foreach (TableVectorGroup g in _table.RowGroups.List) if (g.Start >= index) g.Start += count;
        }
        internal List<TableRow> List => _rows;
    }

    public class TableColCollection
    {
        private readonly List<TableCol> _cols = new List<TableCol>();
        public int Count => _cols.Count;

        public TableCol this[int index]
        {
            get
            {
                while (_cols.Count <= index) _cols.Add(new TableCol());
                return _cols[index];
            }
        }
    }

    public class TableCellCollection
    {
        private readonly RenderTable _table;
        internal TableCellCollection(RenderTable table) { _table = table; }

        /// <summary>The cell at row, col; the table grows to hold it.</summary>
        public TableCell this[int row, int col]
        {
            get
            {
                TableRow r = _table.Rows[row];
                _ = _table.Cols[col];
                if (!r.Cells.TryGetValue(col, out TableCell c))
                {
                    c = new TableCell(r, col);
                    r.Cells[col] = c;
                }
                return c;
            }
        }

        /// <summary>The cell that covers row, col (a cell spanning over it first), or Nothing.</summary>
        public TableCell FindCell(int row, int col)
        {
            List<TableRow> rows = _table.Rows.List;
            if (row < 0 || row >= rows.Count) return null;
            for (int r = Math.Max(0, row - _table.MaxSpanRows + 1); r <= row; r++)
                foreach (TableCell c in rows[r].Cells.Values)
                    if (c.Col <= col && c.Col + c.SpanCols > col && r + c.SpanRows > row) return c;
            return null;
        }
    }

    public enum TableHeaderEnum { None, Page }
    public enum TableFooterEnum { None, Page }

    public class TableVectorGroup
    {
        internal TableVectorGroup(int start, int count) { Start = start; Count = count; }
        public int Start { get; internal set; }
        public int Count { get; }
        public Style Style { get; } = new Style();
        /// <summary>Page: these rows are repeated at the top of every page the table is on.</summary>
        public TableHeaderEnum Header { get; set; }
        /// <summary>Page: these rows are repeated at the bottom of every page the table is on.</summary>
        public TableFooterEnum Footer { get; set; }
    }

    public class TableVectorGroupCollection
    {
        internal readonly List<TableVectorGroup> List = new List<TableVectorGroup>();

        public TableVectorGroup this[int start, int count]
        {
            get
            {
                foreach (TableVectorGroup g in List) if (g.Start == start && g.Count == count) return g;
                var n = new TableVectorGroup(start, count);
                List.Add(n);
                return n;
            }
        }
    }

    /// <summary>A grid of cells; it flows into pages row by row.</summary>
    public class RenderTable : RenderObject
    {
        public RenderTable() : this(0, 0) { }

        public RenderTable(int rows, int cols)
        {
            Rows = new TableRowCollection(this);
            Cells = new TableCellCollection(this);
            if (rows > 0) _ = Rows[rows - 1];
            if (cols > 0) _ = Cols[cols - 1];
        }

        public TableCellCollection Cells { get; }
        public TableRowCollection Rows { get; }
        public TableColCollection Cols { get; } = new TableColCollection();
        public TableVectorGroupCollection RowGroups { get; } = new TableVectorGroupCollection();
        public TableSizingModeEnum RowSizingMode { get; set; }
        internal int MaxSpanRows = 1;

        internal double[] ColWidths(double width)
        {
            int n = Cols.Count;
            var w = new double[n];
            double used = 0;
            int auto = 0;
            for (int i = 0; i < n; i++)
            {
                if (Cols[i].Width.IsAuto) auto++;
                else used += w[i] = Tw(Cols[i].Width);
            }
            for (int i = 0; i < n; i++)
                if (Cols[i].Width.IsAuto) w[i] = Math.Max(0, (width - used) / auto);
            return w;
        }

        private static double Span(double[] v, int from, int count)
        {
            double s = 0;
            for (int i = from; i < from + count && i < v.Length; i++) s += v[i];
            return s;
        }

        internal double[] RowHeights(double[] cw)
        {
            List<TableRow> rows = Rows.List;
            var h = new double[rows.Count];
            for (int pass = 0; pass < 2; pass++)
                for (int r = 0; r < rows.Count; r++)
                    foreach (TableCell c in rows[r].Cells.Values)
                    {
                        if (c.RenderObject == null || c.RenderObject is RenderShapeBase || (c.SpanRows > 1) != (pass == 1)) continue;
                        double need = c.RenderObject.OuterHeight(Span(cw, c.Col, c.SpanCols));
                        int last = Math.Min(rows.Count - 1, r + c.SpanRows - 1);
                        double have = Span(h, r, last - r + 1);
                        if (need > have) h[last] += need - have;
                    }
            return h;
        }

        internal override double ContentHeight(double width) => Span(RowHeights(ColWidths(width)), 0, Rows.Count);

        internal override double ContentNaturalWidth()
        {
            double w = 0;
            for (int i = 0; i < Cols.Count; i++) w += Cols[i].Width.IsAuto ? 0 : Tw(Cols[i].Width);
            return w;
        }

        private List<int> GroupRows(bool header)
        {
            var rows = new List<int>();
            foreach (TableVectorGroup g in RowGroups.List)
                if (header ? g.Header == TableHeaderEnum.Page : g.Footer == TableFooterEnum.Page)
                    for (int r = g.Start; r < g.Start + g.Count && r < Rows.Count; r++) if (!rows.Contains(r)) rows.Add(r);
            return rows;
        }

        private static double Sum(double[] v, List<int> rows)
        {
            double s = 0;
            foreach (int r in rows) s += v[r];
            return s;
        }

        /// <summary>Rows flow down the page; page header and footer rows repeat on every page.</summary>
        internal override void Place(Paginator p, double dx, double width, Action<RenderFragment> attach)
        {
            Edges s = SpacingEdges, i = InnerEdges;
            double[] cw = ColWidths(width - s.H - i.H);
            double[] rh = RowHeights(cw);
            List<int> heads = GroupRows(true), feet = GroupRows(false);
            var body = new List<int>();
            for (int r = 0; r < rh.Length; r++) if (!heads.Contains(r) && !feet.Contains(r)) body.Add(r);
            double fixedH = Sum(rh, heads) + Sum(rh, feet);
            int next = 0;
            bool first = true;
            do
            {
                double top = first ? s.T + i.T : 0;
                if (first && top + fixedH + (body.Count > 0 ? rh[body[0]] : 0) > p.Remaining && !p.AtTop) p.Break();
                double y = top + fixedH;
                int start = next;
                while (next < body.Count && (y + rh[body[next]] <= p.Remaining || next == start && p.AtTop)
                       && (next == start || Rows.List[body[next]].BreakBefore != BreakEnum.Page)) y += rh[body[next++]];
                if (next == start && next < body.Count || first && next > 0 && Rows.List[body[start]].BreakBefore == BreakEnum.Page && !p.AtTop) { next = start; p.Break(); continue; }
                bool last = next >= body.Count;
                if (last) y += i.B + s.B;
                var rows = new List<int>(heads);
                rows.AddRange(body.GetRange(start, next - start));
                rows.AddRange(feet);
                var f = (RenderTableFragment)NewFragment(p, dx, width, y);
                f.Y = p.Y + (first ? s.T : 0);
                f.H = y - (first ? s.T : 0) - (last ? s.B : 0);
                f.First = start;
                f.Count = rows.Count;
                f.HeaderRows = heads.Count;
                f.FooterRows = feet.Count;
                f.IsFirst = first;
                f.IsLast = last;
                attach(f);
                AddCells(f, rows, cw, rh, f.X + i.L, f.Y + (first ? i.T : 0));
                p.Y += y;
                first = false;
                if (!last) p.Break();
            } while (next < body.Count);
        }

        private void AddCells(RenderTableFragment f, List<int> rows, double[] cw, double[] rh, double x0, double y0)
        {
            var boxes = new List<KeyValuePair<TableCell, System.Drawing.RectangleF>>();
            f.Data = boxes;
            var top = new Dictionary<int, double>();
            double y = y0;
            var rowBoxes = new List<KeyValuePair<TableRow, System.Drawing.RectangleF>>();
            f.Rows = rowBoxes;
            foreach (int r in rows)
            {
                top[r] = y;
                rowBoxes.Add(new KeyValuePair<TableRow, System.Drawing.RectangleF>(Rows.List[r], new System.Drawing.RectangleF((float)x0, (float)y, (float)Span(cw, 0, cw.Length), (float)rh[r])));
                y += rh[r];
            }
            int firstRow = rows.Count > f.HeaderRows ? rows[f.HeaderRows] : -1;
            for (int r = 0; r < Rows.Count; r++)
                foreach (TableCell c in Rows.List[r].Cells.Values)
                {
                    int r0 = r;
                    if (!top.ContainsKey(r))
                    {
                        if (firstRow < 0 || r > firstRow || r + c.SpanRows <= firstRow) continue;
                        r0 = firstRow;
                    }
                    double h = 0;
                    for (int k = r0; k < r + c.SpanRows && top.ContainsKey(k); k++) h += rh[k];
                    double x = x0 + Span(cw, 0, c.Col), w = Span(cw, c.Col, c.SpanCols), cy = top[r0];
                    boxes.Add(new KeyValuePair<TableCell, System.Drawing.RectangleF>(c, new System.Drawing.RectangleF((float)x, (float)cy, (float)w, (float)h)));
                    RenderObject ro = c.RenderObject;
                    if (ro == null) continue;
                    var cf = new RenderFragment(ro, f.Page) { X = x, Y = cy, W = w, H = h };
                    if (!(ro is RenderShapeBase))
                    {
                        Edges s = ro.SpacingEdges;
                        double need = ro.OuterHeight(w);
                        AlignVertEnum v = ro.Style.TextAlignVert;
                        double off = v == AlignVertEnum.Bottom ? h - need : v == AlignVertEnum.Center ? (h - need) / 2 : 0;
                        cf.X = x + s.L;
                        cf.W = w - s.H;
                        cf.Y = cy + Math.Max(0, off) + s.T;
                        cf.H = need - s.V;
                    }
                    f.AddChild(cf);
                }
        }

        /// <summary>Row backgrounds and lines, cell backgrounds; the contents draw themselves.</summary>
        internal override void DrawContent(RenderFragment f, DrawContext dc, double x, double y, double width)
        {
            // Only row back colours with their top and bottom border lines, and cell back colours,
            // are drawn in this stub; C1Preview's tables also draw grid lines and cell borders,
            // which nothing here draws.
            foreach (var row in (List<KeyValuePair<TableRow, System.Drawing.RectangleF>>)((RenderTableFragment)f).Rows)
            {
                System.Drawing.RectangleF r = row.Value;
                Style st = row.Key.Style;
                if (st.BackColor.A > 0)
                    using (var b = new System.Drawing.SolidBrush(dc.C(st.BackColor))) dc.G.FillRectangle(b, dc.Rect(r.X, r.Y, r.Width, r.Height));
                foreach (LineDef line in new[] { st.Borders.Top, st.Borders.Bottom })
                {
                    if (line == null) continue;
                    float ly = dc.PY(line == st.Borders.Top ? r.Top : r.Bottom);
                    using (var pen = new System.Drawing.Pen(dc.C(line.Color), Math.Max(1f, dc.LY(Tw(line.Width))))) dc.G.DrawLine(pen, dc.PX(r.Left), ly, dc.PX(r.Right), ly);
                }
            }
            foreach (var box in (List<KeyValuePair<TableCell, System.Drawing.RectangleF>>)f.Data)
                foreach (Style st in new[] { box.Key.CellStyle, box.Key.Style })
                {
                    System.Drawing.Color back = st.BackColor;
                    if (back.A > 0)
                        using (var b = new System.Drawing.SolidBrush(dc.C(back)))
                            dc.G.FillRectangle(b, dc.Rect(box.Value.X, box.Value.Y, box.Value.Width, box.Value.Height));
                }
        }
    }
}
