/*
 * Writes the rows behind a WinForms DataGrid to an Excel workbook through the xlsgen COM engine.
 * Export resolves the grid's data source to a DataView and asks GetColumns which fields to write
 * and under what headers. MakeCaption then writes the header row, and Export writes every cell as
 * text from row 2 down. Any exception is caught and passed to Logger instead of being rethrown.
 */
using System;
using System.Collections;
using System.Data;
using System.Windows.Forms;
using JalreTia.Managers;
using xlsgen;

namespace ExcelExport
{
    /// <summary>
    /// Provids methods to export DataGrid to Excel
    /// </summary>
    public class Exporter
    {
        /// <summary>
        /// Pairs the DataView field read for each cell with the header text written above it.
        /// </summary>
        private class Column
        {
            public string MappingName;
            
            public string ColumnName;
            
            public Column(string MappingName, string ColumnName)
            {
                this.MappingName = MappingName;
                this.ColumnName = ColumnName;
            }
        }

        /// <summary>
        /// Exports DataGrid content to Excel
        /// </summary>
        /// <param name="dg">DataGrid to be exported</param>
        /// <param name="fileName">Name of resulting Excel file</param>
        public static void Export(DataGrid dg, string fileName)
        {
            try
            {
                DataView dv;

                // A DataSet source needs DataMember to pick the table. A null DataSource matches
                // no branch, so GetType throws NullReferenceException, which ends up logged.
                if (dg.DataSource is DataSet)
                    dv = ((DataSet)dg.DataSource).Tables[dg.DataMember].DefaultView;
                else if (dg.DataSource is DataTable)
                    dv = ((DataTable)dg.DataSource).DefaultView;
                else if (dg.DataSource is DataView)
                    dv = (DataView)dg.DataSource;
                else
                    throw new Exception("Unknown DataSource '" + 
                        dg.DataSource.GetType() + "'");

                // An empty view returns before any workbook file is created.
                if (dv.Count == 0)
                    return;

                ArrayList columns = GetColumns(dg, dv);
                
                // create engine instance
                CoXlsEngine engine = new CoXlsEngineClass();

                // create Excel workbook
                IXlsWorkbook wb = engine.New(fileName);

                // add worksheet
                IXlsWorksheet ws = wb.AddWorksheet("sheet1");

                // transfer data to Excel via array
                object[,] values = new object[dv.Count, columns.Count];
                // Cells are copied in the view's current sort and filter order.
                for (int i = 0 ; i < dv.Count ; i++)
                    for (int j = 0 ; j < columns.Count ; j++)
                        values[i, j] = dv[i][((Column)columns[j]).MappingName];
                

                // write the caption row
                int left = 1;
                int top = 1;
                int width = columns.Count - 1;
                int height = dv.Count;
                // MakeCaption writes the caption at row top=1 and advances top to 2. The data loop
                // below uses the fixed offset i + 2 instead, so the two agree only while top
                // starts at 1.
                MakeCaption(ws, left, ref top, width, dv, columns);

                for(int i = 0; i < dv.Count; i++)
                {
                    for(int j = 0; j < columns.Count; j++)
                    {
                        // Rows and columns are 1-based, so view row 0, column 0 lands at row 2,
                        // column 1. Every value, numbers and dates included, is written as a text
                        // label, and DBNull becomes an empty string.
                        ws.set_Label(i + 2, j + 1, Convert.ToString(values[i, j]));
                    }
                }
                // save changes and close the workbook
                wb.Close();

                // release the engine
                System.Runtime.InteropServices.Marshal.ReleaseComObject(engine);
            }
            catch (Exception ex)
            {
				// Only the exception message is logged, under the "ExcelExport" source.
				Logger.RegisterMessage("ExcelExport", ex.Message);
            }
        }

        /// <summary>
        /// Prints caption row
        /// </summary>
        private static void MakeCaption(IXlsWorksheet ws, int left, ref int top, 
            int width, DataView dv, ArrayList columns)
        {
            // caption
            for (int c = 0 ; c < columns.Count ; c++)
                ws.set_Label(top, left + c, ((Column)columns[c]).ColumnName);
            
            // top is passed by ref so the caller sees the next free row.
            top += 1;
        }

        private static ArrayList GetColumns(DataGrid dg, DataView dv)
        {
            ArrayList columns = new ArrayList();
            DataGridTableStyle style;

            // Without a table style named after the view's table, every table column is exported
            // under its own name. Otherwise only the style's column styles are exported, in their
            // order, with their HeaderText.
            if (dg.TableStyles.Count == 0 || dg.TableStyles[dv.Table.TableName] == null)
            {
                foreach (DataColumn dc in dv.Table.Columns)
                    columns.Add(new Column(dc.ColumnName, dc.ColumnName));
            }
            else
            {
                style = dg.TableStyles[dv.Table.TableName];
                foreach (DataGridColumnStyle cs in style.GridColumnStyles)
                    columns.Add(new Column(cs.MappingName, cs.HeaderText));
            }

            return columns;
        }
    }
}
