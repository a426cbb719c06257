// Stands in for Excel's tables (ListObjects, ListObject, ListColumns, ListColumn, ListRows),
// kept as ClosedXML tables of the sheet.
using System;
using System.Collections;
using System.Linq;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Excel
{
    public class ListObjects : MarshalByRefObject, IEnumerable
    {
        private readonly Worksheet _sheet;
        internal ListObjects(Worksheet sheet) { _sheet = sheet; }
        public ApplicationClass Application => _sheet.Application;
        public object Parent => _sheet;
        public int Count => _sheet.Sheet.Tables.Count();

        public ListObject this[object Index]
        {
            get
            {
                var table = Errors.Item(_sheet.Sheet.Tables.ToList(), Index, (t, s) => string.Equals(t.Name, s, StringComparison.OrdinalIgnoreCase));
                return new ListObject(_sheet, table);
            }
        }

        /// <summary>Makes a table of a range (xlSrcRange); the first row holds the headers.</summary>
        public ListObject Add(object SourceType = null, object Source = null, object LinkSource = null, object XlListObjectHasHeaders = null,
            object Destination = null, object TableStyleName = null)
        {
            // Every argument but Source is ignored, so the first row always becomes the headers
            // and no table style is applied. Excel instead honours XlListObjectHasHeaders and
            // TableStyleName.
            var range = Source as Range ?? (Source is string s ? _sheet.Range(s) : _sheet.Application.Selection as Range) ?? throw Errors.Com();
            var a = range.Areas_[0];
            var table = _sheet.Sheet.Range(a.R1, a.C1, a.R2, a.C2).CreateTable();
            _sheet.Book.Saved = false;
            return new ListObject(_sheet, table);
        }

        public IEnumerator GetEnumerator() => _sheet.Sheet.Tables.Select(t => new ListObject(_sheet, t)).ToList().GetEnumerator();
    }

    public class ListObject : MarshalByRefObject
    {
        private readonly Worksheet _sheet;
        internal readonly IXLTable Table;
        internal ListObject(Worksheet sheet, IXLTable table) { _sheet = sheet; Table = table; }
        public ApplicationClass Application => _sheet.Application;
        public object Parent => _sheet;
        internal Range RangeOf(IXLRangeBase r) => new Range(_sheet, new[] { Excel.Range.ToArea(r) });

        public string Name { get => Table.Name; set => Table.Name = value; }
        public string DisplayName { get => Name; set => Name = value; }
        public Range Range => RangeOf(Table);
        public Range DataBodyRange => Table.DataRange == null ? null : RangeOf(Table.DataRange);
        public Range HeaderRowRange => Table.ShowHeaderRow ? RangeOf(Table.HeadersRow()) : null;
        public bool ShowAutoFilter { get => Table.ShowAutoFilter; set => Table.ShowAutoFilter = value; }
        public bool ShowHeaders { get => Table.ShowHeaderRow; set => Table.ShowHeaderRow = value; }
        public bool ShowTotals { get => Table.ShowTotalsRow; set => Table.ShowTotalsRow = value; }
        public ListColumns ListColumns => new ListColumns(this);
        public ListRows ListRows => new ListRows(this);

        public void Unlist() => _sheet.Sheet.Tables.Remove(Table.Name);
        public void Delete()
        {
            var a = Excel.Range.ToArea(Table);
            _sheet.Sheet.Tables.Remove(Table.Name);
            _sheet.Sheet.Range(a.R1, a.C1, a.R2, a.C2).Clear();
        }
    }

    public class ListColumns : MarshalByRefObject, IEnumerable
    {
        private readonly ListObject _list;
        internal ListColumns(ListObject list) { _list = list; }
        public ApplicationClass Application => _list.Application;
        public object Parent => _list;
        public int Count => _list.Table.Fields.Count();

        public ListColumn this[object Index]
        {
            get
            {
                var field = Errors.Item(_list.Table.Fields.ToList(), Index, (f, s) => string.Equals(f.Name, s, StringComparison.OrdinalIgnoreCase));
                return new ListColumn(_list, field);
            }
        }

        /// <summary>Adds a column at the given 1-based position, or after the last one.</summary>
        public ListColumn Add(object Position = null)
        {
            int count = Count;
            int pos = Position == null ? count + 1 : Convert.ToInt32(Position);
            if (pos > count) _list.Table.InsertColumnsAfter(1);
            else _list.Table.Column(pos).InsertColumnsBefore(1);
            return this[pos];
        }

        public IEnumerator GetEnumerator() => _list.Table.Fields.Select(f => new ListColumn(_list, f)).ToList().GetEnumerator();
    }

    public class ListColumn : MarshalByRefObject
    {
        private readonly ListObject _list;
        private readonly IXLTableField _field;
        internal ListColumn(ListObject list, IXLTableField field) { _list = list; _field = field; }
        public ApplicationClass Application => _list.Application;
        public object Parent => _list;
        public string Name { get => _field.Name; set => _field.Name = value; }
        public int Index => _field.Index + 1;
        public Range Range => _list.RangeOf(_field.Column);
        public Range DataBodyRange
        {
            get
            {
                var col = Excel.Range.ToArea(_field.Column);
                int first = col.R1 + (_list.Table.ShowHeaderRow ? 1 : 0), last = col.R2 - (_list.Table.ShowTotalsRow ? 1 : 0);
                return first > last ? null : new Range(((Worksheet)_list.Parent), new[] { new Area(first, col.C1, last, col.C2) });
            }
        }
        public void Delete() => _field.Delete();
    }

    public class ListRows : MarshalByRefObject
    {
        private readonly ListObject _list;
        internal ListRows(ListObject list) { _list = list; }
        public ApplicationClass Application => _list.Application;
        public object Parent => _list;
        public int Count => _list.DataBodyRange == null ? 0 : _list.DataBodyRange.Areas_[0].RowCount;
    }
}
