// Stands in for SpreadsheetGear (the in-memory spreadsheet engine part 008 wraps): the types and
// members 008 calls. Rows, columns and collection items count from 0, as in the engine.
using System.Collections;

namespace SpreadsheetGear
{
    public enum FileFormat { OpenXMLWorkbook, OpenXMLWorkbookMacroEnabled, Excel8, CSV, UnicodeText }

    /// <summary>Cell error values. GetData is the engine's own error for a value still being fetched.</summary>
    public enum ValueError { Null, Div0, Value, Ref, Name, Num, NA, GetData }

    public interface IWorkbookSet
    {
        IWorkbooks Workbooks { get; }
        IWorkbook ActiveWorkbook { get; }
        void Calculate();
        /// <summary>Registers a custom function for every workbook of the set.</summary>
        void Add(CustomFunctions.Function function);
        bool Contains(string functionName);
    }

    public interface IWorkbooks : IEnumerable
    {
        IWorkbook Add();
        IWorkbook Open(string fileName);
        IWorkbook Open(string fileName, string password);
        int Count { get; }
        IWorkbook this[int index] { get; }
        IWorkbook this[string name] { get; }
        IWorkbookSet WorkbookSet { get; }
    }

    public interface IWorkbook
    {
        void Activate();
        void Close();
        string FullName { get; set; }
        string Name { get; }
        bool IsModified { get; set; }
        INames Names { get; }
        void Save();
        void SaveAs(string fileName, FileFormat fileFormat);
        void SaveAs(string fileName, FileFormat fileFormat, string password);
        IWorkbookSet WorkbookSet { get; }
        IWorksheets Worksheets { get; }
        ISheet ActiveSheet { get; }
    }

    public interface IWorksheets : IEnumerable
    {
        IWorksheet Add();
        int Count { get; }
        IWorksheet this[int index] { get; }
        IWorksheet this[string name] { get; }
        IWorkbookSet WorkbookSet { get; }
    }

    public interface ISheet
    {
        /// <summary>Evaluates formula text (without the leading "=") on this sheet.</summary>
        object EvaluateValue(string formula);
        void CopyBefore(ISheet sheet);
        void CopyAfter(ISheet sheet);
        string Name { get; set; }
        /// <summary>Position in the workbook, from 0.</summary>
        int Index { get; }
        void Select();
        IWorkbook Workbook { get; }
        IWorkbookSet WorkbookSet { get; }
    }

    public interface IWorksheet : ISheet
    {
        bool AutoFilterMode { get; set; }
        IRange Cells { get; }
        /// <summary>All cells; indexed by an address or by first and last row and column.</summary>
        IRange Range { get; }
        INames Names { get; }
        IPageSetup PageSetup { get; }
        Shapes.IShapes Shapes { get; }
        void Protect(string password);
        void Unprotect(string password);
        bool ProtectContents { get; }
        IRange UsedRange { get; }
    }

    /// <summary>One or more rectangular areas of a sheet. Enumeration gives cells, or rows of Rows and columns of Columns.</summary>
    public interface IRange : IEnumerable
    {
        IRange this[int row, int column] { get; }
        IRange this[int row1, int column1, int row2, int column2] { get; }
        IRange this[string address] { get; }
        void Activate();
        void Select();
        string Address { get; }
        IAreas Areas { get; }
        void AutoFit();
        int CellCount { get; }
        int Count { get; }
        IRange Cells { get; }
        IRange Rows { get; }
        IRange Columns { get; }
        IRange EntireRow { get; }
        IRange EntireColumn { get; }
        void Clear();
        void ClearContents();
        void ClearFormats();
        void ClearOutline();
        int Row { get; }
        int Column { get; }
        int RowCount { get; }
        int ColumnCount { get; }
        double ColumnWidth { get; set; }
        double Height { get; }
        double Width { get; }
        bool Hidden { get; set; }
        bool Locked { get; set; }
        IFont Font { get; }
        string Formula { get; set; }
        bool HasFormula { get; }
        /// <summary>True when the cells agree: all hold formulas or none does.</summary>
        bool HasFormulaDefined { get; }
        object Value { get; set; }
        IRange Offset(int rowOffset, int columnOffset);
        IRange Intersect(IRange range);
        IRange Union(IRange range);
        IWorksheet Worksheet { get; }
        IWorkbookSet WorkbookSet { get; }
    }

    public interface IAreas
    {
        int Count { get; }
        IRange this[int index] { get; }
        IWorkbookSet WorkbookSet { get; }
    }

    public interface INames : IEnumerable
    {
        int Count { get; }
        IName this[int index] { get; }
    }

    public interface IName
    {
        string Name { get; }
        string RefersTo { get; set; }
        IRange RefersToRange { get; }
        void Delete();
    }

    public interface IFont
    {
        bool Bold { get; set; }
    }

    /// <summary>Print settings; margins in points.</summary>
    public interface IPageSetup
    {
        bool AlignMarginsHeaderFooter { get; set; }
        bool BlackAndWhite { get; set; }
        bool CenterHorizontally { get; set; }
        bool CenterVertically { get; set; }
        bool DifferentFirstPageHeaderFooter { get; set; }
        double HeaderMargin { get; set; }
        double FooterMargin { get; set; }
        double BottomMargin { get; set; }
        double LeftMargin { get; set; }
        double RightMargin { get; set; }
        double TopMargin { get; set; }
        bool PrintGridlines { get; set; }
        bool PrintHeadings { get; set; }
        string LeftHeader { get; set; }
        string LeftFooter { get; set; }
        string CenterHeader { get; set; }
        string CenterFooter { get; set; }
        string RightHeader { get; set; }
        string RightFooter { get; set; }
    }
}

namespace SpreadsheetGear.Shapes
{
    /// <summary>A drawing object of a sheet.</summary>
    public interface IShape
    {
        string Name { get; }
    }

    public interface IShapes : IEnumerable
    {
        int Count { get; }
        IShape this[int index] { get; }
    }
}
