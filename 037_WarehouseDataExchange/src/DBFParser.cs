using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;

namespace WarehouseDataExchange
{
    /// <summary>
    /// dBase III (.dbf) files: Save writes a table as character fields (names cut to 10 letters), Load reads one back.
    /// </summary>
    internal static class DBFParser
    {
        private static readonly Encoding encoding = new UTF8Encoding(false);

        public static void Save(DataTable table, string path)
        {
            if (Directory.Exists(path)) path = Path.Combine(path, table.TableName + ".dbf");
            int count = table.Columns.Count;
            string[][] values = new string[table.Rows.Count][];
            int[] widths = new int[count];
            for (int c = 0; c < count; c++) widths[c] = 1;
            for (int r = 0; r < table.Rows.Count; r++)
            {
                values[r] = new string[count];
                for (int c = 0; c < count; c++)
                {
                    object value = table.Rows[r][c];
                    string text = value is DateTime ? ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss") : Convert.ToString(value, CultureInfo.InvariantCulture);
                    values[r][c] = text;
                    widths[c] = Math.Min(254, Math.Max(widths[c], encoding.GetByteCount(text)));
                }
            }
            int recordLength = 1;
            foreach (int w in widths) recordLength += w;
            using (BinaryWriter writer = new BinaryWriter(File.Create(path)))
            {
                DateTime now = DateTime.Now;
                writer.Write((byte)0x03);
                writer.Write((byte)(now.Year - 1900)); writer.Write((byte)now.Month); writer.Write((byte)now.Day);
                writer.Write(table.Rows.Count);
                writer.Write((short)(32 + 32 * count + 1));
                writer.Write((short)recordLength);
                writer.Write(new byte[20]);
                for (int c = 0; c < count; c++)
                {
                    byte[] name = new byte[11];
                    string columnName = table.Columns[c].ColumnName.ToUpperInvariant();
                    Encoding.ASCII.GetBytes(columnName, 0, Math.Min(10, columnName.Length), name, 0);
                    writer.Write(name);
                    writer.Write((byte)'C');
                    writer.Write(new byte[4]);
                    writer.Write((byte)widths[c]);
                    writer.Write((byte)0);
                    writer.Write(new byte[14]);
                }
                writer.Write((byte)0x0D);
                foreach (string[] row in values)
                {
                    writer.Write((byte)' ');
                    for (int c = 0; c < count; c++)
                    {
                        byte[] field = new byte[widths[c]];
                        for (int i = 0; i < field.Length; i++) field[i] = (byte)' ';
                        byte[] text = encoding.GetBytes(row[c]);
                        Array.Copy(text, field, Math.Min(text.Length, field.Length));
                        writer.Write(field);
                    }
                }
                writer.Write((byte)0x1A);
            }
        }

        public static DataTable Load(string path)
        {
            DataTable table = new DataTable(Path.GetFileNameWithoutExtension(path));
            using (BinaryReader reader = new BinaryReader(File.OpenRead(path)))
            {
                reader.ReadBytes(4);
                int rows = reader.ReadInt32();
                int headerLength = reader.ReadInt16();
                reader.ReadInt16();
                reader.ReadBytes(20);
                List<int> widths = new List<int>();
                while (reader.BaseStream.Position < headerLength - 1)
                {
                    byte[] descriptor = reader.ReadBytes(32);
                    if (descriptor[0] == 0x0D) break;
                    table.Columns.Add(Encoding.ASCII.GetString(descriptor, 0, 11).TrimEnd('\0', ' '), typeof(string));
                    widths.Add(descriptor[16]);
                }
                reader.BaseStream.Position = headerLength;
                for (int r = 0; r < rows; r++)
                {
                    bool deleted = reader.ReadByte() == (byte)'*';
                    object[] row = new object[widths.Count];
                    for (int c = 0; c < widths.Count; c++)
                        row[c] = encoding.GetString(reader.ReadBytes(widths[c])).Trim();
                    if (!deleted) table.Rows.Add(row);
                }
            }
            return table;
        }
    }
}
