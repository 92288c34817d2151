// The project's own CSV helper (namespace ImportExportMirotra.CSVHelper), which is missing from the tree; written
// from its callers (005 ImportExportDMSTelnevex, 037 ExImStruct) with the members they call. Files are UTF-8,
// comma-separated, one line per row; a value holding a comma, a quote or a line break is put in quotes (a quote
// doubled), values are written in the invariant culture. The reader takes the same form back into a table of
// text columns, named from the first line when it is a header row, else Column1, Column2, ...
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;

namespace ImportExportMirotra.CSVHelper
{
    public class CsvWriter : IDisposable
    {
        public bool DoNotWriteHeaders { get; set; }

        public void WriteCsv(DataTable table, string fileName)
        {
            using (StreamWriter writer = new StreamWriter(fileName, false, new UTF8Encoding(false)))
            {
                if (!DoNotWriteHeaders)
                {
                    List<string> names = new List<string>();
                    foreach (DataColumn column in table.Columns) names.Add(column.ColumnName);
                    WriteLine(writer, names);
                }
                foreach (DataRow row in table.Rows)
                {
                    if (row.RowState == DataRowState.Deleted) continue;
                    List<string> values = new List<string>();
                    foreach (object value in row.ItemArray) values.Add(value is DateTime ? ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss") : Convert.ToString(value, CultureInfo.InvariantCulture));
                    WriteLine(writer, values);
                }
            }
        }

        private static void WriteLine(TextWriter writer, List<string> values)
        {
            for (int i = 0; i < values.Count; i++)
            {
                if (i > 0) writer.Write(',');
                string value = values[i];
                if (value.IndexOfAny(new[] { ',', '"', '\r', '\n' }) >= 0) value = "\"" + value.Replace("\"", "\"\"") + "\"";
                writer.Write(value);
            }
            writer.Write("\r\n");
        }

        public void Dispose()
        {
        }
    }

    public class CsvReader : IDisposable
    {
        private readonly TextReader reader;

        public bool HasHeaderRow { get; set; }

        public CsvReader(string fileName)
        {
            reader = new StreamReader(fileName, Encoding.UTF8);
        }

        public DataTable ReadIntoDataTable()
        {
            DataTable table = new DataTable();
            List<string> record;
            bool first = true;
            while ((record = ReadRecord()) != null)
            {
                if (first && HasHeaderRow)
                {
                    foreach (string name in record) table.Columns.Add(name, typeof(string));
                    first = false;
                    continue;
                }
                first = false;
                while (table.Columns.Count < record.Count) table.Columns.Add("Column" + (table.Columns.Count + 1), typeof(string));
                table.Rows.Add(record.ToArray());
            }
            return table;
        }

        // One record: fields split at commas outside quotes; a record ends at a line break outside quotes.
        private List<string> ReadRecord()
        {
            int c = reader.Read();
            if (c < 0) return null;
            List<string> fields = new List<string>();
            StringBuilder field = new StringBuilder();
            bool quoted = false;
            for (; c >= 0; c = reader.Read())
            {
                if (quoted)
                {
                    if (c != '"') field.Append((char)c);
                    else if (reader.Peek() == '"') field.Append((char)reader.Read());
                    else quoted = false;
                }
                else if (c == '"') quoted = true;
                else if (c == ',') { fields.Add(field.ToString()); field.Length = 0; }
                else if (c == '\r' || c == '\n')
                {
                    if (c == '\r' && reader.Peek() == '\n') reader.Read();
                    break;
                }
                else field.Append((char)c);
            }
            fields.Add(field.ToString());
            return fields;
        }

        public void Dispose()
        {
            reader.Dispose();
        }
    }
}
