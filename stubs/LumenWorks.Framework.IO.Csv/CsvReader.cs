// Stand-in for LumenWorks.Framework.IO.Csv.CsvReader, written from the project's own calls:
// 002 DataImportService.CsvToDataTable builds it from a TextReader, a header flag and a delimiter
// and hands it to DataTable.Load. Fields may be quoted; inside quotes a doubled quote is one quote
// and delimiters and line breaks are kept. Empty lines are skipped, unquoted fields are trimmed.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Text;

namespace LumenWorks.Framework.IO.Csv
{
	public class CsvReader : IDataReader
	{
		private TextReader _reader;
		private readonly bool _hasHeaders;
		private readonly char _delimiter;
		private readonly char _quote = '"';
		private string[] _headers;
		private string[] _fields;
		private string[] _pending;
		private bool _eof;

		public CsvReader(TextReader reader, bool hasHeaders, char delimiter)
		{
			_reader = reader ?? throw new ArgumentNullException(nameof(reader));
			_hasHeaders = hasHeaders;
			_delimiter = delimiter;

			// The first record fixes the number of fields: it is the header row, or it is kept
			// back as the first data record.
			string[] first = ReadRecord();
			// Unlike the library, which reads nothing until the first Read or header lookup, this
			// stub takes the first record while it is being constructed, so a malformed or missing
			// first line already takes effect in the constructor.
			if (first == null)
			{
				_headers = new string[0];
			}
			else if (hasHeaders)
			{
				_headers = first;
			}
			else
			{
				_headers = new string[first.Length];
				for (int i = 0; i < first.Length; i++)
					_headers[i] = "Column" + i.ToString(CultureInfo.InvariantCulture);
				_pending = first;
			}
		}

		public int FieldCount => _headers.Length;

		public bool IsClosed => _reader == null;

		public int Depth => 0;

		public int RecordsAffected => -1;

		public bool Read()
		{
			if (IsClosed) throw new InvalidOperationException("The reader is closed.");
			string[] record = _pending ?? ReadRecord();
			_pending = null;
			if (record == null)
			{
				_fields = null;
				return false;
			}
			// The library by default raises its own MissingFieldCsvException or
			// MalformedCsvException for a record of the wrong length; this stub throws
			// InvalidDataException.
			if (record.Length != _headers.Length)
				throw new InvalidDataException(string.Format(CultureInfo.InvariantCulture,
					"CSV record has {0} fields, expected {1}.", record.Length, _headers.Length));
			_fields = record;
			return true;
		}

		/// <summary>
		/// The library's three-argument constructor also treats '#' as a comment character and
		/// skips lines that begin with it; this stub has no comment character, so such lines come
		/// back as ordinary records.
		/// </summary>
		private string[] ReadRecord()
		{
			while (!_eof)
			{
				List<string> fields = new List<string>();
				StringBuilder field = new StringBuilder();
				bool quoted = false;      // the current field started with a quote
				bool inQuotes = false;
				bool any = false;         // the line holds anything at all
				int c;
				while (true)
				{
					c = _reader.Read();
					if (c == -1)
					{
						_eof = true;
						// The library reports an unclosed quote with MalformedCsvException; this
						// stub throws InvalidDataException.
						if (inQuotes) throw new InvalidDataException("CSV field has no closing quote.");
						break;
					}
					char ch = (char)c;
					if (inQuotes)
					{
						if (ch == _quote)
						{
							if (_reader.Peek() == _quote)
							{
								_reader.Read();
								field.Append(_quote);
							}
							else
							{
								inQuotes = false;
							}
						}
						else
						{
							field.Append(ch);
						}
						continue;
					}
					if (ch == _delimiter)
					{
						fields.Add(Finish(field, quoted));
						field.Clear();
						quoted = false;
						any = true;
					}
					else if (ch == '\r' || ch == '\n')
					{
						if (ch == '\r' && _reader.Peek() == '\n') _reader.Read();
						break;
					}
					else if (ch == _quote && !quoted && field.ToString().Trim().Length == 0)
					{
						field.Clear();
						quoted = true;
						inQuotes = true;
						any = true;
					}
					else
					{
						field.Append(ch);
						any = true;
					}
				}
				if (!any) continue;
				fields.Add(Finish(field, quoted));
				return fields.ToArray();
			}
			return null;
		}

		private static string Finish(StringBuilder field, bool quoted)
		{
			// Text after a closing quote is kept as it stands; an unquoted field is trimmed.
			return quoted ? field.ToString() : field.ToString().Trim();
		}

		private string Field(int i)
		{
			if (_fields == null) throw new InvalidOperationException("No current record.");
			if (i < 0 || i >= _fields.Length) throw new IndexOutOfRangeException();
			return _fields[i];
		}

		public string this[int i] => Field(i);

		object IDataRecord.this[int i] => Field(i);

		object IDataRecord.this[string name] => Field(GetOrdinal(name));

		public string GetName(int i) => _headers[i];

		public int GetOrdinal(string name)
		{
			for (int i = 0; i < _headers.Length; i++)
				if (string.Equals(_headers[i], name, StringComparison.Ordinal)) return i;
			throw new ArgumentException("Unknown field name: " + name, nameof(name));
		}

		public string GetDataTypeName(int i) => typeof(string).FullName;

		public Type GetFieldType(int i) => typeof(string);

		public object GetValue(int i) => Field(i);

		public int GetValues(object[] values)
		{
			int n = Math.Min(values.Length, FieldCount);
			for (int i = 0; i < n; i++) values[i] = Field(i);
			return n;
		}

		public string GetString(int i) => Field(i);

		public bool IsDBNull(int i) => Field(i) == null;

		public bool GetBoolean(int i) => bool.Parse(Field(i));

		public byte GetByte(int i) => byte.Parse(Field(i), CultureInfo.CurrentCulture);

		public char GetChar(int i) => char.Parse(Field(i));

		public DateTime GetDateTime(int i) => DateTime.Parse(Field(i), CultureInfo.CurrentCulture);

		public decimal GetDecimal(int i) => decimal.Parse(Field(i), CultureInfo.CurrentCulture);

		public double GetDouble(int i) => double.Parse(Field(i), CultureInfo.CurrentCulture);

		public float GetFloat(int i) => float.Parse(Field(i), CultureInfo.CurrentCulture);

		public Guid GetGuid(int i) => Guid.Parse(Field(i));

		public short GetInt16(int i) => short.Parse(Field(i), CultureInfo.CurrentCulture);

		public int GetInt32(int i) => int.Parse(Field(i), CultureInfo.CurrentCulture);

		public long GetInt64(int i) => long.Parse(Field(i), CultureInfo.CurrentCulture);

		public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length) => throw new NotSupportedException();

		public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length)
		{
			string value = Field(i);
			if (buffer == null) return value.Length;
			int n = (int)Math.Max(0, Math.Min(length, value.Length - fieldoffset));
			value.CopyTo((int)fieldoffset, buffer, bufferoffset, n);
			return n;
		}

		public IDataReader GetData(int i) => throw new NotSupportedException();

		public DataTable GetSchemaTable()
		{
			DataTable schema = new DataTable("SchemaTable");
			schema.Columns.Add(SchemaTableColumn.ColumnName, typeof(string));
			schema.Columns.Add(SchemaTableColumn.ColumnOrdinal, typeof(int));
			schema.Columns.Add(SchemaTableColumn.ColumnSize, typeof(int));
			schema.Columns.Add(SchemaTableColumn.DataType, typeof(Type));
			schema.Columns.Add(SchemaTableColumn.AllowDBNull, typeof(bool));
			schema.Columns.Add(SchemaTableColumn.IsKey, typeof(bool));
			schema.Columns.Add(SchemaTableColumn.IsUnique, typeof(bool));
			for (int i = 0; i < _headers.Length; i++)
				schema.Rows.Add(_headers[i], i, int.MaxValue, typeof(string), true, false, false);
			return schema;
		}

		public bool NextResult() => false;

		public void Close()
		{
			if (_reader != null)
			{
				_reader.Dispose();
				_reader = null;
			}
			_fields = null;
			_pending = null;
		}

		public void Dispose() => Close();
	}
}
