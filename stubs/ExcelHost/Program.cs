// Stand-in for Excel as the host of part 003, the workbook customization SynoLin.ThisWorkbook.
// It does Excel's and the VSTO runtime's part and no more: on its UI thread it creates the
// workbook class named below with a factory and a service provider, calls Initialize,
// InitializeDataBindings and FinishInitialization, shows the command bars and the cells of the
// active sheet, and on closing raises BeforeClose and calls OnShutdown. It also starts the
// serial event pump (stubs/serial) over the workbook's readers, as Windows' serial driver would
// raise their DataReceived.
// Start: ExcelHost.exe [cells.csv [macros.txt]]   (the CSV fills the sheet from A1, "" for none;
// macros.txt names the workbook's VBA macros, one a line)
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Tools;
using XL = Microsoft.Office.Interop.Excel;
using Office = Microsoft.Office.Core;

namespace ExcelHost
{
    public static class Program
    {
        /// <summary>The customization that the workbook's manifest names.</summary>
        public const string WorkbookClass = "SynoLin.ThisWorkbook, SynoLin";

        [STAThread]
        public static void Main(string[] args)
        {
            System.Windows.Forms.Application.EnableVisualStyles();
            System.Windows.Forms.Application.Run(new HostWindow(args));
        }
    }

    public class HostWindow : Form, IServiceProvider, IHostItemProvider, Microsoft.Office.Tools.Excel.Factory
    {
        private readonly ToolStrip _bar = new ToolStrip { LayoutStyle = ToolStripLayoutStyle.Flow, Dock = DockStyle.Top };
        // Mono draws column headers one column off, so the Name Box above the grid shows the address instead.
        private readonly DataGridView _grid = new DataGridView { Dock = DockStyle.Fill, VirtualMode = true, RowCount = 500, AllowUserToAddRows = false, ColumnHeadersVisible = false };
        private readonly Label _nameBox = new Label { Dock = DockStyle.Top, Height = 20 };
        private readonly ListBox _log = new ListBox { Dock = DockStyle.Bottom, Height = 120 };
        private bool _barPending, _updating;

        public HostWindow(string[] args)
        {
            Excel = new XL.Application();
            Sheet = (XL.Worksheet)Excel.ActiveSheet;
            Text = "Book1 - Excel";
            StartPosition = FormStartPosition.Manual;
            Location = new Point(0, 0);
            Size = new Size(1280, 800);
            for (int c = 1; c <= 52; c++) _grid.Columns.Add(XL.Range.ColumnName(c), XL.Range.ColumnName(c));
            _nameBox.Text = ((XL.Range)Excel.Selection).get_Address();
            _grid.CellValueNeeded += (s, e) => e.Value = Sheet.GetText(e.RowIndex + 1, e.ColumnIndex + 1);
            _grid.CellValuePushed += (s, e) => Sheet.SetText(e.RowIndex + 1, e.ColumnIndex + 1, Convert.ToString(e.Value));
            _grid.CellFormatting += (s, e) => e.CellStyle.BackColor = ColorTranslator.FromOle(Sheet.GetColor(e.RowIndex + 1, e.ColumnIndex + 1));
            _grid.RowPostPaint += (s, e) => _grid.Rows[e.RowIndex].HeaderCell.Value = (e.RowIndex + 1).ToString();
            _grid.SelectionChanged += (s, e) => SelectFromGrid();
            Controls.Add(_grid);
            Controls.Add(_log);
            Controls.Add(_nameBox);
            Controls.Add(_bar);
            Excel.Log += line => OnUi(() => _log.Items.Add(line));
            Excel.CommandBars.Changed += (s, e) => OnUi(ShowBarsLater);
            Excel.SelectionChanged += (s, e) => OnUi(SelectInGrid);
            Sheet.Changed += (s, e) => OnUi(_grid.Invalidate);
            if (args.Length > 0 && args[0].Length > 0) LoadCsv(args[0]);
            // The workbook's macros: the VBA module lists them, and Run logs each run (a macro does nothing and gives null).
            if (args.Length > 1)
                foreach (string name in File.ReadAllLines(args[1]).Select(l => l.Trim()).Where(l => l.Length > 0)) Excel.Macros[name] = a => null;
            Load += (s, e) => Open();
            FormClosing += (s, e) => e.Cancel = !Close(Workbook);
            // Excel's window is usable again once a dialog of the workbook has gone. Mono leaves it
            // disabled when a modal dialog ends by hiding itself, as the settings dialog does.
            var enabler = new Timer { Interval = 200 };
            enabler.Tick += (s, e) =>
            {
                if (!Enabled && !System.Windows.Forms.Application.OpenForms.Cast<Form>().Any(f => f.Modal && f.Visible)) Enabled = true;
            };
            enabler.Start();
            FormClosed += (s, e) => enabler.Dispose();
        }

        public XL.Application Excel { get; private set; }
        public XL.Worksheet Sheet { get; private set; }
        /// <summary>The customization, once it is open.</summary>
        public EntryPoint Workbook { get; private set; }

        /// <summary>The VSTO runtime's start: the workbook class is made and its entry points run in order.</summary>
        private void Open()
        {
            Workbook = (EntryPoint)Activator.CreateInstance(Type.GetType(Program.WorkbookClass, true), this, this);
            Workbook.Initialize();
            Workbook.InitializeDataBindings();
            Workbook.FinishInitialization();
            // Under Mono the serial readers the workbook holds get DataReceived from this pump.
            SerialStubs.SerialEventPump.Start(Workbook);
        }

        /// <summary>Excel's close: BeforeClose may cancel; otherwise the customization shuts down.</summary>
        private bool Close(EntryPoint workbook)
        {
            if (workbook == null) return true;
            bool cancel = false;
            ((Microsoft.Office.Tools.Excel.WorkbookBase)workbook).RaiseBeforeClose(ref cancel);
            if (cancel) return false;
            Workbook = null;
            workbook.OnShutdown();
            SerialStubs.SerialEventPump.Stop();
            return true;
        }

        public object GetService(Type serviceType) { return serviceType == typeof(IHostItemProvider) ? this : null; }

        public object GetHostObject(Type primaryType, string primaryCookie)
        {
            if (primaryType == typeof(XL.Application)) return Excel;
            throw new ArgumentException("No host object " + primaryCookie);
        }

        public ActionsPane CreateActionsPane(IServiceProvider serviceProvider, IHostItemProvider hostItemProvider, string primaryCookie, string identifier, object containerComponent)
        {
            return new ActionsPane();
        }

        public Microsoft.Office.Tools.Ribbon.RibbonFactory GetRibbonFactory() { return null; }

        private void OnUi(Action action)
        {
            if (IsHandleCreated && InvokeRequired) BeginInvoke(action); else action();
        }

        /// <summary>Many properties change at once while a bar is built, so the bar is redrawn once afterwards.</summary>
        private void ShowBarsLater()
        {
            if (_barPending || !IsHandleCreated) { _barPending = true; return; }
            _barPending = true;
            BeginInvoke((Action)ShowBars);
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (_barPending) { _barPending = false; ShowBarsLater(); }
        }

        private void ShowBars()
        {
            _barPending = false;
            _updating = true;
            _bar.SuspendLayout();
            _bar.Items.Clear();
            foreach (Office.CommandBar bar in Excel.CommandBars)
            {
                if (!bar.Visible) continue;
                foreach (Office.CommandBarControl control in bar.Controls)
                {
                    if (!control.Visible) continue;
                    _bar.Items.Add(ItemFor(control));
                }
                _bar.Items.Add(new ToolStripSeparator());
            }
            _bar.ResumeLayout();
            _updating = false;
        }

        private ToolStripItem ItemFor(Office.CommandBarControl control)
        {
            Office.CommandBarComboBox combo = control as Office.CommandBarComboBox;
            if (combo != null)
            {
                ToolStripComboBox box = new ToolStripComboBox { DropDownStyle = ComboBoxStyle.DropDownList, ToolTipText = control.TooltipText };
                for (int i = 1; i <= combo.ListCount; i++) box.Items.Add(combo.get_List(i));
                box.SelectedIndex = combo.ListIndex - 1;
                box.SelectedIndexChanged += (s, e) => { if (!_updating) combo.ListIndex = box.SelectedIndex + 1; };
                return box;
            }
            Office.CommandBarButton button = (Office.CommandBarButton)control;
            // An icon button whose picture cannot be shown here shows its tool tip as text.
            string text = button.Style == Office.MsoButtonStyle.msoButtonIcon && button.Picture == null ? button.TooltipText : button.Caption;
            return new ToolStripButton(text, null, (s, e) => button.Execute()) { ToolTipText = button.TooltipText };
        }

        private void SelectFromGrid()
        {
            if (_updating || _grid.SelectedCells.Count == 0) return;
            var cells = _grid.SelectedCells.Cast<DataGridViewCell>().ToList();
            _updating = true;
            Excel.Selection = new XL.Range(Sheet, cells.Min(c => c.RowIndex) + 1, cells.Min(c => c.ColumnIndex) + 1,
                cells.Max(c => c.RowIndex) + 1, cells.Max(c => c.ColumnIndex) + 1);
            _updating = false;
        }

        private void SelectInGrid()
        {
            XL.Range range = Excel.Selection as XL.Range;
            if (range != null) _nameBox.Text = range.get_Address();
            if (_updating || range == null || range.Row > _grid.RowCount || range.Column > _grid.ColumnCount) return;
            _updating = true;
            _grid.CurrentCell = _grid[range.Column - 1, range.Row - 1];
            _updating = false;
        }

        /// <summary>Fills the sheet from A1 with a comma-separated file; a field may be quoted with "".</summary>
        private void LoadCsv(string path)
        {
            string[] lines = File.ReadAllLines(path);
            for (int r = 0; r < lines.Length; r++)
            {
                List<string> fields = new List<string>();
                string field = "";
                bool quoted = false;
                for (int i = 0; i < lines[r].Length; i++)
                {
                    char ch = lines[r][i];
                    if (ch == '"' && quoted && i + 1 < lines[r].Length && lines[r][i + 1] == '"') { field += ch; i++; }
                    else if (ch == '"') quoted = !quoted;
                    else if (ch == ',' && !quoted) { fields.Add(field); field = ""; }
                    else field += ch;
                }
                fields.Add(field);
                for (int c = 0; c < fields.Count; c++) Sheet.SetText(r + 1, c + 1, fields[c]);
            }
        }
    }
}
