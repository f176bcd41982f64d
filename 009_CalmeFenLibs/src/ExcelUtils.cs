/*
 * Writes DataTables into the first worksheet of an .xlsx workbook through EPPlus and reads such a
 * worksheet back into a typed DataTable. On the write path, WriteListaDatos copies column titles
 * into the table's captions and hands off to WriteDataTable. WriteDataTable builds one or two
 * styled header rows, protects read-only columns and writes every row through the private
 * WriteCell, which picks number formats and fills. On the read path, the header2Rows overload of
 * ExcelToDataTable infers a type per column from sampled cells and passes the resulting columns to
 * the typed overload, which reads rows until the first blank row. Every public entry point opens
 * the file afresh, switches worksheets to 0-based indexing and works on worksheet 0 only, while
 * cell addresses stay 1-based.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OfficeOpenXml;
using System.Data;
using CalmeFen.Interfaces;
using System.Drawing;
using CalmeFen.Interfaces.Exceptions;
using CalmeFen.Libs.Security;

namespace CalmeFen.Libs
{
    public class ExcelUtils
    {
        /// <summary>
        /// Index 0 only means the first sheet because each method sets IsWorksheets1Based to false
        /// before reading Worksheets.
        /// </summary>
        private const int K_FIRST_WORKSHEET = 0;
        /// <summary>
        /// Number of non-empty cells per column that InferDataTypeRange samples before
        /// InferDataType switches to the cheaper validation pass over the remaining rows.
        /// </summary>
        private const int K_INFER_DATA_TYPE_SAMPLE_SIZE = 20;

        public static void CreateExcel(string strFileName)
        {
            using (var pck = new ExcelPackage(new System.IO.FileInfo(strFileName)))
            {
                pck.Compatibility.IsWorksheets1Based = false;
                // The new sheet gets the name Hoja1, and cell A1 holds an empty string.
                pck.Workbook.Worksheets.Add("Hoja1").Cells[1, 1].Value = "";
                pck.Save();
            }
        }

        /// <summary>
        /// Takes the column before the row, the reverse of EPPlus's Cells[row, col], and saves the
        /// file after a single cell is written, so a batch of calls reopens and rewrites the file
        /// once per cell.
        /// </summary>
        public static void WriteCell(string fileName, Int32 iCol, Int32 iRow, object value, EnumIdTipoDato dataType)
        {
            using (var pck = new ExcelPackage(new System.IO.FileInfo(fileName)))
            {
                pck.Compatibility.IsWorksheets1Based = false;
                WriteCell(pck.Workbook.Worksheets[K_FIRST_WORKSHEET], iCol, iRow, value, dataType);
                pck.Save();
            }
        }

        /// <summary>
        /// A DateTime value always gets the dd/MM/yyyy format whatever dataType says. ReadCell
        /// later recognises that format, because its upper-cased form contains DD/MM/YY, so written
        /// dates read back as DateTime.
        /// </summary>
        private static void WriteCell(ExcelWorksheet worksheet, Int32 iCol, Int32 iRow, object value, EnumIdTipoDato dataType)
        {
            var cell = worksheet.Cells[iRow, iCol];
            cell.Value = value;

            if (value is DateTime)
            {
                cell.Style.Numberformat.Format = "dd/MM/yyyy";
            }
            else if (dataType == EnumIdTipoDato.Moneda) {
                cell.Style.Numberformat.Format = "$#,##0.00";
            }
            else if (dataType == EnumIdTipoDato.color)
            {
                cell.Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid;
                // For color columns the value itself is the colour text, parsed as an HTML colour
                // such as "#FF0000" or a named colour, and used as a solid background.
                cell.Style.Fill.BackgroundColor.SetColor(ColorTranslator.FromHtml(value.ToString()));
            }
            // This is a separate if rather than part of the chain, so a percentage format replaces
            // any format set above. The escaped % shows a literal percent sign without scaling:
            // 12.5 displays as 12.50%.
            if (dataType == EnumIdTipoDato.porcentaje) {
                cell.Style.Numberformat.Format = "#,##0.00\\%";
            }
        }
        /// <summary>
        /// Datos must hold a DataTable, because the cast fails otherwise. Captions are set on the
        /// caller's own table, and fields missing from the table are skipped. The sheet is written
        /// without the field-name row and without help comments.
        /// </summary>
        public static void WriteListaDatos(string strFileName, ListaDatos oListaDatos, bool decrypt)
        { 
            var oDT = (System.Data.DataTable) oListaDatos.Datos;

            foreach (var col in oListaDatos.Columnas.OrderBy(c => c.OrdenColumna))
            {
                var oDC = oDT.Columns[col.field];
                if (oDC != null) oDC.Caption = col.title;
            }

            WriteDataTable(strFileName, oDT, false, oListaDatos.Columnas, null, decrypt);
        }
        /// <summary>
        /// Scans columns 1 to iCantCols of one row using the raw cell values. A cell holding only
        /// spaces still counts as data. ExcelToDataTable uses this as its loop condition, so
        /// reading stops at the first fully blank row.
        /// </summary>
        private static bool RowHasData(ExcelWorksheet worksheet, Int32 iRow, Int32 iCantCols)
        {
            for (int j = 1; j <= iCantCols; j++)
            {
                var celda = worksheet.Cells[iRow, j];
                var col = celda.Value;
                if (col != null && !string.IsNullOrEmpty(col.ToString())) return true;
            }
            return false;
        }
        /// <summary>
        /// With no columns given, one column is made per DataColumn. An existing file keeps its
        /// other content, because cells are overwritten in place rather than cleared, and Hoja1 is
        /// added only when the workbook has no sheets.
        /// </summary>
        public static void WriteDataTable(string strFileName, System.Data.DataTable oDT, bool blnAgregarNombreCampoComoHeader,
            IEnumerable<IColumn> oColumns, Dictionary<string, string> helps = null, bool decrypt = false)
        {
            if (oColumns == null) oColumns = CreateColumnsFromDataColumns(oDT.Columns);

            using (ExcelPackage pck = new ExcelPackage(new System.IO.FileInfo(strFileName)))
            {
                pck.Compatibility.IsWorksheets1Based = false;
                if (pck.Workbook.Worksheets.Count == 0)
                {
                    pck.Workbook.Worksheets.Add("Hoja1");
                }
                ExcelWorksheet worksheet = pck.Workbook.Worksheets[K_FIRST_WORKSHEET];

                //determinamos si hay columnas de solo lectura para protegerlas
                if (oColumns.Where(c => c.isReadOnly).Count() > 0)
                {
                    worksheet.Protection.IsProtected = true;
                    worksheet.Protection.AllowSelectLockedCells = true;
                    worksheet.Protection.AllowSelectUnlockedCells = true;
                }

                int iCol = 1;
                foreach (var col in oColumns)
                {
                    if (!string.IsNullOrEmpty(col.title))
                    {
                        string title = col.title;
                        // Primary-key columns are marked with a key symbol in front of their
                        // title.
                        if (oDT.PrimaryKey.Contains(oDT.Columns[col.field])) title = "🔑 " + title;
                        worksheet.Cells[1, iCol].Value = title;

                        worksheet.Cells[1, iCol].Style.Locked = col.isReadOnly;

                        worksheet.Cells[1, iCol].Style.Font.Bold = true;
                        worksheet.Cells[1, iCol].Style.Font.Color.SetColor(Color.White);
                        worksheet.Cells[1, iCol].Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid;

                        // Header colour signals whether a value is required: CadetBlue for
                        // nullable columns and IndianRed for columns that disallow DBNull.
                        if (oDT.Columns[col.field].AllowDBNull)
                        {
                            worksheet.Cells[1, iCol].Style.Fill.BackgroundColor.SetColor(Color.CadetBlue);
                        }
                        else
                        {
                            worksheet.Cells[1, iCol].Style.Fill.BackgroundColor.SetColor(Color.IndianRed);
                        }

                        //agregamos textos de ayuda si hay
                        if (helps != null && helps.ContainsKey(col.field))
                        {
                            string help = helps[col.field];
                            // Help text becomes an Excel cell comment on the header, with CalmeFen
                            // as its author.
                            if (!string.IsNullOrEmpty(help)) worksheet.Cells[1, iCol].AddComment(help, "CalmeFen");
                        }
                        // Width grows with title length: a six-letter title such as "Nombre" gives
                        // a width of 8.4.
                        worksheet.Column(iCol).Width = 1.4 * col.title.Length;

                        // Row 2 holds the raw field names. ExcelToDataTable takes column names
                        // from row firstDataRow - 1, which is row 2 for its default of 3, so a
                        // sheet written this way can be read back by field name.
                        if (blnAgregarNombreCampoComoHeader)
                        {
                            worksheet.Cells[2, iCol].Value = col.field;
                            worksheet.Cells[2, iCol].Style.Font.Bold = true;
                            worksheet.Cells[2, iCol].Style.Font.Color.SetColor(Color.White);
                            worksheet.Cells[2, iCol].Style.Font.Size = 8;
                            worksheet.Cells[2, iCol].Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid;
                            worksheet.Cells[2, iCol].Style.Locked = col.isReadOnly;

                            if (!oDT.Columns[col.field].AllowDBNull)
                            {
                                worksheet.Cells[2, iCol].Style.Fill.BackgroundColor.SetColor(Color.IndianRed);
                            }
                            else
                            {
                                worksheet.Cells[2, iCol].Style.Fill.BackgroundColor.SetColor(Color.CadetBlue);
                            }
                        }
                    }
                    // The counter advances even for columns with an empty title. Header and data
                    // positions therefore both follow the order of oColumns, and untitled columns
                    // get data under a blank header.
                    iCol++;
                }

                // Data starts right below the header rows: row 2 with one header row, row 3 when
                // the field-name row is added.
                Int32 iStartRow = 0;

                if (blnAgregarNombreCampoComoHeader)
                {
                    iStartRow = 3;
                }
                else
                {
                    iStartRow = 2;
                }

                for (int i = 0; i <= oDT.Rows.Count - 1; i++)
                {
                    iCol = 1;
                    foreach (var col in oColumns)
                    {
                        // Encrypted columns come out either decrypted or masked, depending on the
                        // decrypt flag.
                        var value = GetValue(oDT.Rows[i], col, decrypt);

                        WriteCell(worksheet, iCol, i + iStartRow, value, col.dataType);
                        worksheet.Cells[i + iStartRow, iCol].Style.Locked = col.isReadOnly;

                        // Read-only data cells get a light grey fill so they stand apart from the
                        // editable, unlocked ones.
                        if (col.isReadOnly)
                        {
                            worksheet.Cells[i + iStartRow, iCol].Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid;
                            worksheet.Cells[1, iCol].Style.Fill.PatternType = OfficeOpenXml.Style.ExcelFillStyle.Solid;
                            worksheet.Cells[i + iStartRow, iCol].Style.Fill.BackgroundColor.SetColor(Color.LightGray);
                        }
                        iCol++;
                    }
                }

                // The workbook is saved once at the end, so an exception while building rows
                // leaves the file on disk unchanged.
                pck.Save();
            }
        }

        /// <summary>
        /// For an encrypted column this returns the decrypted text when decrypt is true and the
        /// mask "***" otherwise. Other columns return the raw field value, which may be
        /// DBNull.Value.
        /// </summary>
        private static object? GetValue(DataRow r, IColumn col, bool decrypt)
        {
            if (col.encrypted)
            {
                if (decrypt)
                {
                    return Criptography.DesEncriptar(r[col.field].UnboxFromDbString());
                } 
                else
                {
                    return "***";
                }
            } 
            

            return r[col.field];
                
        }

        /// <summary>
        /// Used when WriteDataTable gets no column list. Titles come from captions, and a
        /// DataColumn's caption falls back to its column name, so every column gets a header.
        /// </summary>
        private static IEnumerable<IColumn> CreateColumnsFromDataColumns(DataColumnCollection columns)
        {
            var columnList = new List<Column>();
            foreach (DataColumn dc in columns)
            {
                columnList.Add(CreateColumnFromDataColumn(dc));
            }
            return columnList;
        }
        /// <summary>
        /// Only field and title are set, and every other Column property keeps its default.
        /// </summary>
        private static Column CreateColumnFromDataColumn(DataColumn dc)
        {
            return new Column() { field = dc.ColumnName, title = dc.Caption };
        }
        /// <summary>
        /// Column count comes from the contiguous non-empty cells of row 1, starting at column A.
        /// Column names come from row firstDataRow - 1, and each name is matched case-insensitively
        /// against columns to get its type. Names with no match become string columns.
        /// </summary>
        public static System.Data.DataTable ExcelToDataTable(string strFilename, IEnumerable<IColumn> columns,
            Dictionary<String, object> defaults, int firstDataRow = 3)
        {
            System.Data.DataTable oDataTable = new System.Data.DataTable();

            using (ExcelPackage pck = new ExcelPackage(new System.IO.FileInfo(strFilename)))
            {
                pck.Compatibility.IsWorksheets1Based = false;
                ExcelWorksheet worksheet = pck.Workbook.Worksheets[K_FIRST_WORKSHEET];


                //add columns                
                int j = 1;
                while (worksheet.Cells[1, j].Value != null)
                {
                    string columnName = Convert.ToString(worksheet.Cells[firstDataRow - 1, j].Value).Trim();
                    var col = columns.Where(c => c.field.ToUpper() == columnName.ToUpper()).FirstOrDefault();

                    Type type;

                    if (col != null)
                    {
                        type = DataType.Obtener(col.dataType).Type;
                    }
                    else
                    {
                        type = "".GetType();
                    }

                    string strOriginalColumnName = columnName;

                    //evitar que se ingresen nombres de columna repetidos
                    int i = 1;
                    // Repeated sheet names get numbered suffixes: three "Codigo" headers become
                    // Codigo, Codigo_1 and Codigo_2.
                    while (oDataTable.Columns.Contains(columnName))
                    {
                        columnName = string.Format("{0}_{1}", strOriginalColumnName, i);
                        i++;
                    }
                    oDataTable.Columns.Add(new System.Data.DataColumn(columnName, type));
                    j++;
                }

                if (defaults != null)
                {
                    foreach (var field in defaults.Keys)
                    {
                        // Adds a default column that the sheet header lacks. A field that is
                        // already in the table is skipped, so the same name is not added twice.
                        if (oDataTable.Columns.IndexOf(field) == -1)
                        {
                            oDataTable.Columns.Add(new DataColumn(field, defaults[field].GetType()));
                        }
                    }
                }

                // Conversion errors from all rows are gathered here and thrown together after the
                // last row, so the caller sees every bad cell at once and gets no table.
                var errors = new ValidationException();

                //add rows
                for (int i = firstDataRow; RowHasData(worksheet, i, oDataTable.Columns.Count); i++)
                {

                    var row = oDataTable.NewRow();
                    for (int col = 1; col <= oDataTable.Columns.Count; col++)
                    {
                        var value = ReadCell(worksheet, col, i).IsNull((object)DBNull.Value);
                        // Empty strings become DBNull, so a blank text cell in a typed column does
                        // not fail conversion.
                        if (value is string && string.IsNullOrEmpty((string)value)) value = DBNull.Value;
                        try
                        {
                            // The DataTable converts the value to the column type, and a failure,
                            // such as "abc" going into an Int32 column, is caught and recorded.
                            row[col - 1] = value;
                        }
                        catch (Exception e)
                        {
                            Log.wl("ExcelUtils.ExcelToDataTable", e);
                            var c = columns.Where(x => x.field.ToUpper() == oDataTable.Columns[col - 1].ColumnName.ToUpper()).FirstOrDefault();
                            var title = c.IsNull(col.ToString(), c?.title);
                            // The reported row is the 1-based sheet row, the same number the user
                            // sees in Excel.
                            errors.AgregarError(value + " no es un dato válido para la columna " + title +
                                " en la fila " + i);
                        }
                    }
                    if (defaults != null)
                    {
                        foreach (var field in defaults.Keys)
                        {
                            // A default only fills a cell that was read as empty, and a value
                            // present in the sheet wins.
                            if (row[field] == null || row[field] is DBNull) row[field] = defaults[field];
                        }
                    }
                    oDataTable.Rows.Add(row);
                }

                if (errors.Mensajes.Count > 0) throw errors;

            }
            return oDataTable;
        }

        /// <summary>
        /// Builds the column list from the sheet itself. With header2Rows the names come from row 2
        /// and data starts at row 3; otherwise the names come from row 1 and data starts at row 2.
        /// The typed overload then reopens the file to read the rows with these columns.
        /// </summary>
        public static Tuple<DataTable, IEnumerable<IColumn>> ExcelToDataTable(string strFilename, bool header2Rows)
        {
            var columns = new List<IColumn>();

            int firstDataRow = 0;
            if (header2Rows) firstDataRow = 3;
            else firstDataRow = 2;

            var usedColumnNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            using (ExcelPackage pck = new ExcelPackage(new System.IO.FileInfo(strFilename)))
            {
                pck.Compatibility.IsWorksheets1Based = false;
                ExcelWorksheet worksheet = pck.Workbook.Worksheets[K_FIRST_WORKSHEET];

                int columnIndex = 1;

                while (worksheet.Cells[1, columnIndex].Value != null)
                {
                    string columnName = Convert.ToString(worksheet.Cells[firstDataRow - 1, columnIndex].Value).Trim();
                    string strOriginalColumnName = columnName;

                    //evitar que se ingresen nombres de columna repetidos
                    int iCambio = 1;
                    // Repeated names get a plain numeric suffix, compared without regard to case:
                    // "Total" followed by "total" gives Total and total1.
                    while (usedColumnNames.Contains(columnName))
                    {
                        columnName = string.Format("{0}{1}", strOriginalColumnName, iCambio);
                        iCambio++;
                    }
                    usedColumnNames.Add(columnName);

                    var dt = InferDataType(firstDataRow, worksheet, columnIndex);
                  
                    
                    Column col = new Column(columnName, columnName, dt.id, true, columnIndex);

                    columns.Add(col);
                    columnIndex++;
                }
            }

            return new Tuple<DataTable, IEnumerable<IColumn>>(ExcelToDataTable(strFilename, columns, null, firstDataRow), columns);
        }

        /// <summary>
        /// Dimension is null on an empty sheet, which gives a last row of 0 so no rows are scanned.
        /// The first 20 non-empty cells decide a candidate type. When the column is Text or the
        /// whole used range was already read, that candidate stands; otherwise the rest is checked.
        /// Example: integers in rows 3–22 of a sheet ending at row 100 lead to validation of rows
        /// 23–100.
        /// </summary>
        private static DataType InferDataType(int firstDataRowIndex, ExcelWorksheet worksheet, int columnIndex)
        {
            int lastRowIndex = worksheet.Dimension?.End.Row ?? 0;

            var inferredType = InferDataTypeRange(firstDataRowIndex, lastRowIndex, worksheet, columnIndex, K_INFER_DATA_TYPE_SAMPLE_SIZE, out int lastProcessedRowIndex);

            if (inferredType.id == EnumIdTipoDato.Texto || lastProcessedRowIndex >= lastRowIndex)
            {
                //the whole sheet was analyzed
                return inferredType;
            }

            return ValidateInferredDataType(inferredType, lastProcessedRowIndex + 1, lastRowIndex, worksheet, columnIndex);
        }
        /// <summary>
        /// Null and blank cells are skipped. The first Text value, or a second kind of value,
        /// settles the result as Text. lastProcessedRowIndex starts at firstRowIndex - 1, so an
        /// empty range reports that no row was read. A limit of 0 or less means no limit.
        /// </summary>
        private static DataType InferDataTypeRange(int firstRowIndex, int lastRowIndex,
            ExcelWorksheet worksheet, int columnIndex, int maxNonEmptyRowsToRead, out int lastProcessedRowIndex)
        {
            //check all existing types types
            bool hasInteger = false;
            bool hasDecimal = false;
            bool hasDate = false;
            bool hasTime = false;
            bool hasBoolean = false;

            int nonEmptyRowsRead = 0;
            lastProcessedRowIndex = firstRowIndex - 1;
            for (int rowIndex = firstRowIndex; rowIndex <= lastRowIndex; rowIndex++)
            {
                lastProcessedRowIndex = rowIndex;
                var cellValue = ReadCell(worksheet, columnIndex, rowIndex);
                if (cellValue == null) continue;
                if (cellValue is string)
                {
                    cellValue = ((string)cellValue).Trim();
                    if (string.IsNullOrEmpty((string)cellValue)) continue;
                }

                nonEmptyRowsRead++;
                var valueDataType = InferValueDataType(cellValue);

                if (valueDataType.id == EnumIdTipoDato.Texto)
                {
                    return DataType.Obtener(EnumIdTipoDato.Texto);
                }
                else if (valueDataType.id == EnumIdTipoDato.Entero)
                {
                    hasInteger = true;
                }
                else if (valueDataType.id == EnumIdTipoDato.Decimal)
                {
                    hasDecimal = true;
                }
                else if (valueDataType.id == EnumIdTipoDato.Fecha)
                {
                    hasDate = true;
                }
                else if (valueDataType.id == EnumIdTipoDato.hora)
                {
                    hasTime = true;
                }
                else if (valueDataType.id == EnumIdTipoDato.boolean)
                {
                    hasBoolean = true;
                }
                else
                {
                    //just to cover this in case we are adding new types without handling it here
                    return DataType.Obtener(EnumIdTipoDato.Texto);
                }

                // Integer and decimal count as one kind, so 5 followed by 2.5 stays numeric, while
                // 5 followed by a date turns into Text.
                if (GetDetectedKindCount(hasInteger, hasDecimal, hasDate, hasTime, hasBoolean) > 1)
                {
                    return DataType.Obtener(EnumIdTipoDato.Texto);
                }

                // Counts non-empty cells, not rows scanned, so blank rows in the range do not use
                // up the sample.
                if (maxNonEmptyRowsToRead > 0 && nonEmptyRowsRead >= maxNonEmptyRowsToRead)
                {
                    break;
                }
            }


            return ResolveInferredDataType(nonEmptyRowsRead, hasInteger, hasDecimal, hasDate, hasTime, hasBoolean);
        }

        /// <summary>
        /// Goes on from where sampling stopped. For a numeric candidate, integers and decimals may
        /// mix, and any decimal promotes the result to Decimal. Any other value whose type differs
        /// gives Text. Example: Entero sampled, then 2.5 at row 40 gives Decimal, but "n/a"
        /// anywhere gives Text.
        /// </summary>
        private static DataType ValidateInferredDataType(DataType inferredType, int firstRowIndex, int lastRowIndex,
            ExcelWorksheet worksheet, int columnIndex)
        {
            bool numeric = inferredType.id == EnumIdTipoDato.Entero || inferredType.id == EnumIdTipoDato.Decimal;
            bool hasDecimal = inferredType.id == EnumIdTipoDato.Decimal;
            for (int rowIndex = firstRowIndex; rowIndex <= lastRowIndex; rowIndex++)
            {
                var cellValue = ReadCell(worksheet, columnIndex, rowIndex);
                if (cellValue == null) continue;
                if (cellValue is string)
                {
                    cellValue = ((string)cellValue).Trim();
                    if (string.IsNullOrEmpty((string)cellValue)) continue;
                }
                var valueDataType = InferValueDataType(cellValue);

                if (valueDataType.id == EnumIdTipoDato.Decimal && numeric)
                {
                    hasDecimal = true;
                }
                else if (valueDataType.id == EnumIdTipoDato.Entero && numeric)
                {
                    //do nothing
                }
                else if (valueDataType.id != inferredType.id)
                {
                    return DataType.Obtener(EnumIdTipoDato.Texto);
                }
            }

            if (hasDecimal)
            {
                return DataType.Obtener(EnumIdTipoDato.Decimal);
            }
            else
            {
                return inferredType;
            }
        }

        /// <summary>
        /// Merges integer and decimal into one numeric kind, so the caller treats mixed numbers as
        /// compatible.
        /// </summary>
        private static int GetDetectedKindCount(bool hasInteger, bool hasDecimal, bool hasDate, bool hasTime, bool hasBoolean)
        {
            return
                (hasInteger || hasDecimal ? 1 : 0) +
                (hasDate ? 1 : 0) +
                (hasTime ? 1 : 0) +
                (hasBoolean ? 1 : 0);
        }
        private static DataType ResolveInferredDataType(int nonEmptyRowsRead, bool hasInteger, bool hasDecimal, bool hasDate, bool hasTime, bool hasBoolean)
        {
            if (nonEmptyRowsRead == 0)
            {
                // Worksheet.Dimension.End.Row doesn't account for empty rows at the end
                // (excess rows with formatting are still counted).
                return DataType.Obtener(EnumIdTipoDato.Texto);
            }
            // Decimal wins over integer. The remaining flags cannot be set together, because
            // InferDataTypeRange already returns Text when a second kind appears.
            if (hasDecimal)
            {
                return DataType.Obtener(EnumIdTipoDato.Decimal);
            }
            if (hasInteger)
            {
                return DataType.Obtener(EnumIdTipoDato.Entero);
            }
            if(hasDate)
            {
                return DataType.Obtener(EnumIdTipoDato.Fecha);
            }
            if(hasTime)
            {
                return DataType.Obtener(EnumIdTipoDato.hora);
            }
            if(hasBoolean)
            {
                return DataType.Obtener(EnumIdTipoDato.boolean);
            }
            return DataType.Obtener(EnumIdTipoDato.Texto);
        }

        /// <summary>
        /// The type follows the runtime type of the value that ReadCell returned, so date- and
        /// time-formatted cells are judged as DateTime and TimeSpan.
        /// </summary>
        private static DataType InferValueDataType(object value)
        {
            return DataType.GetFromSystemType(value.GetType());
        }

        /// <summary>
        /// Opens the file just to read one cell of the first sheet. Like WriteCell, it takes the
        /// column before the row.
        /// </summary>
        public static object? ReadCell(string fileName, Int32 iCol, Int32 iRow)
        {
            using (var pck = new ExcelPackage(new System.IO.FileInfo(fileName)))
            {
                pck.Compatibility.IsWorksheets1Based = false;
                return ReadCell(pck.Workbook.Worksheets[K_FIRST_WORKSHEET], iCol, iRow);
            }
        }

        /// <summary>
        /// The cell's number format, compared case-insensitively, decides the conversion. A date
        /// format turns the stored serial number into a DateTime. A time format keeps only the time
        /// of day, so 0.5 becomes 12:00:00. A value that cannot be converted, such as text in a
        /// date-formatted cell, is returned as stored.
        /// </summary>
        private static object? ReadCell(ExcelWorksheet worksheet, Int32 icol, Int32 irow)
        {
            var cell = worksheet.Cells[irow, icol];

            if (cell.Style.Numberformat.Format != null && cell.Style.Numberformat.Format.ToUpper().Contains("DD/MM/YY"))
            {
                //es una fecha
                try
                {
                    // Only the date branch maps an empty cell to null. In the time branch an empty
                    // cell converts to 0 and reads as 00:00:00.
                    if (cell.Value == null) return null;
                    return DateTime.FromOADate(Convert.ToDouble(cell.Value));
                }
                catch
                {
                    return cell.Value;
                }
            }
            else if (cell.Style.Numberformat.Format != null && cell.Style.Numberformat.Format.ToUpper().Contains("HH:MM:SS"))
            {
                //es una hora
                try
                {
                    return DateTime.FromOADate(Convert.ToDouble(cell.Value)).TimeOfDay;
                }
                catch
                {
                    return cell.Value;
                }
            }
            else 
            { 
                return cell.Value; 
            }
        }
    }
}
