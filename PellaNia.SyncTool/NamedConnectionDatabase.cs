using System.Configuration;
using System.Data;
using System.Threading.Tasks;
using NPoco;

namespace PellaNia.SyncTool
{
	/// <summary>
	/// An NPoco database on SQL Server opened by the name of a connection string in app.config
	/// (NPoco 6 itself takes the connection string).
	/// </summary>
	internal class NamedConnectionDatabase : NPoco.Database
	{
		public NamedConnectionDatabase(string connectionStringName)
			: base(ConfigurationManager.ConnectionStrings[connectionStringName]?.ConnectionString
				?? throw new ConfigurationErrorsException($"Connection string '{connectionStringName}' is missing in the application configuration."),
				NPoco.DatabaseType.SqlServer2012, Microsoft.Data.SqlClient.SqlClientFactory.Instance)
		{
		}

		/// <summary>
		/// The callers pass the SQL arguments one by one; NPoco 6 takes them as an array (with a
		/// cancellation token).
		/// </summary>
		public Task<int> ExecuteAsync(string sql, params object[] args) => base.ExecuteAsync(sql, args);

		/// <summary>
		/// Reads all rows of the query into a table; the arguments fill @0, @1, ... in order.
		/// </summary>
		public async Task<DataTable> FetchDataTableAsync(string sql, params object[] args)
		{
			await OpenSharedConnectionAsync();
			try
			{
				using (var command = CreateCommand(Connection, CommandType.Text, sql, args))
				using (var reader = await command.ExecuteReaderAsync())
				{
					var dataTable = new DataTable();
					dataTable.Load(reader);
					return dataTable;
				}
			}
			finally
			{
				CloseSharedConnection();
			}
		}
	}
}
