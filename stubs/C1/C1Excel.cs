// Stand-in for ComponentOne's C1.C1Excel (a commercial library that can't be had here).
// Only what the projects call: a workbook of sheets with styled cells, saved as an
// Excel 2003 XML spreadsheet (SpreadsheetML), which Excel and LibreOffice open.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace C1.C1Excel
{
    public enum XLLineStyleEnum
    {
        None,
        Thin,
        Medium,
        Thick,
        Double
    }

    public class XLStyle
    {
        private readonly C1XLBook _book;

        public XLStyle(C1XLBook book)
        {
            _book = book;
            Format = string.Empty;
        }

        public Font Font { get; set; }
        public string Format { get; set; }
        public XLLineStyleEnum BorderBottom { get; set; }

        public XLStyle Clone()
        {
            return new XLStyle(_book) { Font = Font, Format = Format, BorderBottom = BorderBottom };
        }

        /// <summary>Turns an Excel number format into a .NET format string: the first section,
        /// without colour or locale brackets and without Excel's padding and escape marks.</summary>
        public static string FormatXLToDotNet(string xlFormat)
        {
            if (string.IsNullOrEmpty(xlFormat)) return string.Empty;
            string f = xlFormat.Split(';')[0];
            f = Regex.Replace(f, @"\[[^\]]*\]", string.Empty);
            f = Regex.Replace(f, @"_.", " ");
            f = f.Replace("*", string.Empty);
            return f;
        }
    }

    public class XLCell
    {
        public object Value { get; set; }
        public XLStyle Style { get; set; }
        public string Formula { get; set; }
    }

    public class XLColumn
    {
        /// <summary>Width in twips; negative means the default width.</summary>
        public int Width { get; set; } = -1;
    }

    public class XLCellRange
    {
        public XLCellRange(int row, int col, int rowCount, int colCount)
        {
            Row = row; Col = col; RowCount = rowCount; ColCount = colCount;
        }

        public int Row { get; }
        public int Col { get; }
        public int RowCount { get; }
        public int ColCount { get; }
    }

    public class XLCellRangeCollection : List<XLCellRange>
    {
        public XLCellRange Add(int row, int col, int rowCount, int colCount)
        {
            var r = new XLCellRange(row, col, rowCount, colCount);
            Add(r);
            return r;
        }
    }

    public class XLColumnCollection
    {
        private readonly List<XLColumn> _cols = new List<XLColumn>();

        public XLColumn this[int index]
        {
            get
            {
                while (_cols.Count <= index) _cols.Add(new XLColumn());
                return _cols[index];
            }
        }

        public int Count
        {
            get { return _cols.Count; }
        }
    }

    public class XLSheet
    {
        private readonly SortedDictionary<int, SortedDictionary<int, XLCell>> _rows = new SortedDictionary<int, SortedDictionary<int, XLCell>>();

        internal XLSheet(string name)
        {
            Name = name;
            MergedCells = new XLCellRangeCollection();
            Columns = new XLColumnCollection();
        }

        public string Name { get; set; }
        public XLCellRangeCollection MergedCells { get; }
        public XLColumnCollection Columns { get; }

        /// <summary>The cell at a zero-based row and column, created on first use.</summary>
        public XLCell this[int row, int col]
        {
            get
            {
                SortedDictionary<int, XLCell> r;
                if (!_rows.TryGetValue(row, out r)) _rows[row] = r = new SortedDictionary<int, XLCell>();
                XLCell c;
                if (!r.TryGetValue(col, out c)) r[col] = c = new XLCell();
                return c;
            }
        }

        internal IEnumerable<KeyValuePair<int, SortedDictionary<int, XLCell>>> Rows
        {
            get { return _rows; }
        }
    }

    public class XLSheetCollection : List<XLSheet>
    {
        public XLSheet Add(string name)
        {
            var s = new XLSheet(name);
            Add(s);
            return s;
        }
    }

    public class C1XLBook : IDisposable
    {
        public C1XLBook()
        {
            Sheets = new XLSheetCollection();
            Sheets.Add("Sheet1");
            DefaultFont = new Font("Arial", 10);
        }

        public XLSheetCollection Sheets { get; }
        public Font DefaultFont { get; set; }

        public static int PixelsToTwips(double pixels)
        {
            return (int)Math.Round(pixels * 15);
        }

        /// <summary>
        /// This stub always writes SpreadsheetML XML, whatever the file name. The C1Excel library
        /// chooses the binary .xls or the .xlsx format from the extension. DefaultFont is never
        /// written out, so unstyled cells take the reading program's default font.
        /// </summary>
        public void Save(string fileName)
        {
            var styles = new List<XLStyle>();
            var settings = new XmlWriterSettings { Indent = true, Encoding = new UTF8Encoding(false) };
            using (XmlWriter w = XmlWriter.Create(fileName, settings))
            {
                const string ss = "urn:schemas-microsoft-com:office:spreadsheet";
                w.WriteProcessingInstruction("mso-application", "progid=\"Excel.Sheet\"");
                w.WriteStartElement("Workbook", ss);
                w.WriteAttributeString("xmlns", "ss", null, ss);

                // Styles are written after the sheets are scanned, so collect them first.
                foreach (XLSheet sheet in Sheets)
                    foreach (var row in sheet.Rows)
                        foreach (var cell in row.Value)
                            if (cell.Value.Style != null && !styles.Contains(cell.Value.Style)) styles.Add(cell.Value.Style);

                w.WriteStartElement("Styles", ss);
                for (int i = 0; i < styles.Count; i++)
                {
                    XLStyle st = styles[i];
                    w.WriteStartElement("Style", ss);
                    w.WriteAttributeString("ss", "ID", ss, "s" + i);
                    if (st.Font != null)
                    {
                        w.WriteStartElement("Font", ss);
                        w.WriteAttributeString("ss", "FontName", ss, st.Font.Name);
                        w.WriteAttributeString("ss", "Size", ss, st.Font.SizeInPoints.ToString(CultureInfo.InvariantCulture));
                        if (st.Font.Bold) w.WriteAttributeString("ss", "Bold", ss, "1");
                        w.WriteEndElement();
                    }
                    if (!string.IsNullOrEmpty(st.Format))
                    {
                        w.WriteStartElement("NumberFormat", ss);
                        w.WriteAttributeString("ss", "Format", ss, st.Format);
                        w.WriteEndElement();
                    }
                    if (st.BorderBottom != XLLineStyleEnum.None)
                    {
                        w.WriteStartElement("Borders", ss);
                        w.WriteStartElement("Border", ss);
                        w.WriteAttributeString("ss", "Position", ss, "Bottom");
                        w.WriteAttributeString("ss", "LineStyle", ss, st.BorderBottom == XLLineStyleEnum.Double ? "Double" : "Continuous");
                        w.WriteAttributeString("ss", "Weight", ss, st.BorderBottom == XLLineStyleEnum.Thick ? "3" : st.BorderBottom == XLLineStyleEnum.Medium ? "2" : "1");
                        w.WriteEndElement();
                        w.WriteEndElement();
                    }
                    w.WriteEndElement();
                }
                w.WriteEndElement();

                foreach (XLSheet sheet in Sheets)
                {
                    w.WriteStartElement("Worksheet", ss);
                    w.WriteAttributeString("ss", "Name", ss, sheet.Name);
                    w.WriteStartElement("Table", ss);
                    for (int c = 0; c < sheet.Columns.Count; c++)
                    {
                        w.WriteStartElement("Column", ss);
                        w.WriteAttributeString("ss", "Index", ss, (c + 1).ToString(CultureInfo.InvariantCulture));
                        if (sheet.Columns[c].Width >= 0)
                            w.WriteAttributeString("ss", "Width", ss, (sheet.Columns[c].Width / 20.0).ToString(CultureInfo.InvariantCulture));
                        w.WriteEndElement();
                    }
                    foreach (var row in sheet.Rows)
                    {
                        w.WriteStartElement("Row", ss);
                        w.WriteAttributeString("ss", "Index", ss, (row.Key + 1).ToString(CultureInfo.InvariantCulture));
                        foreach (var cell in row.Value)
                        {
                            XLCell xc = cell.Value;
                            if (xc.Value == null && xc.Formula == null && xc.Style == null) continue;
                            w.WriteStartElement("Cell", ss);
                            w.WriteAttributeString("ss", "Index", ss, (cell.Key + 1).ToString(CultureInfo.InvariantCulture));
                            if (xc.Style != null) w.WriteAttributeString("ss", "StyleID", ss, "s" + styles.IndexOf(xc.Style));
                            foreach (XLCellRange m in sheet.MergedCells)
                            {
                                if (m.Row == row.Key && m.Col == cell.Key)
                                {
                                    if (m.ColCount > 1) w.WriteAttributeString("ss", "MergeAcross", ss, (m.ColCount - 1).ToString(CultureInfo.InvariantCulture));
                                    if (m.RowCount > 1) w.WriteAttributeString("ss", "MergeDown", ss, (m.RowCount - 1).ToString(CultureInfo.InvariantCulture));
                                }
                            }
                            if (!string.IsNullOrEmpty(xc.Formula))
                                w.WriteAttributeString("ss", "Formula", ss, xc.Formula.StartsWith("=") ? xc.Formula : "=" + xc.Formula);
                            if (xc.Value != null)
                            {
                                w.WriteStartElement("Data", ss);
                                object v = xc.Value;
                                if (v is DateTime)
                                {
                                    w.WriteAttributeString("ss", "Type", ss, "DateTime");
                                    w.WriteString(((DateTime)v).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture));
                                }
                                else if (v is bool)
                                {
                                    w.WriteAttributeString("ss", "Type", ss, "Boolean");
                                    w.WriteString((bool)v ? "1" : "0");
                                }
                                else if (v is sbyte || v is byte || v is short || v is ushort || v is int || v is uint || v is long || v is ulong || v is float || v is double || v is decimal)
                                {
                                    w.WriteAttributeString("ss", "Type", ss, "Number");
                                    w.WriteString(Convert.ToString(v, CultureInfo.InvariantCulture));
                                }
                                else
                                {
                                    w.WriteAttributeString("ss", "Type", ss, "String");
                                    w.WriteString(v.ToString());
                                }
                                w.WriteEndElement();
                            }
                            w.WriteEndElement();
                        }
                        w.WriteEndElement();
                    }
                    w.WriteEndElement();
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
        }

        public void Dispose()
        {
        }
    }
}
