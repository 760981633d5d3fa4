/*
 * Static fields of the Globals partial class that hold the workbook, its three sheets, the Office
 * tools Excel factory and the ribbon collection.
 */
namespace SynoLin
{
    internal sealed partial class Globals
    {
        /// <summary>
        /// These fields are private, so they are reached only through other members of Globals.
        /// </summary>
        private static ThisWorkbook _ThisWorkbook;
        private static Sheet1 _Sheet1;
        private static Sheet2 _Sheet2;
        private static Sheet3 _Sheet3;
        private static global::Microsoft.Office.Tools.Excel.Factory _factory;
        private static ThisRibbonCollection _ThisRibbonCollection;
    }

    /// <summary>The workbook's three worksheets; no code is attached to them.</summary>
    internal sealed partial class Sheet1 { }
    internal sealed partial class Sheet2 { }
    internal sealed partial class Sheet3 { }
}
