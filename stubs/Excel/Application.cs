// Stand-in for Microsoft Excel, which can't be had here. CreateObject("Excel.Application") finds
// Excel.Application by its full name once Excel.dll lies in the program's folder (stubs/setup puts it
// there). It holds only the members that ExcelQueryTable calls late-bound; a web query's Refresh
// downloads the page and writes the cell texts of the chosen HTML table into the sheet.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace Excel
{
    public class Application
    {
        public bool DisplayAlerts { get; set; } = true;
        public Workbooks Workbooks { get; } = new Workbooks();

        public void Quit()
        {
            Workbooks.Open.Clear();
        }
    }

    public class Workbooks
    {
        internal readonly List<Workbook> Open = new List<Workbook>();

        public Workbook Add()
        {
            Workbook book = new Workbook(this);
            Open.Add(book);
            return book;
        }
    }

    public class Workbook
    {
        private readonly Workbooks gWorkbooks;

        internal Workbook(Workbooks workbooks)
        {
            gWorkbooks = workbooks;
        }

        public Sheets Worksheets { get; } = new Sheets();

        public void Close()
        {
            gWorkbooks.Open.Remove(this);
        }
    }

    public class Sheets
    {
        public Worksheet Add()
        {
            return new Worksheet();
        }
    }

    public class Worksheet
    {
        // Cell values by row and column, both 1-based; empty cells are absent.
        internal readonly Dictionary<Tuple<int, int>, object> Values = new Dictionary<Tuple<int, int>, object>();

        public Worksheet()
        {
            QueryTables = new QueryTables(this);
        }

        public QueryTables QueryTables { get; }

        public Range Cells
        {
            get { return new Range(this, 1, 1, true); }
        }

        // A single cell in A1 notation, such as "A1" or "C12".
        public Range Range(string Cell1)
        {
            Match cell = Regex.Match(Cell1.ToUpperInvariant(), @"^([A-Z]+)([0-9]+)$");
            int column = cell.Groups[1].Value.Aggregate(0, (number, letter) => number * 26 + letter - 'A' + 1);
            return new Range(this, int.Parse(cell.Groups[2].Value), column, false);
        }
    }

    public class Range
    {
        private const int XL_CELL_TYPE_LAST_CELL = 11;

        private readonly Worksheet gSheet;
        private readonly int gColumn;
        private readonly bool gWholeSheet;

        internal Range(Worksheet sheet, int row, int column, bool wholeSheet)
        {
            gSheet = sheet;
            Row = row;
            gColumn = column;
            gWholeSheet = wholeSheet;
        }

        public int Row { get; }

        public object Value
        {
            get
            {
                object value;
                gSheet.Values.TryGetValue(Tuple.Create(Row, gColumn), out value);
                return value;
            }
            internal set
            {
                gSheet.Values[Tuple.Create(Row, gColumn)] = value;
            }
        }

        public Range Offset(int RowOffset, int ColumnOffset)
        {
            return new Range(gSheet, Row + RowOffset, gColumn + ColumnOffset, false);
        }

        public void Clear()
        {
            if (gWholeSheet)
                gSheet.Values.Clear();
            else
                gSheet.Values.Remove(Tuple.Create(Row, gColumn));
        }

        // Only xlCellTypeLastCell: the cell at the last used row and the last used column.
        public Range SpecialCells(int Type)
        {
            if (Type != XL_CELL_TYPE_LAST_CELL)
                throw new NotSupportedException("SpecialCells " + Type);
            int row = gSheet.Values.Keys.Select(cell => cell.Item1).DefaultIfEmpty(1).Max();
            int column = gSheet.Values.Keys.Select(cell => cell.Item2).DefaultIfEmpty(1).Max();
            return new Range(gSheet, row, column, false);
        }
    }

    public class QueryTables
    {
        private readonly Worksheet gSheet;
        internal readonly List<QueryTable> Items = new List<QueryTable>();

        internal QueryTables(Worksheet sheet)
        {
            gSheet = sheet;
        }

        public QueryTable Add(string Connection, Range Destination)
        {
            QueryTable query = new QueryTable(this, Connection, Destination);
            Items.Add(query);
            return query;
        }
    }

    public class QueryTable
    {
        private readonly QueryTables gQueryTables;
        private readonly string gConnection;
        private readonly Range gDestination;

        internal QueryTable(QueryTables queryTables, string connection, Range destination)
        {
            gQueryTables = queryTables;
            gConnection = connection;
            gDestination = destination;
        }

        // The number of the HTML table to import, 1-based, tables counted in document order.
        public string WebTables { get; set; }

        // Always runs in the foreground: returns once the rows are in the sheet.
        public bool Refresh(bool BackgroundQuery)
        {
            if (!gConnection.StartsWith("URL;"))
                throw new NotSupportedException(gConnection);
            string html;
            using (WebClient client = new WebClient { Encoding = Encoding.UTF8 })
                html = client.DownloadString(gConnection.Substring(4));
            List<List<string>> rows = ReadTable(html, int.Parse(WebTables));
            for (int row = 0; row < rows.Count; row++)
                for (int column = 0; column < rows[row].Count; column++)
                    if (rows[row][column].Length > 0)
                        gDestination.Offset(row, column).Value = rows[row][column];
            return true;
        }

        public void Delete()
        {
            gQueryTables.Items.Remove(this);
        }

        // The text of each cell of each row of the table with that number; rows of tables nested in
        // it are left out.
        private static List<List<string>> ReadTable(string html, int number)
        {
            List<List<string>> rows = new List<List<string>>();
            int tables = 0, depth = 0, cellStart = 0;
            foreach (Match tag in Regex.Matches(html, @"<(/?)(table|tr|td|th)\b[^>]*>", RegexOptions.IgnoreCase))
            {
                bool opening = tag.Groups[1].Length == 0;
                switch (tag.Groups[2].Value.ToLowerInvariant())
                {
                    case "table":
                        if (opening && ++tables == number)
                            depth = 1;
                        else if (depth > 0 && (depth += opening ? 1 : -1) == 0)
                            return rows;
                        break;
                    case "tr":
                        if (opening && depth == 1)
                            rows.Add(new List<string>());
                        break;
                    default:
                        if (depth != 1)
                            break;
                        if (opening)
                            cellStart = tag.Index + tag.Length;
                        else
                            rows[rows.Count - 1].Add(WebUtility.HtmlDecode(Regex.Replace(html.Substring(cellStart, tag.Index - cellStart), "<[^>]*>", "")).Trim());
                        break;
                }
            }
            return rows;
        }
    }
}
