/*
 * Converts lengths between millimetres, centimetres, inches and device pixels, and keeps an
 * observable list free of duplicates. Measurement holds a value, its unit and a DPI. Its To
 * methods read the stored value in another unit without changing it, while its From methods take
 * an input in another unit and store it converted into the current ValueUnit. ConvertTo rewrites
 * both the value and the unit. All of these route through the static Convert, where pixels relate
 * to inches through DPI. ObservableUniqueCollection screens inserts and replacements through a
 * HashSet built on the supplied comparer, so duplicates are dropped silently.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Utils
{
    public class Measurement
    {
        public enum Unit
        {
            MM = 0,
            CM = 1,
            Inch = 2,
            Pixel = 3,
            /// <summary>
            /// Convert passes a value through unchanged whenever either side is Unknown.
            /// </summary>
            Unknown = -1
        }

        Unit m_unit = Unit.Inch;

        /// <summary>
        /// Pixels per inch, used only when one side of a conversion is Pixel; at the default of 96,
        /// one inch equals 96 pixels.
        /// </summary>
        decimal m_DPI = 96m;

        decimal m_value;

        public Unit ValueUnit
        {
            get
            {
                return m_unit;
            }
            set
            {
                m_unit = value;
            }
        }

        public decimal DPI
        {
            get
            {
                return m_DPI;
            }
            set
            {
                m_DPI = value;
            }
        }

        public decimal Value
        {
            get
            {
                return m_value;
            }
            set
            {
                m_value = value;
            }
        }
        
        public decimal ToMM()
        {
            return Convert(DPI, ValueUnit, Value, Unit.MM);
        }

        public decimal ToCM()
        {
            return Convert(DPI, ValueUnit, Value, Unit.CM);
        }

        public decimal ToInch()
        {
            return Convert(DPI, ValueUnit, Value, Unit.Inch);
        }

        public decimal ToPixel()
        {
            return Convert(DPI, ValueUnit, Value, Unit.Pixel);
        }

        public int ToPixelInt(decimal val)
        {
            // Converts the given value, not the stored Value, from the current unit to pixels,
            // then rounds by adding 0.5 and truncating. At 96 DPI, 0.1 inch gives 9.6 + 0.5 =
            // 10.1, which becomes 10.
            return (int)(Measurement.Convert(this.DPI, this.ValueUnit, val, Unit.Pixel) + 0.5m);
        }

        public void FromMM(decimal valueMM)
        {
            // The input is converted into the current unit before it is stored, so with ValueUnit
            // set to CM, FromMM(25) stores 2.5.
            Value = Convert(DPI, Unit.MM, valueMM, ValueUnit);
        }

        public void FromCM(decimal valueCM)
        {
            Value = Convert(DPI, Unit.CM, valueCM, ValueUnit);
        }

        public void FromInch(decimal valueInch)
        {
            Value = Convert(DPI, Unit.Inch, valueInch, ValueUnit);
        }

        public void FromPixel(decimal valuePixel)
        {
            Value = Convert(DPI, Unit.Pixel, valuePixel, ValueUnit);
        }

        public void ConvertTo(Unit unit)
        {
            // The value must be converted while ValueUnit still holds the old unit; if the unit
            // were assigned first, the conversion would run from the new unit to itself and leave
            // the number unchanged.
            Value = Convert(DPI, ValueUnit, Value, unit);
            ValueUnit = unit;
        }
        /// <summary>
        /// Pixel conversions go through inches. At 96 DPI, 25.4 mm becomes 1 inch and then 96 px.
        /// When both units are the same, the value is returned unchanged. With a dpi of zero,
        /// conversions from Pixel throw DivideByZeroException.
        /// </summary>
        public static decimal Convert(decimal dpi, Unit from, decimal value, Unit to)
        {
            switch (@from)
            {
                case Unit.MM:
                    switch (to)
                    {
                        case Unit.MM:
                            return value;
                        case Unit.CM:
                            return value / 10.0m;
                        case Unit.Inch:
                            return value / 25.4m;
                        case Unit.Pixel:
                            return value / 25.4m * dpi;
                        default:
                            return value;
                    }
                case Unit.CM:
                    switch (to)
                    {
                        case Unit.MM:
                            return value * 10.0m;
                        case Unit.CM:
                            return value;
                        case Unit.Inch:
                            return value / 2.54m;
                        case Unit.Pixel:
                            return value / 2.54m * dpi;
                        default:
                            return value;
                    }
                case Unit.Inch:
                    switch (to)
                    {
                        case Unit.MM:
                            return value * 25.4m;
                        case Unit.CM:
                            return value * 2.54m;
                        case Unit.Inch:
                            return value;
                        case Unit.Pixel:
                            return value * dpi;
                        default:
                            return value;
                    }
                case Unit.Pixel:
                    switch (to)
                    {
                        case Unit.MM:
                            // Divides by dpi before scaling, so at 96 DPI, 96 px becomes 1 inch
                            // and then 25.4 mm.
                            return value / dpi * 25.4m;
                        case Unit.CM:
                            return value / dpi * 2.54m;
                        case Unit.Inch:
                            return value / dpi;
                        case Unit.Pixel:
                            return value;
                        default:
                            return value;
                    }
                default:
                    return value;
            }
        }
    }

    /// <summary>
    /// Descendant of ObservableCollection maintaining unique items.
    /// It uses internal HashSet of the stored items for uniqueness.
    /// </summary>
    public class ObservableUniqueCollection<T> : ObservableCollection<T>
    {
        /// <summary>
        /// While this is false, inserts and replacements bypass the set, so the set reflects only
        /// items added while it was true.
        /// </summary>
        public bool UniqueContent { get; set; }

        private readonly HashSet<T> m_items;

        public ObservableUniqueCollection(IEqualityComparer<T> equalityComparer)
        {
            UniqueContent = true;
            // If the comparer is null, the HashSet falls back to the default equality comparer for
            // T.
            m_items = new HashSet<T>(equalityComparer);
        }        

        public void AddRange(IEnumerable<T> items)
        {
            // Each item is appended through InsertItem, so duplicates are skipped and each
            // accepted item raises its own change notification.
            foreach (var item in items)
                this.InsertItem(this.Count, item);
        }

        protected override void InsertItem(int index, T item)
        {
            if (UniqueContent)
            {
                // HashSet.Add returns false for an item that is already present, and the insert is
                // then dropped without notice.
                if (m_items.Add(item))
                    base.InsertItem(index, item);
            }
            else
                base.InsertItem(index, item);
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            m_items.Clear();
        }

        protected override void RemoveItem(int index)
        {
            if (UniqueContent)
            {
                var item = this[index];
                // Removing the value from the set lets an equal item be added again later.
                m_items.Remove(item);
                base.RemoveItem(index);
            }
            else
                base.RemoveItem(index);
        }
        
        protected override void SetItem(int index, T item)
        {
            if (UniqueContent)
            {
                // Replacement happens only if the new item is absent from the set; otherwise the
                // slot keeps its old item, even when the same value is reassigned to the same
                // index.
                if (m_items.Add(item))
                {
                    var oldItem = this[index];
                    m_items.Remove(oldItem);
                    base.SetItem(index, item);
                }
            }
            else
                base.SetItem(index, item);
        }
    }
}
