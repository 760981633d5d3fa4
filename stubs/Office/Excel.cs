// Stand-in for the Excel object model (Microsoft.Office.Interop.Excel) that part 003 calls:
// an application with one in-memory worksheet, its cells, ranges and selection, and Run for the
// macros that the host registers. Compiled into the 003 assembly, beside the embedded interop
// types AddIn, AddIns, Areas and Interior in 003_SynoLin/src/Microsoft, which it implements.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlFindLookIn { xlFormulas = -4123, xlComments = -4144, xlValues = -4163 }
    public enum XlLookAt { xlWhole = 1, xlPart = 2 }
    public enum XlSearchDirection { xlNext = 1, xlPrevious = 2 }
    public enum XlReferenceStyle { xlA1 = 1, xlR1C1 = -4150 }
    public delegate void WorkbookEvents_BeforeCloseEventHandler(ref bool Cancel);

    public class Application
    {
        private object _selection;

        public Application()
        {
            CommandBars = new Microsoft.Office.Core.CommandBars(WriteLog);
            VBE = new Microsoft.Vbe.Interop.VBE(this);
            Worksheet sheet = new Worksheet(this);
            ActiveSheet = sheet;
            _selection = sheet.Cells[1, 1];
        }

        /// <summary>Macros of the workbook by name: Run calls them with the arguments given.</summary>
        public Dictionary<string, Func<object[], object>> Macros { get; } = new Dictionary<string, Func<object[], object>>();
        /// <summary>Raised for each line the host shows in its log.</summary>
        public event Action<string> Log;
        /// <summary>Raised when the selection changes.</summary>
        public event EventHandler SelectionChanged;

        public AddIns AddIns { get; } = new AddInList();
        public object ActiveSheet { get; set; }
        /// <summary>
        /// A fixed value, where Excel reports its own version.
        /// </summary>
        public string Version { get { return "16.0"; } }
        public Microsoft.Vbe.Interop.VBE VBE { get; private set; }
        public Microsoft.Office.Core.CommandBars CommandBars { get; private set; }

        public object Selection
        {
            get { return _selection; }
            set { _selection = value; SelectionChanged?.Invoke(this, EventArgs.Empty); }
        }

        public void WriteLog(string line) { Log?.Invoke(line); }

        /// <summary>Runs a registered macro; an unknown one is logged and gives null.</summary>
        public object Run(object Macro = null, object Arg1 = null, object Arg2 = null, object Arg3 = null, object Arg4 = null,
            object Arg5 = null, object Arg6 = null, object Arg7 = null, object Arg8 = null, object Arg9 = null, object Arg10 = null,
            object Arg11 = null, object Arg12 = null, object Arg13 = null, object Arg14 = null, object Arg15 = null,
            object Arg16 = null, object Arg17 = null, object Arg18 = null, object Arg19 = null, object Arg20 = null,
            object Arg21 = null, object Arg22 = null, object Arg23 = null, object Arg24 = null, object Arg25 = null,
            object Arg26 = null, object Arg27 = null, object Arg28 = null, object Arg29 = null, object Arg30 = null)
        {
            object[] args = new[] { Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15,
                Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30 }
                .Where(a => a != null && !(a is System.Reflection.Missing)).ToArray();
            string name = Convert.ToString(Macro);
            Func<object[], object> macro;
            if (!Macros.TryGetValue(name, out macro))
            {
                WriteLog("Run: no macro " + name + "(" + string.Join(", ", args) + ")");
                return null;
            }
            WriteLog("Run: " + name + "(" + string.Join(", ", args) + ")");
            return macro(args);
        }
    }

    public class Worksheet
    {
        public const int MaxRow = 1048576, MaxColumn = 16384;
        private readonly Dictionary<Tuple<int, int>, string> _text = new Dictionary<Tuple<int, int>, string>();
        private readonly Dictionary<Tuple<int, int>, int> _color = new Dictionary<Tuple<int, int>, int>();
        internal Tuple<string, bool, bool, Range> LastFind;

        public Worksheet(Application application)
        {
            Application = application;
            Shapes = new Shapes(application);
        }

        public Application Application { get; private set; }
        public Range Cells { get { return new Range(this, 1, 1, MaxRow, MaxColumn); } }
        public Shapes Shapes { get; private set; }
        /// <summary>Raised when a cell's text or colour changes.</summary>
        public event EventHandler Changed;

        public string GetText(int row, int column)
        {
            string s;
            return _text.TryGetValue(Tuple.Create(row, column), out s) ? s : "";
        }

        public void SetText(int row, int column, string text)
        {
            if (string.IsNullOrEmpty(text)) _text.Remove(Tuple.Create(row, column));
            else _text[Tuple.Create(row, column)] = text;
            Changed?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The cell's fill colour as an OLE colour; white when none is set.</summary>
        public int GetColor(int row, int column)
        {
            int c;
            return _color.TryGetValue(Tuple.Create(row, column), out c) ? c : 16777215;
        }

        internal void SetColor(int row, int column, int color)
        {
            _color[Tuple.Create(row, column)] = color;
            Changed?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The filled cells inside a rectangle, row by row.</summary>
        internal IEnumerable<Tuple<int, int>> FilledCells(int row1, int column1, int row2, int column2)
        {
            return _text.Keys.Where(k => k.Item1 >= row1 && k.Item1 <= row2 && k.Item2 >= column1 && k.Item2 <= column2)
                .OrderBy(k => k.Item1).ThenBy(k => k.Item2).ToList();
        }
    }

    public class Range
    {
        private readonly Worksheet _sheet;
        private readonly int _row1, _column1, _row2, _column2;
        private readonly bool _rows;

        public Range(Worksheet sheet, int row1, int column1, int row2, int column2, bool rows = false)
        {
            _sheet = sheet; _row1 = row1; _column1 = column1; _row2 = row2; _column2 = column2; _rows = rows;
        }

        public int Row { get { return _row1; } }
        public int Column { get { return _column1; } }
        public object Text { get { return _sheet.GetText(_row1, _column1); } }
        public Areas Areas { get { return new AreaList(this); } }
        public Range Rows { get { return new Range(_sheet, _row1, _column1, _row2, _column2, true); } }
        public int Count { get { return _rows ? _row2 - _row1 + 1 : (_row2 - _row1 + 1) * (_column2 - _column1 + 1); } }
        public Range EntireColumn { get { return new Range(_sheet, 1, _column1, Worksheet.MaxRow, _column2); } }
        public Interior Interior { get { return new CellInterior(this); } }
        /// <summary>
        /// Every column counts as 48 points wide and every row as 15 high, Excel's default sizes,
        /// and AutoFit changes nothing, where Excel uses each column's and row's real size.
        /// </summary>
        public object Left { get { return (_column1 - 1) * 48.0; } }
        public object Top { get { return (_row1 - 1) * 15.0; } }
        public object Width { get { return (_column2 - _column1 + 1) * 48.0; } }
        public object Height { get { return (_row2 - _row1 + 1) * 15.0; } }

        /// <summary>The cell at a 1-based offset from this range's top-left; setting it stores the text.</summary>
        public dynamic this[object RowIndex, object ColumnIndex]
        {
            get { return new Range(_sheet, _row1 + Convert.ToInt32(RowIndex) - 1, _column1 + Convert.ToInt32(ColumnIndex) - 1, _row1 + Convert.ToInt32(RowIndex) - 1, _column1 + Convert.ToInt32(ColumnIndex) - 1); }
            set
            {
                object v = value;
                // Every value is stored as text, a Range giving its first cell's text, so numbers
                // come back as strings, where Excel keeps each value's type.
                _sheet.SetText(_row1 + Convert.ToInt32(RowIndex) - 1, _column1 + Convert.ToInt32(ColumnIndex) - 1,
                    v is Range ? ((Range)v).Text.ToString() : Convert.ToString(v));
            }
        }

        public object Select()
        {
            _sheet.Application.Selection = this;
            return true;
        }

        public object ClearContents()
        {
            foreach (var k in _sheet.FilledCells(_row1, _column1, _row2, _column2)) _sheet.SetText(k.Item1, k.Item2, null);
            return true;
        }

        public object AutoFit() { return true; }

        public string get_Address(object RowAbsolute = null, object ColumnAbsolute = null, XlReferenceStyle ReferenceStyle = XlReferenceStyle.xlA1, object External = null, object RelativeTo = null)
        {
            // Always the absolute A1 form, such as $B$3 or $B$3:$D$5; the arguments Excel uses for
            // relative, R1C1 and external references are ignored.
            string a = "$" + ColumnName(_column1) + "$" + _row1;
            return _row1 == _row2 && _column1 == _column2 ? a : a + ":$" + ColumnName(_column2) + "$" + _row2;
        }

        public static string ColumnName(int column)
        {
            string s = "";
            for (; column > 0; column = (column - 1) / 26) s = (char)('A' + (column - 1) % 26) + s;
            return s;
        }

        /// <summary>
        /// Searches the filled cells of this range row by row, starting after After and wrapping
        /// round, so After itself comes last. xlWhole compares the whole text, otherwise a part.
        /// </summary>
        public Range Find(object What, object After = null, object LookIn = null, object LookAt = null, object SearchOrder = null,
            XlSearchDirection SearchDirection = XlSearchDirection.xlNext, object MatchCase = null, object MatchByte = null, object SearchFormat = null)
        {
            // LookIn, SearchOrder, SearchDirection, MatchByte and SearchFormat are ignored, so the
            // search runs forward by rows over stored text; an omitted LookAt or MatchCase means
            // part and ignore case, where Excel reuses the last search's settings.
            _sheet.LastFind = Tuple.Create(Convert.ToString(What), LookAt is XlLookAt && (XlLookAt)LookAt == XlLookAt.xlWhole,
                MatchCase is bool && (bool)MatchCase, this);
            return FindNext(After);
        }

        public Range FindNext(object After = null)
        {
            var find = _sheet.LastFind;
            if (find == null) return null;
            Range within = find.Item4;
            Range after = After as Range ?? within;
            StringComparison comparison = find.Item3 ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            var hits = _sheet.FilledCells(within._row1, within._column1, within._row2, within._column2)
                .Where(k => find.Item2 ? string.Equals(_sheet.GetText(k.Item1, k.Item2), find.Item1, comparison)
                    : _sheet.GetText(k.Item1, k.Item2).IndexOf(find.Item1, comparison) >= 0).ToList();
            if (hits.Count == 0) return null;
            var hit = hits.FirstOrDefault(k => k.Item1 > after._row1 || k.Item1 == after._row1 && k.Item2 > after._column1) ?? hits[0];
            return new Range(_sheet, hit.Item1, hit.Item2, hit.Item1, hit.Item2);
        }

        // Public: the print button reads Selection.Areas through dynamic, which binds to the runtime class.
        public class AreaList : Areas
        {
            private readonly Range _range;
            public AreaList(Range range) { _range = range; }
            /// <summary>
            /// Always one area, the range itself, where Excel lists each block of a range made of
            /// several.
            /// </summary>
            public int Count { get { return 1; } }
            public Range this[int Index] { get { if (Index != 1) throw new ArgumentOutOfRangeException("Index"); return _range; } }
            public IEnumerator GetEnumerator() { yield return _range; }
        }

        private class CellInterior : Interior
        {
            private readonly Range _range;
            public CellInterior(Range range) { _range = range; }
            public object Color
            {
                // Gives the top-left cell's colour even when the cells differ, where Excel gives
                // null for mixed colours.
                get { return _range._sheet.GetColor(_range._row1, _range._column1); }
                set
                {
                    for (int r = _range._row1; r <= _range._row2; r++)
                        for (int c = _range._column1; c <= _range._column2; c++) _range._sheet.SetColor(r, c, Convert.ToInt32(value));
                }
            }
        }
    }

    public class Shapes
    {
        private readonly Application _application;
        public Shapes(Application application) { _application = application; }

        public Shape AddPicture(string Filename, Microsoft.Office.Core.MsoTriState LinkToFile, Microsoft.Office.Core.MsoTriState SaveWithDocument,
            float Left, float Top, float Width, float Height)
        {
            // Only logs the call; no picture is placed, unlike Excel.
            _application.WriteLog("AddPicture: " + Filename + " at " + Left + "," + Top);
            return new Shape();
        }
    }

    public class Shape { }

    /// <summary>The add-ins installed in this Excel: none.</summary>
    internal class AddInList : AddIns
    {
        public AddIn this[object Index] { get { throw new ArgumentOutOfRangeException("Index"); } }
        public int Count { get { return 0; } }
        public IEnumerator GetEnumerator() { yield break; }
    }
}

/// <summary>AddIns.Item(index) as the Excel type library has it; the embedded AddIns has only the indexer.</summary>
public static class AddInsStandInExtensions
{
    public static Microsoft.Office.Interop.Excel.AddIn Item(this Microsoft.Office.Interop.Excel.AddIns addIns, object index)
    {
        return addIns[index];
    }
}
