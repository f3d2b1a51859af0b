using System.Data;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper
{
    /// <summary>
    /// Name, type and length of one column of a SQL table, as read from INFORMATION_SCHEMA.
    /// </summary>
    internal class SqlTableInfo
    {
        public SqlTableInfo(string tableName, string columnName, SqlDbType columnSqlDbDataType, int? columnCharacterMaximumLength)
        {
            TableName = tableName;
            ColumnName = columnName;
            ColumnSqlDbDataType = columnSqlDbDataType;
            ColumnCharacterMaximumLength = columnCharacterMaximumLength;
        }

        public string TableName { get; }
        public string ColumnName { get; }
        public SqlDbType ColumnSqlDbDataType { get; }
        public int? ColumnCharacterMaximumLength { get; }
    }
}
