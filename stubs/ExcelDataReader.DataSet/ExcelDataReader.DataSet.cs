// Stands in for ExcelDataReader.DataSet: IExcelDataReader.AsDataSet, which reads every sheet of the workbook
// into one DataTable of a DataSet, with ExcelDataSetConfiguration / ExcelDataTableConfiguration.
using System;
using System.Data;

namespace ExcelDataReader
{
    public class ExcelDataSetConfiguration
    {
        public Func<IExcelDataReader, ExcelDataTableConfiguration> ConfigureDataTable { get; set; }
    }

    public class ExcelDataTableConfiguration
    {
        /// <summary>The first row gives the column names and is not read as data.</summary>
        public bool UseHeaderRow { get; set; }
    }

    public static class ExcelDataReaderExtensions
    {
        public static DataSet AsDataSet(this IExcelDataReader self, ExcelDataSetConfiguration configuration = null)
        {
            configuration = configuration ?? new ExcelDataSetConfiguration();
            self.Reset();
            var result = new DataSet();
            do
            {
                var tableConfig = configuration.ConfigureDataTable?.Invoke(self) ?? new ExcelDataTableConfiguration();
                var table = new DataTable(self.Name);
                var rows = new System.Collections.Generic.List<object[]>();
                string[] header = null;
                while (self.Read())
                {
                    var values = new object[self.FieldCount];
                    for (int i = 0; i < values.Length; i++) values[i] = self.GetValue(i);
                    if (tableConfig.UseHeaderRow && header == null)
                        header = Array.ConvertAll(values, v => v == null || v is DBNull ? null : Convert.ToString(v));
                    else
                        rows.Add(values);
                }
                int columns = self.FieldCount;
                for (int i = 0; i < columns; i++)
                {
                    // A column without a header is named by its index (Column0, Column1, ...).
                    string name = header != null && i < header.Length && !string.IsNullOrWhiteSpace(header[i]) ? header[i] : "Column" + i;
                    // Repeated names get the column's index added, as DataTable wants them unique.
                    if (table.Columns.Contains(name)) name = name + "_" + i;
                    // A column takes the type of its values when they all share one; otherwise it holds objects.
                    Type type = null;
                    foreach (var row in rows)
                    {
                        if (i >= row.Length || row[i] == null || row[i] is DBNull) continue;
                        if (type == null) type = row[i].GetType();
                        else if (type != row[i].GetType()) { type = typeof(object); break; }
                    }
                    table.Columns.Add(name, type ?? typeof(object));
                }
                foreach (var row in rows)
                {
                    var dataRow = table.NewRow();
                    for (int i = 0; i < columns && i < row.Length; i++)
                        dataRow[i] = row[i] ?? DBNull.Value;
                    table.Rows.Add(dataRow);
                }
                result.Tables.Add(table);
            } while (self.NextResult());
            return result;
        }
    }
}
