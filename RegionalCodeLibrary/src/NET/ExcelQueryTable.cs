/*
 * Runs an Excel web query through late-bound COM to pull one table from a web page into a
 * worksheet, then reads column A into a Code/Name DataTable. The constructor starts Excel and adds
 * a workbook and worksheet that every Query call reuses. Each call clears the sheet, adds a query
 * table, refreshes it synchronously and deletes it afterwards. Close must be called last to close
 * the workbook and quit Excel; the object cannot be used after that.
 */
using System;
using System.Data;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace RegionalCodeLibrary.NET
{
    public class ExcelQueryTable
    {
        // Excel 的 xlCellTypeLastCell
        private const int XL_CELL_TYPE_LAST_CELL = 11;

        private object gExcelApplication;
        private object gWorkbook;
        private object gWorksheet;
        private object gQueryTable;

        public ExcelQueryTable()
        {
            Initialize();
        }

        private void Initialize()
        {
            gExcelApplication = Interaction.CreateObject("Excel.Application", "");
            // Alerts stay off so closing the workbook and quitting give no prompts; Close turns
            // them back on just before Quit.
            NewLateBinding.LateSet(gExcelApplication, null, "DisplayAlerts", new object[] { false }, null, null);
            gWorkbook = NewLateBinding.LateGet(NewLateBinding.LateGet(gExcelApplication, null, "Workbooks", new object[] { }, null, null, null), null, "Add", new object[] { }, null, null, null);
            gWorksheet = NewLateBinding.LateGet(NewLateBinding.LateGet(gWorkbook, null, "Worksheets", new object[] { }, null, null, null), null, "Add", new object[] { }, null, null, null);
        }

        public void Close()
        {
            NewLateBinding.LateCall(gWorkbook, null, "Close", new object[] { }, null, null, null, true);
            gWorksheet = null;
            gWorkbook = null;
            NewLateBinding.LateSet(gExcelApplication, null, "DisplayAlerts", new object[] { true }, null, null);
            NewLateBinding.LateCall(gExcelApplication, null, "Quit", new object[] { }, null, null, null, true);
            gExcelApplication = null;
        }

        public DataTable Query(string address)
        {
            object __value;
            DataTable __table = GetDataTable();

            // Clears the results of an earlier Query so old rows are not read again.
            NewLateBinding.LateCall(NewLateBinding.LateGet(gWorksheet, null, "Cells", new object[] { }, null, null, null), null, "Clear", new object[] { }, null, null, null, true);
            // The URL; prefix makes this a web query connection, and its results land at A1.
            object[] Args = new object[]{ string.Format("URL;{0}", address), NewLateBinding.LateGet(gWorksheet, null, "Range", new object[] { "A1" }, null, null, null) };
            bool[] CopyBack = new bool[]{ false, true };
            gQueryTable = NewLateBinding.LateGet(NewLateBinding.LateGet(gWorksheet, null, "QueryTables", new object[] { }, null, null, null), null, "Add", Args, new string[]{ "Connection", "Destination" }, null, CopyBack);
            // When Add hands back the Destination argument, range A1 is reassigned from it.
            if (CopyBack[1])
                NewLateBinding.LateSetComplex(gWorksheet, null, "Range", new object[]{ "A1", Args[1] }, null, null, true, false);
            // Chooses which table on the page is imported, using the index from NetConst.
            NewLateBinding.LateSet(gQueryTable, null, "WebTables", new object[] { NetConst.WEBTABLE_INDEX }, null, null);
            // BackgroundQuery false makes Refresh wait for the data, so the reading below sees the
            // filled sheet.
            NewLateBinding.LateCall(gQueryTable, null, "Refresh", new object[] { false }, new string[]{ "BackgroundQuery" }, null, null, true);

            // Row number of the last used cell, e.g. 50 when the data ends in row 50; the loop
            // reads offsets 0 through that value down column A, with A1 at offset 0.
            int __rows = Conversions.ToInteger(NewLateBinding.LateGet(NewLateBinding.LateGet(NewLateBinding.LateGet(gWorksheet, null, "Cells", new object[] { }, null, null, null), null, "SpecialCells", new object[] { XL_CELL_TYPE_LAST_CELL }, null, null, null), null, "Row", new object[] { }, null, null, null));
            object __start = NewLateBinding.LateGet(gWorksheet, null, "Range", new object[] { "A1" }, null, null, null);
            for (int __i = 0; __i <= __rows; __i++)
            {
                object __cell = NewLateBinding.LateGet(__start, null, "Offset", new object[] { __i, 0 }, null, null, null);
                __value = NewLateBinding.LateGet(__cell, null, "Value", new object[] { }, null, null, null);
                // Empty cells return null and are skipped.
                if (__value != null)
                    AddRow(__table, __value.ToString());
            }

            // Removed so the next Query starts from a sheet with no query table.
            NewLateBinding.LateCall(gQueryTable, null, "Delete", new object[] { }, null, null, null, true);
            gQueryTable = null;
            return __table;
        }

        /// <summary>
        /// Each line must be a six-character numeric code followed by a name: "110000  北京市" gives
        /// code 110000 and name 北京市, with all spaces inside the name removed. Trimmed lines shorter
        /// than seven characters, or with a non-numeric code, are dropped.
        /// </summary>
        private void AddRow(DataTable table, string line)
        {
            line = line.Trim();
            if (line.Length < 7)
                return;
            string __code = line.Substring(0, 6);
            string __name = line.Substring(6).Trim();
            if (!Versioned.IsNumeric(__code))
                return;
            table.Rows.Add(__code, __name.Replace(" ", ""));
        }

        private DataTable GetDataTable()
        {
            DataTable __table = new DataTable("RegionalCode");
            __table.Columns.Add("Code");
            __table.Columns.Add("Name");
            return __table;
        }

    }
}
