// Stand-in for ComponentOne's C1Preview (C1.C1Preview.Style): styles with Parent/AmbientParent inheritance.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace C1.C1Preview
{
    /// <summary>
    /// A set of attributes. A value not set here comes from Parent (every attribute), then from
    /// AmbientParent (ambient ones: font, text colour, alignment, wrap, angle), then, for ambient
    /// ones, from the style of the object or cell that contains this one.
    /// </summary>
    public class Style
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();
        private static readonly Dictionary<string, Font> s_fonts = new Dictionary<string, Font>();

        /// <summary>The containing styles that ambient attributes come from, nearest first.</summary>
        internal Func<IEnumerable<Style>> Containers;

        public Style() { Children = new StyleCollection(this); }

        public Style Parent { get; set; }
        public Style AmbientParent { get; set; }
        public StyleCollection Children { get; }

        private object Find(string key, bool ambient)
        {
            if (_values.TryGetValue(key, out object v)) return v;
            v = Parent?.Find(key, ambient);
            if (v == null && ambient && AmbientParent != null) v = AmbientParent.Find(key, true);
            return v;
        }

        internal object Resolve(string key, bool ambient)
        {
            object v = Find(key, ambient);
            if (v != null || !ambient || Containers == null) return v;
            foreach (Style c in Containers())
            {
                v = c?.Resolve(key, true);
                if (v != null) return v;
            }
            return null;
        }

        internal T Get<T>(string key, bool ambient, T defaultValue)
        {
            object v = Resolve(key, ambient);
            return v == null ? defaultValue : (T)v;
        }

        internal void Set(string key, object value) => _values[key] = value;

        public string FontName { get => Get("FontName", true, "Arial"); set => Set("FontName", value); }
        public float FontSize { get => Get("FontSize", true, 10f); set => Set("FontSize", value); }
        public bool FontBold { get => Get("FontBold", true, false); set => Set("FontBold", value); }
        public bool FontItalic { get => Get("FontItalic", true, false); set => Set("FontItalic", value); }
        public bool FontUnderline { get => Get("FontUnderline", true, false); set => Set("FontUnderline", value); }
        public Color TextColor { get => Get("TextColor", true, Color.Black); set => Set("TextColor", value); }
        public Color BackColor { get => Get("BackColor", false, Color.Transparent); set => Set("BackColor", value); }
        public AlignHorzEnum TextAlignHorz { get => Get("TextAlignHorz", true, AlignHorzEnum.Left); set => Set("TextAlignHorz", value); }
        public AlignVertEnum TextAlignVert { get => Get("TextAlignVert", true, AlignVertEnum.Top); set => Set("TextAlignVert", value); }
        public bool WordWrap { get => Get("WordWrap", true, true); set => Set("WordWrap", value); }
        public float TextAngle { get => Get("TextAngle", true, 0f); set => Set("TextAngle", value); }

        public Offsets Padding => new Offsets(this, "Padding.");
        public Offsets Spacing => new Offsets(this, "Spacing.");
        public Borders Borders => new Borders(this);

        /// <summary>The font these attributes describe (shared, do not dispose).</summary>
        public Font Font
        {
            // This stub builds the font from the separate name, size and style attributes and
            // gives Font no setter, whereas C1Preview lets callers assign Style.Font directly.
            get
            {
                FontStyle fs = (FontBold ? FontStyle.Bold : 0) | (FontItalic ? FontStyle.Italic : 0) | (FontUnderline ? FontStyle.Underline : 0);
                string key = FontName + "|" + FontSize + "|" + (int)fs;
                lock (s_fonts)
                {
                    if (!s_fonts.TryGetValue(key, out Font f))
                    {
                        f = new Font(FontName, FontSize > 0 ? FontSize : 10f, fs, GraphicsUnit.Point);
                        s_fonts[key] = f;
                    }
                    return f;
                }
            }
        }
    }

    public class StyleCollection
    {
        private readonly Style _owner;
        private readonly List<Style> _list = new List<Style>();
        internal StyleCollection(Style owner) { _owner = owner; }

        /// <summary>Adds a new style whose Parent is the owner style.</summary>
        public Style Add()
        {
            var s = new Style { Parent = _owner };
            _list.Add(s);
            return s;
        }

        public void Clear() => _list.Clear();
        public int Count => _list.Count;
        public Style this[int index] => _list[index];
    }

    /// <summary>Left/Top/Right/Bottom lengths of padding or spacing (not ambient).</summary>
    public class Offsets
    {
        private readonly Style _style;
        private readonly string _prefix;
        internal Offsets(Style style, string prefix) { _style = style; _prefix = prefix; }

        private Unit Get(string side) => _style.Get(_prefix + side, false, new Unit(0, UnitTypeEnum.TWIPS));
        public Unit Left { get => Get("Left"); set => _style.Set(_prefix + "Left", value); }
        public Unit Top { get => Get("Top"); set => _style.Set(_prefix + "Top", value); }
        public Unit Right { get => Get("Right"); set => _style.Set(_prefix + "Right", value); }
        public Unit Bottom { get => Get("Bottom"); set => _style.Set(_prefix + "Bottom", value); }
    }

    /// <summary>The four border lines of a style (Nothing: no line).</summary>
    public class Borders
    {
        private readonly Style _style;
        internal Borders(Style style) { _style = style; }

        private LineDef Get(string side) => _style.Get<LineDef>("Borders." + side, false, null);
        public LineDef Left { get => Get("Left"); set => _style.Set("Borders.Left", value); }
        public LineDef Top { get => Get("Top"); set => _style.Set("Borders.Top", value); }
        public LineDef Right { get => Get("Right"); set => _style.Set("Borders.Right", value); }
        public LineDef Bottom { get => Get("Bottom"); set => _style.Set("Borders.Bottom", value); }
    }
}
