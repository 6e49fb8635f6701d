/*
 * Finds the release links for region codes on the statistics page and turns them into a table of
 * addresses and dates. DownloadInformationsFromNet fetches the page through GetNetUpdateItems,
 * parses a date from each link text, and rebuilds the table that UpdateInformationsTable returns.
 * That property stays null until the first download. Dates are written as yyyyMMdd, the
 * eight-character form that UpdateDatabase stores as the start date.
 */
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic.CompilerServices;

namespace RegionalCodeLibrary.NET
{
    public class NetInformation
    {
        /// <summary>
        /// One release: the full link address and its date as yyyyMMdd.
        /// </summary>
        private struct NetUpdateInformationItem
        {
            public string Address;
            public string LastDate;
        }

        private struct NetUpdateItem
        {
            public string Address;
            public string Content;
        }

        public DataTable UpdateInformationsTable
        {
            get
            {
                return gUpdateInformationsTable;
            }
        }

        private NetUpdateInformationItem[] gNetUpdateInformations;
        private DataTable gUpdateInformationsTable;

        public NetInformation()
        {
            gNetUpdateInformations = new NetUpdateInformationItem[0];
        }

        private DataTable GetUpdateInformationsTable()
        {
            DataTable __table = new DataTable("UpdateInformations");
            __table.Columns.Add("Address");
            __table.Columns.Add("LastDate");
            foreach (NetUpdateInformationItem __item in gNetUpdateInformations)
                __table.Rows.Add(__item.Address, __item.LastDate);
            // Marks the added rows unchanged, so the table reports no pending changes.
            __table.AcceptChanges();
            return __table;
        }

        public void DownloadInformationsFromNet()
        {
            NetUpdateInformationItem __item;
            NetUpdateItem[] __items = GetNetUpdateItems();
            // Starts empty on every call, so each published page is listed once.
            gNetUpdateInformations = new NetUpdateInformationItem[0];
            // 去掉一级统计、及数据未上传的第一条
            Regex __r = new Regex(@"(?<date>2.*日)");
            // With five matched links the loop runs over indexes 0 to 2, leaving out the last two;
            // with fewer than three links it adds nothing.
            for (int __i = 0, __loop = __items.Length - 1 - 2; __i <= __loop; __i++)
            {
                NetUpdateItem item = __items[__i];
                __item = new NetUpdateInformationItem();
                __item.Address = item.Address;
                // The greedy pattern takes the text from the first 2 to the last 日, e.g.
                // 2009年12月31日 becomes 20091231 when parsed under the current culture; link text
                // without such a date makes ToDate throw and ends the download.
                __item.LastDate = Conversions.ToDate(__r.Match(item.Content).Value).ToString("yyyyMMdd");
                AppendItem(__item, ref gNetUpdateInformations);
            }
            gUpdateInformationsTable = GetUpdateInformationsTable();
        }

        private NetUpdateItem[] GetNetUpdateItems()
        {
            NetUpdateItem[] __items = new NetUpdateItem[0];
            NetUpdateItem __item;
            // Only anchors written exactly in this single-quoted, target='_blank' form whose text
            // contains 行政区划代码 are matched. The href group is the relative link.
            Regex __r = new Regex(@"<a href='(?<href>.*)' target='_blank' >(?<content>.*行政区划代码.*)</a>");
            WebClient __client = new WebClient();
            Stream __stream = __client.OpenRead(NetConst.GOV_ADDRESS);
            // Encoding.Default is the system ANSI code page; it must match the page encoding, or
            // the Chinese text in the pattern will not match.
            StreamReader __reader = new StreamReader(__stream, System.Text.Encoding.Default);
            string __html;
            // Closed even when the read fails, so the connection is given back.
            try
            {
                __html = __reader.ReadToEnd();
            }
            finally
            {
                __reader.Close();
                __stream.Close();
                __client.Dispose();
            }
            // The dot does not match newlines, so each match stays within one line of HTML.
            MatchCollection __matches = __r.Matches(__html);
            foreach (Match __match in __matches)
            {
                __item = new NetUpdateItem();
                // The href is joined to the page address exactly as found.
                __item.Address = NetConst.GOV_ADDRESS + __match.Groups["href"].Value;
                __item.Content = __match.Groups["content"].Value;
                AppendItem(__item, ref __items);
            }
            return __items;
        }

        /// <summary>
        /// Grows the array by one through a full copy on every call.
        /// </summary>
        private void AppendItem<T>(T value, ref T[] array)
        {
            array = (T[])Utils.CopyArray(array, new T[array.Length + 1]);
            array[array.Length - 1] = value;
        }

    }
}
