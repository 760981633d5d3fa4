// Stand-in for the VBA project object model (Microsoft.Vbe.Interop) that part 003 reads to list
// the workbook's macros: one project with one standard module holding one procedure line per
// macro that the host registered with Application.Macros.
using System.Collections;
using System.Linq;

namespace Microsoft.Vbe.Interop
{
    public enum vbext_ComponentType { vbext_ct_StdModule = 1, vbext_ct_ClassModule = 2, vbext_ct_MSForm = 3, vbext_ct_Document = 100 }
    public enum vbext_ProcKind { vbext_pk_Proc = 0, vbext_pk_Let = 1, vbext_pk_Set = 2, vbext_pk_Get = 3 }

    public class VBE
    {
        private readonly Microsoft.Office.Interop.Excel.Application _application;
        public VBE(Microsoft.Office.Interop.Excel.Application application) { _application = application; }
        public IEnumerable VBProjects { get { yield return new VBProject(new CodeModule(_application.Macros.Keys.ToArray())); } }
    }

    public class VBProject
    {
        internal VBProject(CodeModule module) { VBComponents = new[] { new VBComponent { CodeModule = module } }; }
        public IEnumerable VBComponents { get; private set; }
    }

    public class VBComponent
    {
        public vbext_ComponentType Type { get { return vbext_ComponentType.vbext_ct_StdModule; } }
        public CodeModule CodeModule { get; internal set; }
    }

    public class CodeModule
    {
        private readonly string[] _procedures;
        internal CodeModule(string[] procedures) { _procedures = procedures; }

        public int CountOfDeclarationLines { get { return 0; } }
        /// <summary>One line per procedure and a last empty line.</summary>
        public int CountOfLines { get { return _procedures.Length + 1; } }
        public string get_ProcOfLine(int Line, out vbext_ProcKind ProcKind)
        {
            ProcKind = vbext_ProcKind.vbext_pk_Proc;
            return _procedures[Line - 1];
        }
        public int get_ProcCountLines(string ProcName, vbext_ProcKind ProcKind) { return 1; }
    }
}
