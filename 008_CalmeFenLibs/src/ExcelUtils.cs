/*
 * Moves tabular data between DataTables and Excel workbooks with EPPlus, always working on the
 * first worksheet of a package opened from a file path. WriteDataTable writes a colored header
 * row, an optional row of field names and then the data. It writes cells through the private
 * WriteCell, which sets date and money formats, and uses GetValue to decide what an encrypted
 * column shows. ExcelToDataTable reads back the layout written when field names are included:
 * titles in row 1, field names in row 2, data from row 3 until the first empty row. The public
 * WriteCell and ReadCell open the file on each call, and WriteCell also saves it.
 */
using Amazon.Runtime;
using OfficeOpenXml;
using OfficeOpenXml.Style;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Interfaces.Exceptions;
using CalmeFen.Libs.Security;

namespace CalmeFen.Libs
{
    public class ExcelUtils
    {

        /// <summary>
        /// Opens the package at strFileName, adds a sheet named Hoja1 holding an empty string in A1
        /// and saves it; the other methods then use that sheet as the first worksheet.
        /// </summary>
        public static void CreateExcel(string strFileName)
        {

            using (ExcelPackage xlPackage = new ExcelPackage(new FileInfo(strFileName)))
            {
                var worksheet = xlPackage.Workbook.Worksheets.Add("Hoja1");
                worksheet.Cells[1, 1].Value = "";

                xlPackage.Save();
            }


        }

        /// <summary>
        /// Writes one value into the first sheet and saves. Arguments come column first but the
        /// cell is addressed row first, so iCol 2, iRow 5 lands in B5.
        /// </summary>
        public static void WriteCell(string fileName, int iCol, int iRow, object value, CalmeFen.Interfaces.EnumIdTipoDato dataType)
        {

            using (ExcelPackage xlPackage = new ExcelPackage(new FileInfo(fileName)))
            {
                var worksheetIn = xlPackage.Workbook.Worksheets[1];
                WriteCell(worksheetIn, iCol, iRow, value, dataType);
                xlPackage.Save();
            }


        }

        /// <summary>
        /// Sets the value, then a format. A DateTime gets dd/MM/yyyy even in a Dinero column,
        /// because that test comes first. Dinero values get a dollar currency format with two
        /// decimals, and all others keep the cell's existing format.
        /// </summary>
        private static void WriteCell(ExcelWorksheet worksheet, int iCol, int iRow, object value, CalmeFen.Interfaces.EnumIdTipoDato dataType)
        {
            ExcelRange oCell = worksheet.Cells[iRow, iCol];
            oCell.Value = value;
            if (value is DateTime)
            {
                oCell.Style.Numberformat.Format = "dd/MM/yyyy";
            }
            else if (dataType == EnumIdTipoDato.Dinero)
            {
                oCell.Style.Numberformat.Format = "$#,##0.00";
            }

        }


        /// <summary>
        /// Casts Datos to DataTable, so any other type throws InvalidCastException. Titles are
        /// copied into the captions of fields present in the table, and missing fields are skipped.
        /// Columnas itself, not the sorted sequence, is passed on, so the sheet's column order
        /// follows Columnas. No field-name row or help comments are written.
        /// </summary>
        public static void WriteListaDatos(string strFileName, ListaDatos oListaDatos, bool decrypt)
        {
            DataTable oDT = (DataTable)oListaDatos.Datos;
            foreach (CalmeFen.Interfaces.IColumn c in oListaDatos.Columnas.OrderBy(c => c.OrdenColumna))
            {
                DataColumn col = oDT.Columns[c.field];
                if (col != null)
                {
                    col.Caption = c.title;
                }
            }
            WriteDataTable(strFileName, oDT, false, oListaDatos.Columnas, null, decrypt);
        }

        /// <summary>
        /// True when any of the first iCantCols cells in the row has non-empty text.
        /// ExcelToDataTable stops at the first row where this is false, so a fully blank row ends
        /// the data even if rows below hold values.
        /// </summary>
        static bool RowHasData(ExcelWorksheet worksheet, int iRow, int iCantCols)
        {
            for (int c = 1; c <= iCantCols; c++)
            {
                object o = worksheet.Cells[iRow, c].Value;
                if (o != null && !string.IsNullOrEmpty(o.ToString()))
                {
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// Writes into the first sheet of a new or existing file, adding Hoja1 when the package has
        /// no sheet; cells outside the written range keep their content. With no columns given, one
        /// column per DataColumn is used, titled by its Caption.
        /// </summary>
        public static void WriteDataTable(string strFileName, DataTable oDT, bool blnAgregarNombreCampoComoHeader, IEnumerable<CalmeFen.Interfaces.IColumn> oColumns, Dictionary<string, string> helps=null, bool decrypt=false)
        {
            if (oColumns == null)
            {
                oColumns = CreateColumnsFromDataColumns(oDT.Columns);
            }
            using (ExcelPackage xlPackage = new ExcelPackage(new FileInfo(strFileName)))
            {
                if (xlPackage.Workbook.Worksheets.Count == 0)
                {
                    xlPackage.Workbook.Worksheets.Add("Hoja1");
                }
                var worksheet = xlPackage.Workbook.Worksheets[1];
                int iCol = 1; int iRow;
                foreach (CalmeFen.Interfaces.IColumn c in oColumns)
                {
                    worksheet.Cells[1, iCol].Value = c.title;
                    worksheet.Cells[1, iCol].Style.Font.Bold = true;
                    worksheet.Cells[1, iCol].Style.Font.Color.SetColor(Color.White);
                    worksheet.Cells[1, iCol].Style.Fill.PatternType = ExcelFillStyle.Solid;
                    // Each column's field must name a column of oDT, since its AllowDBNull is read
                    // here. Nullable columns get a CadetBlue header and required ones an IndianRed
                    // header.
                    if (oDT.Columns[c.field].AllowDBNull)
                    {
                        worksheet.Cells[1, iCol].Style.Fill.BackgroundColor.SetColor(Color.CadetBlue);
                    }
                    else
                    {
                        worksheet.Cells[1, iCol].Style.Fill.BackgroundColor.SetColor(Color.IndianRed);

                    }
                    if (helps != null && helps.ContainsKey(c.field))
                    {
                        worksheet.Cells[1, iCol].AddComment(helps[c.field], "CalmeFen");
                    }
                    // Width scales with the title, so a 10-letter title gives width 14.
                    worksheet.Column(iCol).Width = 1.4 * c.title.Length;
                    if (blnAgregarNombreCampoComoHeader)
                    {
                        worksheet.Cells[2, iCol].Value = c.field;
                        worksheet.Cells[2, iCol].Style.Font.Bold = true;
                        worksheet.Cells[2, iCol].Style.Font.Color.SetColor(Color.White);
                        worksheet.Cells[2, iCol].Style.Font.Size = 8;
                        worksheet.Cells[2, iCol].Style.Fill.PatternType = ExcelFillStyle.Solid;
                        if (!oDT.Columns[c.field].AllowDBNull)
                        {
                            worksheet.Cells[2, iCol].Style.Fill.BackgroundColor.SetColor(Color.IndianRed);
                        }
                        else
                        {
                            worksheet.Cells[2, iCol].Style.Fill.BackgroundColor.SetColor(Color.CadetBlue);
                        }

                    }
                    iCol += 1;
                }

                // Data starts below the header rows: table row 0 goes to sheet row 2, or to row 3
                // when field names fill row 2.
                int intComienzo = 0;
                if (blnAgregarNombreCampoComoHeader)
                {
                    intComienzo = 3;
                }
                else
                {
                    intComienzo = 2;
                }

                for (int i = 0; i <= oDT.Rows.Count - 1; i++)
                {
                    iCol = 1;
                    foreach (CalmeFen.Interfaces.IColumn col in oColumns)
                    {
                        object value = GetValue(oDT.Rows[i], col, decrypt);
                        WriteCell(worksheet, iCol, i + intComienzo, value, col.dataType);
                        iCol += 1;
                    }
                }

                xlPackage.Save();
            }
        }


        /// <summary>
        /// Encrypted columns are decrypted only when decrypt is true and are otherwise masked as
        /// "***". Plain columns return the raw cell, which may be DBNull.
        /// </summary>
        private static object GetValue(DataRow r, IColumn col, bool decrypt)
        {
            if (col.encrypted)
            {
                if (decrypt)
                {
                    return Criptography.DesEncriptar(YUtils.UnboxFromDbString(r[col.field]));
                }
                else
                {
                    return "***";
                }
            }
            else
            {
                return r[col.field];
            }
        }
        /// <summary>
        /// Builds columns carrying only the field name and the caption as title.
        /// </summary>
        private static IEnumerable<CalmeFen.Interfaces.IColumn> CreateColumnsFromDataColumns(DataColumnCollection columns)
        {
            List<CalmeFen.Interfaces.Column> retorno = new List<CalmeFen.Interfaces.Column>();
            foreach (DataColumn dc in columns)
            {
                retorno.Add(CreateColumnFromDataColumn(dc));
            }
            return retorno;
        }

        private static CalmeFen.Interfaces.Column CreateColumnFromDataColumn(DataColumn dc)
        {
            CalmeFen.Interfaces.Column oCol = new CalmeFen.Interfaces.Column();
            oCol.field = dc.ColumnName;
            oCol.title = dc.Caption;
            return oCol;
        }

        /// <summary>
        /// Reads the first sheet into a new DataTable. Columns run from A rightwards until the
        /// first null title in row 1, each named by the field in row 2. Each is typed from the
        /// matching IColumn, matched case-insensitively, and unmatched names become string columns.
        /// A repeated name in row 2 makes Columns.Add throw. A default for a field missing from the
        /// sheet must be non-null, since its runtime type gives the column type.
        /// </summary>
        public static DataTable ExcelToDataTable(string strFilename, IEnumerable<CalmeFen.Interfaces.IColumn> columns, Dictionary<string, object> defaults)
        {
            DataTable oDataTable = new DataTable();
            using (ExcelPackage xlPackage = new ExcelPackage(new FileInfo(strFilename)))
            {
                ExcelWorksheet worksheet = xlPackage.Workbook.Worksheets[1];
                int j;
                j = 1;
                //Creo las columnas
                while (worksheet.Cells[1, j].Value != null)
                {
                    string strName = Convert.ToString(worksheet.Cells[2, j].Value).Trim();
                    IColumn oColumn = columns.Where(c => c.field.ToUpper() == strName.ToUpper()).FirstOrDefault();
                    Type oType;
                    if (oColumn == null)
                    {
                        oType = typeof(string);
                    }
                    else
                    {
                        oType = CalmeFen.Interfaces.DataType.Obtener(oColumn.dataType).Type;
                    }
                    oDataTable.Columns.Add(new DataColumn(strName, oType));
                    j = j + 1;
                }
                foreach (string strField in defaults.Keys)
                {
                    // Adds a default column when that field is not in the sheet; a field already
                    // in the sheet keeps its column.
                    if (oDataTable.Columns.IndexOf(strField) == -1)
                    {
                        oDataTable.Columns.Add(new DataColumn(strField, defaults[strField].GetType()));
                    }
                }

                ValidationException oNoValidos = new ValidationException();


                //Cargo los datos
                j = 3;
                // The column count includes appended default columns. Both the emptiness check and
                // the cell loop therefore also read the sheet cells to the right of the last
                // titled column, and those cells fill the default columns.
                while (RowHasData(worksheet, j, oDataTable.Columns.Count))
                {
                    DataRow r = oDataTable.NewRow();
                    for (int i = 1; i <= oDataTable.Columns.Count; i++)
                    {
                        object data = ReadCell(worksheet, i, j);
                        // Null cells and empty strings both become DBNull, so the defaults step
                        // below treats them as missing.
                        data = YUtils.IsNull(data, DBNull.Value);
                        if (data is string && string.IsNullOrEmpty((string)data))
                        {
                            data = DBNull.Value;
                        }
                        // A value the column type rejects is logged and recorded with its row
                        // number and a column label. YUtils.IsNull builds the label from the
                        // matching IColumn's title and the 1-based position. The cell stays unset
                        // and the row is still added; for a bad value in sheet row 5 the message
                        // ends "en la fila 5".
                        try
                        {
                            r[i - 1] = data;
                        }
                        catch (Exception ex)
                        {
                            Log.wl("ExcelUtils.ExcelToDataTable", ex, (IContext)null, 0);
                            IColumn co=columns.Where(c => c.field.ToUpper() == oDataTable.Columns[i - 1].ColumnName.ToUpper()).FirstOrDefault();
                            string strColumnName = YUtils.IsNull<string>(co, i.ToString(), co?.title);
                            oNoValidos.AgregarError(data?.ToString() + " no es un dato válido para la columna " + strColumnName + " en la fila " + j.ToString());
                        }
                    }
                    // Defaults replace only null or DBNull cells, so a value read from the sheet
                    // wins over the default.
                    foreach (string strField in defaults.Keys)
                    {
                        if ((r[strField] == null) || (r[strField] is DBNull))
                        {
                            r[strField] = defaults[strField];
                        }
                    }
                    oDataTable.Rows.Add(r);
                    j++;
                }
                // Errors are thrown together only after every row is read, so the caller sees all
                // invalid cells at once and gets no table.
                if (oNoValidos.Mensajes.Count > 0)
                {
                    throw oNoValidos;
                }
            }
            return oDataTable;



        }
        






        /// <summary>
        /// Opens the file and reads one cell of the first sheet, column first as in WriteCell;
        /// nothing is saved.
        /// </summary>
        public static object ReadCell(string fileName, int iCol, int iRow)
        {

            using (ExcelPackage xlPackage = new ExcelPackage(new FileInfo(fileName)))
            {
                ExcelWorksheet worksheet = xlPackage.Workbook.Worksheets[1];
                return ReadCell(worksheet, iCol, iRow);
            }


        }

        private static object ReadCell(ExcelWorksheet worksheet, int icol, int irow)
        {
            ExcelRange ce = worksheet.Cells[irow, icol];
            if (ce.Style.Numberformat.Format != null && ce.Style.Numberformat.Format.ToUpper().Contains("DD/MM/YY"))
            {
                try
                {
                    if (ce.Value == null) return null;
                    return System.DateTime.FromOADate(Convert.ToDouble(ce.Value));
                }
                catch
                {
                    return ce.Value;
                }
            }
            else if (ce.Style.Numberformat.Format != null && ce.Style.Numberformat.Format.ToUpper().Contains("HH:MM:SS"))
            {
                try
                {
                    DateTime retorno = System.DateTime.FromOADate(Convert.ToDouble(ce.Value));
                    return retorno.TimeOfDay;
                }
                catch
                {
                    return ce.Value;
                }
            }
            else
            {
                return ce.Value;
            }
        }
    }
}
