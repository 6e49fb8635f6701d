/*
 * Holds the statistics site name, its region-code page address, and the web table index that
 * ExcelQueryTable.Query selects.
 */
namespace RegionalCodeLibrary.NET
{
    public class NetConst
    {
        // 统计局
        public const string GOV_DEFAULT = "www.stats.gov.cn";
        // 统计局地址
        public const string GOV_ADDRESS = @"http://www.stats.gov.cn/tjbz/xzqhdm/";
        // 行政区划代码下标
        public const string WEBTABLE_INDEX = "9";

        private NetConst()
        {
        }

    }
}
