// Stand-in for Excel and Word, which the plug-in reaches through CreateObject("Excel.Application") and
// CreateObject("Word.Application"): no Office program here, so CreateObject makes these classes by their ProgId.
// They keep what they are given (worksheet cells, document tables) and, where the real program would show it
// (Visible = True), write it out plainly to the temp folder: a workbook as <Name>.csv (one file a sheet, the sheet
// name added after the first), a document as <Name>.txt (table rows as tab separated lines), and print the path.
// Only the members the plug-in calls.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace OfficeStandIn
{
    [ProgId("Excel.Application")]
    public class ExcelApplication
    {
        public Workbooks Workbooks { get; } = new Workbooks();
        bool visible;
        public bool Visible { get => visible; set { visible = value; if (value) foreach (var b in Workbooks.List) b.Show(); } }
    }

    public class Workbooks
    {
        internal readonly List<Workbook> List = new List<Workbook>();
        public Workbook Add() { var b = new Workbook("Book" + (List.Count + 1)); List.Add(b); return b; }
    }

    public class Workbook
    {
        internal Workbook(string name) { Name = name; Worksheets.List.Add(new Worksheet("Sheet1")); }
        public string Name { get; }
        public Sheets Worksheets { get; } = new Sheets();
        internal void Show()
        {
            for (int i = 0; i < Worksheets.List.Count; i++)
            {
                var file = Path.Combine(Path.GetTempPath(), Name + (i == 0 ? "" : "_" + Worksheets.List[i].Name) + ".csv");
                File.WriteAllLines(file, Worksheets.List[i].Cells.Lines());
                Console.WriteLine("Excel: " + file);
            }
        }
    }

    public class Sheets
    {
        internal readonly List<Worksheet> List = new List<Worksheet>();
        /// <summary>A sheet by its 1-based number or its name.</summary>
        public Worksheet this[object index] => index is string s ? List.First(w => w.Name == s) : List[Convert.ToInt32(index) - 1];
    }

    public class Worksheet
    {
        internal Worksheet(string name) { Name = name; }
        public string Name { get; set; }
        public CellRanges Cells { get; } = new CellRanges();
    }

    /// <summary>The cells of a sheet, kept by (row, column) from 1.</summary>
    public class CellRanges
    {
        internal readonly Dictionary<Tuple<int, int>, object> Values = new Dictionary<Tuple<int, int>, object>();
        public Range this[int row, int column] => new Range(this, Tuple.Create(row, column));
        internal IEnumerable<string> Lines()
        {
            if (Values.Count == 0) yield break;
            int rows = Values.Keys.Max(k => k.Item1), cols = Values.Keys.Max(k => k.Item2);
            for (int r = 1; r <= rows; r++)
                yield return string.Join(",", Enumerable.Range(1, cols).Select(c => Csv(Values.TryGetValue(Tuple.Create(r, c), out var v) ? Convert.ToString(v, CultureInfo.InvariantCulture) : "")));
        }
        static string Csv(string s) => s.IndexOfAny(new[] { ',', '"', '\n', '\r' }) < 0 ? s : "\"" + s.Replace("\"", "\"\"") + "\"";
    }

    public class Range
    {
        readonly CellRanges cells; readonly Tuple<int, int> at;
        internal Range(CellRanges c, Tuple<int, int> a) { cells = c; at = a; }
        public object Value { get => cells.Values.TryGetValue(at, out var v) ? v : null; set => cells.Values[at] = value; }
    }

    [ProgId("Word.Application")]
    public class WordApplication
    {
        public Documents Documents { get; } = new Documents();
        bool visible;
        public bool Visible { get => visible; set { visible = value; if (value) foreach (var d in Documents.List) d.Show(); } }
    }

    public class Documents
    {
        internal readonly List<Document> List = new List<Document>();
        public Document Add() { var d = new Document("Document" + (List.Count + 1)); List.Add(d); return d; }
    }

    public class Document
    {
        internal Document(string name) { Name = name; }
        public string Name { get; }
        public Tables Tables { get; } = new Tables();
        /// <summary>The whole document (where a table is added).</summary>
        public WordRange Range() => new WordRange();
        internal void Show()
        {
            var file = Path.Combine(Path.GetTempPath(), Name + ".txt");
            File.WriteAllText(file, string.Join(Environment.NewLine + Environment.NewLine, Tables.List.Select(t => t.Text())));
            Console.WriteLine("Word: " + file);
        }
    }

    public class Tables
    {
        internal readonly List<WordTable> List = new List<WordTable>();
        public WordTable Add(object range, int rows, int columns) { var t = new WordTable(rows, columns); List.Add(t); return t; }
    }

    public class WordTable
    {
        readonly WordCell[,] cells;
        internal WordTable(int rows, int columns)
        {
            cells = new WordCell[rows, columns];
            for (int r = 0; r < rows; r++) for (int c = 0; c < columns; c++) cells[r, c] = new WordCell();
        }
        /// <summary>A cell by 1-based row and column.</summary>
        public WordCell Cell(int row, int column) => cells[row - 1, column - 1];
        internal string Text() => string.Join(Environment.NewLine, Enumerable.Range(0, cells.GetLength(0)).Select(r => string.Join("\t", Enumerable.Range(0, cells.GetLength(1)).Select(c => cells[r, c].Range.Text))));
    }

    public class WordCell { public WordRange Range { get; } = new WordRange(); }

    public class WordRange { public string Text { get; set; } = ""; }
}
