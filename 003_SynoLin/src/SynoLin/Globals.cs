/*
 * Holds static references to the workbook, its three sheets, the Office tools factory and the
 * ribbon collection, so any code in the project can reach them. The sheet, workbook and factory
 * properties accept one assignment and throw NotSupportedException on any later set. The ribbon
 * collection is built on its first read from the stored factory, so Factory must be assigned
 * before Ribbons is first read.
 */
namespace SynoLin
{
    using System;
    using Microsoft.VisualStudio.Tools.Applications.Runtime;
    using Excel=Microsoft.Office.Interop.Excel;
    
    
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    internal sealed partial class Globals
    {
        
        /// <summary>
        /// The setter writes only while the backing field is null. A second assignment throws, even
        /// when it passes the same reference, so the sheet cannot be replaced once it is set.
        /// </summary>
        internal static Sheet1 Sheet1
        {
            get
            {
                return Globals._Sheet1;
            }
            set
            {
                // Assigning null while the field is empty leaves it null, so a later non-null
                // assignment still succeeds.
                if ((Globals._Sheet1 == null))
                {
                    Globals._Sheet1 = value;
                    return;
                }
                throw new System.NotSupportedException();
            }
        }
        
        internal static Sheet2 Sheet2
        {
            get
            {
                return Globals._Sheet2;
            }
            set
            {
                if ((Globals._Sheet2 == null))
                {
                    Globals._Sheet2 = value;
                    return;
                }
                throw new System.NotSupportedException();
            }
        }
        
        internal static Sheet3 Sheet3
        {
            get
            {
                return Globals._Sheet3;
            }
            set
            {
                if ((Globals._Sheet3 == null))
                {
                    Globals._Sheet3 = value;
                    return;
                }
                throw new System.NotSupportedException();
            }
        }
        
        /// <summary>
        /// The private constructor means the class is used only through its static members.
        /// </summary>
        private Globals()
        {
        }

        internal static ThisWorkbook ThisWorkbook
        {
            get
            {
                return Globals._ThisWorkbook;
            }
            set
            {
                if ((Globals._ThisWorkbook == null))
                {
                    Globals._ThisWorkbook = value;
                    return;
                }
                throw new System.NotSupportedException();
            }
        }
        
        /// <summary>
        /// Ribbons builds its collection from this value, so it must be set before Ribbons is read.
        /// </summary>
        internal static global::Microsoft.Office.Tools.Excel.Factory Factory
        {
            get
            {
                return Globals._factory;
            }
            set
            {
                if ((Globals._factory == null))
                {
                    Globals._factory = value;
                    return;
                }
                throw new System.NotSupportedException();
            }
        }

        internal static ThisRibbonCollection Ribbons
        {
            get
            {
                // The collection is created on the first read and cached after that. If _factory
                // is still null at that point, the GetRibbonFactory call throws
                // NullReferenceException.
                if ((Globals._ThisRibbonCollection == null))
                {
                    Globals._ThisRibbonCollection = new ThisRibbonCollection(Globals._factory.GetRibbonFactory());
                }
                return Globals._ThisRibbonCollection;
            }
        }
    }
}
