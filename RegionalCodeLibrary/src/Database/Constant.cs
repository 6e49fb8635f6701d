/*
 * Holds the working database connection string and the stored procedure name that UpdateDatabase
 * calls to add records.
 */
namespace RegionalCodeLibrary.Database
{
    internal class Constant
    {
        // 工作数据库
        public const string CONNECTIONSTRING = @"Database=RegionalCodeWorks;Server=.\SQLEXPRESS;Integrated Security=SSPI;";
        // 增添记录
        public const string PROCEDURE_ADDRECORD = "Program.增添记录";

        private Constant()
        {
        }

    }
}
