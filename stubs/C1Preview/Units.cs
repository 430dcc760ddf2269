// Stand-in for ComponentOne's C1Preview (C1.C1Preview): units, sizes, lines and the enums that callers use.
using System;
using System.Drawing;
using System.Globalization;

namespace C1.C1Preview
{
    public enum UnitTypeEnum { Default = 0, Pixel = 1, Point = 2, Inch = 4, Mm = 5, Cm = 6, TWIPS = 7 }
    public enum AlignHorzEnum { Left, Center, Right, Justify }
    public enum AlignVertEnum { Top, Center, Bottom }
    public enum BusyStateEnum { Ready, Generating, Finished }
    public enum StorageType { Memory, Disk, DocumentStream }
    public enum MeasurementDeviceEnum { Screen, Printer }
    public enum SplitBehaviorEnum { Never, SplitIfNeeded, SplitIfLarge }
    public enum TableSizingModeEnum { Auto, Fixed }
    public enum BreakEnum { None, Page }

    /// <summary>A length with its unit; Auto (and Char) mean "size to the content".</summary>
    public struct Unit
    {
        private readonly double _value;
        private readonly UnitTypeEnum _units;
        private readonly bool _auto;

        public Unit(double value, UnitTypeEnum units) { _value = value; _units = units; _auto = false; }
        private Unit(bool auto) { _value = 0; _units = UnitTypeEnum.Default; _auto = auto; }

        public static Unit Auto => new Unit(true);
        /// <summary>Measures one line of text at its own length: same as Auto.</summary>
        public static Unit Char => new Unit(true);
        public static Unit Inch => new Unit(1, UnitTypeEnum.Inch);

        public double Value => _value;
        public UnitTypeEnum Units => _units;
        public bool IsAuto => _auto;

        internal static double TwipsPer(UnitTypeEnum u)
        {
            switch (u)
            {
                case UnitTypeEnum.Pixel: return 15;
                case UnitTypeEnum.Point: return 20;
                case UnitTypeEnum.Inch: return 1440;
                case UnitTypeEnum.Mm: return 1440 / 25.4;
                case UnitTypeEnum.Cm: return 1440 / 2.54;
                default: return 1;
            }
        }

        /// <summary>Twips; Default units are read as the given default unit.</summary>
        internal double ToTwips(UnitTypeEnum defaultUnit)
        {
            if (_auto) return 0;
            return _value * TwipsPer(_units == UnitTypeEnum.Default ? defaultUnit : _units);
        }

        /// <summary>The value in another unit (Default units count as twips).</summary>
        public double ConvertUnit(UnitTypeEnum unitType) => ToTwips(UnitTypeEnum.TWIPS) / TwipsPer(unitType);

        public static implicit operator Unit(double value) => new Unit(value, UnitTypeEnum.Default);
        public static implicit operator Unit(int value) => new Unit(value, UnitTypeEnum.Default);
        public static implicit operator Unit(string value) => Parse(value);
        public static Unit operator *(double factor, Unit u) => new Unit(factor * u._value, u._units);
        public static Unit operator *(Unit u, double factor) => new Unit(factor * u._value, u._units);

        /// <summary>
        /// Only a plain number, "auto" or a number with one of these unit suffixes is read here, so
        /// a percentage such as "50%" makes double.Parse throw; C1Preview accepts percentages of
        /// the parent's size.
        /// </summary>
        public static Unit Parse(string s)
        {
            s = (s ?? "").Trim().ToLowerInvariant();
            if (s == "" || s == "auto") return Auto;
            string[] suffixes = { "twips", "tw", "mm", "cm", "in", "pt", "px" };
            UnitTypeEnum[] kinds = { UnitTypeEnum.TWIPS, UnitTypeEnum.TWIPS, UnitTypeEnum.Mm, UnitTypeEnum.Cm, UnitTypeEnum.Inch, UnitTypeEnum.Point, UnitTypeEnum.Pixel };
            for (int i = 0; i < suffixes.Length; i++)
                if (s.EndsWith(suffixes[i]))
                    return new Unit(double.Parse(s.Substring(0, s.Length - suffixes[i].Length), CultureInfo.InvariantCulture), kinds[i]);
            return new Unit(double.Parse(s, CultureInfo.InvariantCulture), UnitTypeEnum.Default);
        }

        public override string ToString() => _auto ? "auto" : _value.ToString(CultureInfo.InvariantCulture) + (_units == UnitTypeEnum.Default ? "" : _units.ToString().ToLowerInvariant());
    }

    public struct SizeD
    {
        public SizeD(double width, double height) { Width = width; Height = height; }
        public double Width { get; set; }
        public double Height { get; set; }
    }

    /// <summary>A border line: width and colour.</summary>
    public class LineDef
    {
        public LineDef(Unit width, Color color) { Width = width; Color = color; }
        public Unit Width { get; }
        public Color Color { get; }
    }

    /// <summary>Parameters of one page drawing (the same object for every shape drawn in it).</summary>
    public class PageDrawParams
    {
        internal PageDrawParams(Page page) { Page = page; }
        public Page Page { get; }
    }
}
