using System;
using System.Text.RegularExpressions;
using System.IO;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml.Spreadsheet;

/// <summary>
/// This class provide functions to working with OpenXML word and excel files
/// </summary>
namespace Functions
{
    public static class ckOpenXML
    {
        #region "Word"

        /// <summary>
        /// Check if a Word Open XML file exists
        /// </summary>
        /// <param name="filePath">path of the file</param>
        /// <param name="errMsg">error message (if any)</param>
        /// <returns>true/false if its or not a Word Open XML file</returns>
        public static bool WordFileCheck(string filePath, ref string errMsg)
        {
            // The extension is upper-cased and ".DOCX" is folded into ".DOC", so both ".doc" and
            // ".docx" pass. A legacy binary .doc still passes this check and only fails later,
            // when the Open XML SDK opens it.
            if (Path.GetExtension(filePath).ToUpper().Replace(".DOCX", ".DOC") != ".DOC")
            {
                errMsg = "WordFileCheck the file " + filePath + " has not doc extension";
                return false;
            }
            
            if (!File.Exists(filePath))
            {
                errMsg = "WordFileCheck the file " + filePath + " its not available";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Return the text of a Word OpenXML file
        /// </summary>
        /// <param name="wordPath">path of the Word OpenXML file</param>
        /// <param name="wordTextLayer">text from the Word OpenXML file</param>
        /// <param name="errMsg">error message (if any)</param>
        /// <returns>true if it was possible to get the text</returns>
        public static bool WordTextGet(string wordPath, ref string wordTextLayer, ref string errMsg)
        {
            try
            {
                if (!WordFileCheck(wordPath, ref errMsg))
                {
                    return false;
                }
                
                // The file is opened read-only, since it is only read.
                using (WordprocessingDocument doc = WordprocessingDocument.Open(wordPath, false))
                {
                    // InnerText joins all text nodes with no separators, so paragraphs and table
                    // cells run together.
                    wordTextLayer = doc.MainDocumentPart.Document.Body.InnerText;
                }

                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Create a new Word file with a text 
        /// </summary>
        /// <param name="filepath">path of the new Word file</param>
        /// <param name="wordText">text of the Word file</param>
        /// <param name="errMsg">error message (if any)</param>
        /// <returns>true if it was possible to create a new Word file with a text</returns>
        public static bool WordCreateDocument(string filepath, string wordText, ref string errMsg)
        {
            // WordFileCheck also requires that the file already exists. A missing file is accepted
            // here as long as the extension is valid; an existing file is overwritten by Create.
            string checkMsg = string.Empty;
            if (!WordFileCheck(filepath, ref checkMsg) && Path.GetExtension(filepath).ToUpper().Replace(".DOCX", ".DOC") != ".DOC")
            {
                errMsg = checkMsg;
                return false;
            }
            
            using (WordprocessingDocument wordDocument = WordprocessingDocument.Create(filepath, WordprocessingDocumentType.Document))
            {
                MainDocumentPart mainPart = wordDocument.AddMainDocumentPart();
                mainPart.Document = new Document();
                mainPart.Document.AppendChild(new Body())
                            .AppendChild(new Paragraph())
                            .AppendChild(new DocumentFormat.OpenXml.Wordprocessing.Run())
                            .AppendChild(new DocumentFormat.OpenXml.Wordprocessing.Text(wordText));
                mainPart.Document.Save();
            }

            return true;
        }

        /// <summary>
        /// Replace words by another words in the WordOpenXML document
        /// </summary>
        /// <param name="originalFilePath">path of the original Word file</param>
        /// <param name="newFilePath">path of the new Word file (with words replaced)</param>
        /// <param name="replaceList">list of word to search (Key) and to replace (Value)</param>
        /// <param name="errMsg">error message (if any)</param>
        /// <param name="separatorStart">text that separe the word by the start position (by default "<w:t>")</param>
        /// <param name="separatorEnd">text that separe the word by the end position (by default "</w:t>")</param>
        /// <returns></returns>
        public static bool WordTextReplace(string originalFilePath, string newFilePath, Dictionary<string, string> replaceList, ref string errMsg, string separatorStart="<w:t>", string separatorEnd="</w:t>")
        {
            try
            {
                if (!WordFileCheck(originalFilePath, ref errMsg))
                {
                    return false;
                }

                // The comparison is ordinal and case-sensitive, so two paths that differ only in
                // case both reach File.Copy. ExcelTextReplace ignores case here instead.
                if (originalFilePath != newFilePath)
                {
                    // The copy overwrites any existing file at newFilePath. All later edits are
                    // made on the copy, so the original file is never opened for writing.
                    File.Copy(originalFilePath, newFilePath, true);
                }
                
                using (WordprocessingDocument doc = WordprocessingDocument.Open(newFilePath, true))
                {
                    // The whole document XML is edited as a string and written back through
                    // InnerXml. Replacement values are escaped, so they go in as text.
                    string docText = doc.MainDocumentPart.Document.InnerXml;

                    foreach (KeyValuePair<string, string> item in replaceList)
                    {
                        // Only whole-run matches count as a trigger. With the default separators,
                        // the key "NAME" is replaced only if some run's text is exactly "NAME".
                        if (docText.Contains(separatorStart+item.Key+separatorEnd))
                        {
                            // Only the wrapped form "<w:t>Key</w:t>" is replaced, so other runs,
                            // attribute values and tag names are left alone. A placeholder that
                            // Word has split across several runs is never matched and stays as it
                            // is.
                            docText = docText.Replace(separatorStart+item.Key+separatorEnd, separatorStart+System.Security.SecurityElement.Escape(item.Value)+separatorEnd);
                        }
                    }

                    doc.MainDocumentPart.Document.InnerXml = docText;
                    doc.MainDocumentPart.Document.Save();
                }

                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        #endregion

        #region "Excel"

        /// <summary>
        /// Check if a Excel Open XML file exists
        /// </summary>
        /// <param name="filePath">path of the file</param>
        /// <param name="errMsg">error message (if any)</param>
        /// <returns>true/false if its or not a Excel Open XML file</returns>
        public static bool ExcelFileCheck(string filePath, ref string errMsg)
        {
            // As in WordFileCheck, ".XLSX" is folded into ".XLS", so both extensions pass. A
            // binary .xls still passes and then fails when the Open XML SDK opens it.
            if (Path.GetExtension(filePath).ToUpper().Replace(".XLSX", ".XLS") != ".XLS")
            {
                errMsg = "ExcelFileCheck the file " + filePath + " has not xls extension";
                return false;
            }
            
            if (!File.Exists(filePath))
            {
                errMsg = "ExcelFileCheck the file " + filePath + " its not available";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Create a new Excel file with one empty sheet ("Sheet1")
        /// </summary>
        /// <param name="filePath">path of the new Excel file (replaced when it exists)</param>
        /// <param name="errMsg">error message (if any)</param>
        /// <returns>true if it was possible to create the Excel file</returns>
        public static bool ExcelCreateDocument(string filePath, ref string errMsg)
        {
            try
            {
                using (SpreadsheetDocument document = SpreadsheetDocument.Create(filePath, SpreadsheetDocumentType.Workbook))
                {
                    WorkbookPart workbookPart = document.AddWorkbookPart();
                    workbookPart.Workbook = new Workbook();
                    WorksheetPart worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                    worksheetPart.Worksheet = new Worksheet(new SheetData());
                    workbookPart.Workbook.AppendChild(new Sheets()).AppendChild(new Sheet { Id = workbookPart.GetIdOfPart(worksheetPart), SheetId = 1, Name = "Sheet1" });
                    workbookPart.Workbook.Save();
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Return the text of a Excel OpenXML file
        /// </summary>
        /// <param name="excelPath">path of the Excel OpenXML file</param>
        /// <param name="excelTextLayer">text from the Excel OpenXML file</param>
        /// <param name="errMsg">error message (if any)</param>
        /// <returns>true if it was possible to get the text</returns>
        public static bool ExcelTextGet(string excelPath, ref string excelTextLayer, ref string errMsg)
        {
            excelTextLayer = string.Empty;

            try
            {
                if (!ExcelFileCheck(excelPath, ref errMsg))
                {
                    return false;
                }

                using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(excelPath, false))
                {
                    WorkbookPart workbookPart = spreadsheetDocument.WorkbookPart;
                    SharedStringTable sharedStringTable = workbookPart.SharedStringTablePart?.SharedStringTable;

                    foreach (var sheet in workbookPart.Workbook.Sheets.OfType<Sheet>())
                    {
                        WorksheetPart worksheetPart = (WorksheetPart)workbookPart.GetPartById(sheet.Id);
                        Worksheet worksheet = worksheetPart.Worksheet;
    
                        foreach (Row row in worksheet.Descendants<Row>())
                        {
                            foreach (Cell cell in row.Elements<Cell>())
                            {
                                string cellValue = GetCellValue(cell, sharedStringTable);
                                if (!string.IsNullOrWhiteSpace(cellValue))
                                {
                                    // Each non-blank value is followed by one space, and each row
                                    // ends with a newline even when the row is empty. Cells
                                    // missing from a row leave no gap. For a row whose cells are
                                    // "a" and "b", this produces "a b " and then a newline.
                                    excelTextLayer += cellValue + " ";
                                }
                            }
                            
                            excelTextLayer += Environment.NewLine;
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Return the cell value
        /// </summary>
        /// <param name="cell">excel cell</param>
        /// <param name="sharedStringTable">excel text string</param>
        /// <returns></returns>
        private static string GetCellValue(Cell cell, SharedStringTable sharedStringTable)
        {
            // This tests InnerText, not CellValue alone. An inline-string cell usually has no
            // CellValue, so it returns empty here, and ExcelTextGet skips its text.
            if (cell == null || cell.CellValue == null || string.IsNullOrEmpty(cell.InnerText))
            {
                return string.Empty;
            }

            string value = cell.CellValue.InnerText;
            if (cell.DataType != null && cell.DataType == CellValues.SharedString && sharedStringTable != null && int.TryParse(value, out int id))
            {
                // The number in the cell is an index into the shared-string table. ElementAt
                // throws when the index is past the end. Line breaks are normalized to "\n", and
                // the text is trimmed.
                return sharedStringTable.ElementAt(id).InnerText.Replace("\r\n", "\n").Replace("\r", "\n").Trim();
            }

            return value;
        }

        /// <summary>
        /// Write a specific value in a cell of a Excel file (OpenXML)
        /// </summary>
        /// <param name="filePath">path of the file</param>
        /// <param name="sheetName">sheet name where the cell exist</param>
        /// <param name="cellReference">cell reference</param>
        /// <param name="valueType">type of the value ("int", "decimal", "date" or "string")</param>
        /// <param name="value">value to set in the cell</param>
        /// <param name="errMsg">error message result</param>
        /// <returns>true/false if set the cell value correctly</returns>
        public static bool ExcelSetCellValue(string filePath, string sheetName, string cellReference, string valueType, string value, ref string errMsg)
        {
            try
            {
                if (!ExcelFileCheck(filePath, ref errMsg))
                {
                    return false;
                }

                using (SpreadsheetDocument document = SpreadsheetDocument.Open(filePath, true))
                {
                    WorkbookPart workbookPart = document.WorkbookPart;
                    Sheet sheet = workbookPart.Workbook.Descendants<Sheet>().FirstOrDefault(x => x.Name == sheetName) ?? throw new ArgumentException("Sheet '" + sheetName + "' not found.");
                    WorksheetPart worksheetPart = (WorksheetPart)workbookPart.GetPartById(sheet.Id);
                    Cell cell = GetOrCreateCell(worksheetPart.Worksheet.GetFirstChild<SheetData>(), cellReference);

                    // Every content field is cleared first so that nothing from the old value
                    // survives. This matters most for a formula, which would otherwise keep being
                    // recalculated over the new value.
                    cell.CellFormula = null;
                    cell.CellValue = null;
                    cell.InlineString = null;
                    cell.DataType = null;

                    // A null valueType throws here, and the error is returned in errMsg.
                    // ExcelGetCellValue treats null as "string" instead.
                    switch (valueType.ToLowerInvariant())
                    {
                        case "int":
                            cell.DataType = CellValues.Number;
                            // Convert.ToInt32 uses the current culture and throws on text that is
                            // not a number or is out of range. The exception ends up in errMsg.
                            cell.CellValue = new CellValue(Convert.ToInt32(value).ToString());
                            break;
                        
                        case "decimal":
                            cell.DataType = CellValues.Number;
                            // The decimal is read and written in the invariant culture, so the
                            // input must use '.' as its decimal separator. For example, "1234.5"
                            // is stored as "1234.5".
                            cell.CellValue = new CellValue(Convert.ToDecimal(value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture));
                            break;

                        case "date":
                            // The date must be exactly yyyy-MM-dd. It is stored as an OLE
                            // Automation day number with no DataType, for example "2000-01-01"
                            // becomes 36526. Without a date number format on the cell, Excel shows
                            // that number as it is.
                            DateTime dt = DateTime.ParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture);
                            cell.CellValue = new CellValue(dt.ToOADate().ToString(CultureInfo.InvariantCulture));
                            break;

                        case "string":
                        // Any unrecognized valueType is written as text, not rejected.
                        default:
                            SetCellInlineString(cell, value);
                            break;
                    }

                    worksheetPart.Worksheet.Save();
                    workbookPart.Workbook.Save();
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Retrieve a value from a specific cell, converting it to the expected DotNet type based on valueType
        /// </summary>
        /// <param name="filePath">path of the file</param>
        /// <param name="sheetName">sheet name where the cell exist</param>
        /// <param name="cellReference">cell reference</param>
        /// <param name="valueType">type of the value ("int", "decimal", "date" or "string")</param>
        /// <param name="extractedValue">extracted value from the cell, cast as the type of valueType</param>
        /// <param name="errMsg">error message result</param>
        /// <returns>true/false if get the cell value correctly</returns>
        public static bool ExcelGetCellValue(string filePath, string sheetName, string cellReference, string valueType, ref string extractedValue, ref string errMsg)
        {
            try
            {
                if (!ExcelFileCheck(filePath, ref errMsg))
                {
                    return false;
                }

                // Open the Excel file in read-only mode
                using (SpreadsheetDocument document = SpreadsheetDocument.Open(filePath, false))
                {
                    WorkbookPart workbookPart = document.WorkbookPart;

                    // Find the sheet by its name
                    Sheet sheet = workbookPart.Workbook.Descendants<Sheet>().FirstOrDefault(x => x.Name == sheetName);
                    if (sheet == null)
                    {
                        throw new ArgumentException($"Sheet '{sheetName}' not found.");
                    }

                    WorksheetPart worksheetPart = (WorksheetPart)workbookPart.GetPartById(sheet.Id);
                    SheetData sheetData = worksheetPart.Worksheet.GetFirstChild<SheetData>();

                    // Find the cell using the reference
                    Cell cell = sheetData.Descendants<Cell>().FirstOrDefault(x => x.CellReference == cellReference);
                    if (cell == null)
                    {
                        throw new ArgumentException($"Cell '{cellReference}' not found.");
                    }

                    SharedStringTablePart sharedStringPart = workbookPart.SharedStringTablePart;
                    SharedStringTable sharedStringTable = sharedStringPart?.SharedStringTable;

                    // The raw value is the shared string when there is one. Otherwise it is the
                    // stored value as written, which is a number in invariant form for numeric and
                    // date cells.
                    string cellRawValue = GetCellValue(cell, sharedStringTable);
                    switch ((valueType ?? "string").Trim().ToLowerInvariant())
                    {
                        case "int":
                            // The invariant culture is tried first, then the current culture. So
                            // "1,234" may parse in a culture that uses ',' for grouping.
                            if (int.TryParse(cellRawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out int intValue) ||
                                int.TryParse(cellRawValue, NumberStyles.Integer, CultureInfo.CurrentCulture, out intValue))
                            {
                                extractedValue = intValue.ToString(CultureInfo.InvariantCulture);
                            }
                            else if (decimal.TryParse(cellRawValue, NumberStyles.Any, CultureInfo.InvariantCulture, out decimal decimalIntValue) ||
                                     decimal.TryParse(cellRawValue, NumberStyles.Any, CultureInfo.CurrentCulture, out decimalIntValue))
                            {
                                // A fractional value is truncated toward zero and then clamped to
                                // the int range. For example, "3.9" gives 3, "-3.9" gives -3 and
                                // "1e12" gives 2147483647.
                                decimal truncated = decimal.Truncate(decimalIntValue);
                                if (truncated > int.MaxValue)
                                {
                                    truncated = int.MaxValue;
                                }
                                if (truncated < int.MinValue)
                                {
                                    truncated = int.MinValue;
                                }
                                extractedValue = ((int)truncated).ToString(CultureInfo.InvariantCulture);
                            }
                            else
                            {
                                // A blank cell or text that is not a number gives "0", not a
                                // failure.
                                extractedValue = "0";
                            }
                            break;

                        case "decimal":
                            // Only the invariant culture is tried here, unlike the "int" case, so
                            // "1,5" parses as 15 (',' is read as a thousands separator) and not as
                            // 1.5.
                            extractedValue = decimal.TryParse(cellRawValue, NumberStyles.Any, CultureInfo.InvariantCulture, out decimal decimalValue)
                                ? decimalValue.ToString(CultureInfo.InvariantCulture)
                                : "0";
                            break;

                        case "date":
                            // A stored date is a day number, so any numeric text is read as a
                            // date. For example, 45000 gives 2023-03-15. Values outside the OLE
                            // Automation range make FromOADate throw, and the method returns
                            // false.
                            if (double.TryParse(cellRawValue, NumberStyles.Any, CultureInfo.InvariantCulture, out double oleAutomationDateValue))
                            {
                                DateTime parsedFromOALE = DateTime.FromOADate(oleAutomationDateValue);
                                extractedValue = parsedFromOALE.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            }
                            else if (DateTime.TryParseExact(cellRawValue, new[] { "yyyy-MM-dd", "dd/MM/yyyy", "MM/dd/yyyy", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss" },
                                     CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal | DateTimeStyles.AllowWhiteSpaces, out DateTime parsedExact))
                            {
                                extractedValue = parsedExact.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            }
                            else if (DateTime.TryParse(cellRawValue, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out DateTime parsedGeneric))
                            {
                                extractedValue = parsedGeneric.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            }
                            else
                            {
                                // Text that cannot be read as a date gives an empty string, not a
                                // failure.
                                extractedValue = string.Empty;
                            }
                            break;

                        default:
                            extractedValue = cellRawValue;
                            break;
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Get or create a cell by reference
        /// </summary>
        /// <param name="sheetData">excel sheetdata</param>
        /// <param name="cellReference">excel cell reference</param>
        /// <returns></returns>
        private static Cell GetOrCreateCell(SheetData sheetData, string cellReference)
        {
            // Every digit in the reference is kept, and the letters are thrown away. For "B12" the
            // row is "12". A reference with no digits gives "", and uint.Parse then throws; the
            // caller's catch turns that into errMsg.
            string rowIndex = new string(cellReference.Where(char.IsDigit).ToArray());
            Row row = sheetData.Elements<Row>().FirstOrDefault(r => r.RowIndex == uint.Parse(rowIndex));
            
            if (row == null)
            {
                // Rows created here are inserted in RowIndex order, after the last row with a
                // smaller index, as GetOrCreateCellByA1 does.
                row = new Row { RowIndex = uint.Parse(rowIndex) };
                Row lastRow = sheetData.Elements<Row>().LastOrDefault(r => r.RowIndex < uint.Parse(rowIndex));
                if (lastRow == null)
                    sheetData.PrependChild(row);
                else
                    sheetData.InsertAfter(row, lastRow);
            }

            Cell cell = row.Elements<Cell>().FirstOrDefault(c => c.CellReference == cellReference);

            if (cell == null)
            {
                cell = new Cell { CellReference = cellReference };
                // Cells are also inserted in column order, after the last cell before the target
                // column.
                Cell refCell = row.Elements<Cell>().LastOrDefault(c => ColumnCompare(ParseCellReference(c.CellReference).col, ParseCellReference(cellReference).col) < 0);
                if (refCell == null)
                    row.PrependChild(cell);
                else
                    row.InsertAfter(cell, refCell);
            }

            return cell;
        }

        /// <summary>
        /// Replace words by another words in the ExcelOpenXML document
        /// </summary>
        /// <param name="excelPath">path of the original Excel file</param>
        /// <param name="newFilePath">path of the new Excel file (with words replaced)</param>
        /// <param name="replaceList">list of word to search (Key) and to replace (Value)</param>
        /// <param name="errMsg">error message (if any)</param>
        /// <returns></returns>
        public static bool ExcelTextReplace(string excelPath, string newFilePath, Dictionary<string, string> replaceList, ref string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                if (!ExcelFileCheck(excelPath, ref errMsg))
                    return false;

                // When the two paths differ only in case, no copy is made and the file at
                // excelPath is edited in place.
                if (!string.Equals(excelPath, newFilePath, StringComparison.OrdinalIgnoreCase))
                    File.Copy(excelPath, newFilePath, true);

                using (SpreadsheetDocument doc = SpreadsheetDocument.Open(newFilePath, true))
                {
                    WorkbookPart workbookPart = doc.WorkbookPart;
                    if (workbookPart == null || workbookPart.Workbook == null)
                    {
                        errMsg = "Invalid workbook structure.";
                        return false;
                    }

                    DocumentFormat.OpenXml.Spreadsheet.Sheets sheets = workbookPart.Workbook.Sheets;
                    List<Sheet> sheetList = sheets?.OfType<Sheet>().ToList()
                                            ?? new List<Sheet>();

                    if (sheetList.Count == 0)
                        return true; // nothing to do

                    // Separate cell-reference keys from text keys
                    List<KeyValuePair<string, string>> exactReplacements = replaceList.Where(kvp => IsCellReference(kvp.Key)).ToList();
                    List<KeyValuePair<string, string>> regexReplacements = replaceList.Where(kvp => !IsCellReference(kvp.Key)).ToList();


                    foreach (Sheet sheet in sheetList)
                    {
                        WorksheetPart worksheetPart = (WorksheetPart)workbookPart.GetPartById(sheet.Id);
                        Worksheet worksheet = worksheetPart.Worksheet;

                        //Cell reference key replacements
                        foreach (var kvp in exactReplacements)
                        {
                            Cell cell = GetOrCreateCellByA1(worksheetPart, kvp.Key);
                            SetCellInlineString(cell, kvp.Value);
                        }

                        //Text replacements, scan existing cells only
                        if (regexReplacements.Count > 0)
                        {
                            // Cells created by the address replacements above are also scanned
                            // here, so a text key can rewrite a value that was just written.
                            foreach (Cell cell in worksheet.Descendants<Cell>())
                            {
                                string text = GetCellText(cell, workbookPart);
                                if (string.IsNullOrEmpty(text))
                                    continue;

                                string newText = text;
                                bool changed = false;

                                // Replacements are applied one after another to the running
                                // result, so a later key can match text that an earlier value put
                                // in. The cell is rewritten only when at least one key matched.
                                foreach (var kvp in regexReplacements)
                                {
                                    if (newText.Contains(kvp.Key, StringComparison.Ordinal))
                                    {
                                        newText = newText.Replace(kvp.Key, kvp.Value);
                                        changed = true;
                                    }
                                }

                                if (changed)
                                    SetCellInlineString(cell, newText);
                            }
                        }

                        worksheet.Save();
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// The pattern has no ignore-case option, so only upper-case column letters qualify.
        /// </summary>
        private static readonly Regex CellRefRegex = new Regex("^[A-Z]+[0-9]+$", RegexOptions.Compiled, TimeSpan.FromMilliseconds(1000));
        private static bool IsCellReference(string key)
        {
            return CellRefRegex.IsMatch(key);
        }

        /// <summary>
        /// Extract the plain string value of a cell, handling inline strings and shared-string references
        /// </summary>
        private static string GetCellText(Cell cell, WorkbookPart wbPart)
        {
            if (cell == null)
                return string.Empty;

            // Inline string
            if (cell.DataType != null && cell.DataType.Value == CellValues.InlineString)
            {
                // Only the first text element of the inline string is read. Rich-text runs inside
                // the inline string are ignored.
                return cell.InlineString?.Text?.Text ?? string.Empty;
            }

            // Shared string
            if (cell.DataType != null && cell.DataType.Value == CellValues.SharedString)
            {
                if (cell.CellValue == null)
                    return string.Empty;

                if (!int.TryParse(cell.CellValue.InnerText, out int sharedIndex))
                    return string.Empty;

                SharedStringTable sst = wbPart.SharedStringTablePart?.SharedStringTable;
                // ElementAtOrDefault returns null for an index past the end, so a bad index gives
                // an empty string instead of throwing.
                SharedStringItem item = sst?.Elements<SharedStringItem>().ElementAtOrDefault(sharedIndex);
                return item?.InnerText ?? string.Empty;
            }

            // Numbers/dates/booleans
            return cell.CellValue?.InnerText ?? string.Empty;
        }

        /// <summary>
        /// Set a cell as an inline string (safe for editing regardless of shared-strings table)
        /// </summary>
        /// <param name="cell">excel cell to write the string</param>
        /// <param name="text">excel string</param>
        private static void SetCellInlineString(Cell cell, string text)
        {
            // A CellValue holding the same text is kept next to the InlineString. Both are set on
            // every write.
            cell.CellValue = new CellValue(text);
            cell.DataType = CellValues.InlineString;
            cell.InlineString = new InlineString(new DocumentFormat.OpenXml.Spreadsheet.Text(text ?? string.Empty));
        }

        /// <summary>
        /// Get or create a cell in a sheet by its A1 style reference
        /// </summary>
        /// <param name="worksheetPart">excel worksheet part</param>
        /// <param name="a1Ref">cell reference by column and row</param>
        /// <returns></returns>
        private static Cell GetOrCreateCellByA1(WorksheetPart worksheetPart, string a1Ref)
        {
            Worksheet worksheet = worksheetPart.Worksheet;
            SheetData sheetData = worksheet.GetFirstChild<SheetData>();
            
            if (sheetData == null)
            {
                sheetData = new SheetData();
                worksheet.Append(sheetData);
            }

            (string col, uint rowIdx) = ParseCellReference(a1Ref);

            Row row = sheetData.Elements<Row>().FirstOrDefault(r => r.RowIndex == rowIdx);
            if (row == null)
            {
                row = new Row { RowIndex = rowIdx };
                // The new row is placed after the last row with a smaller index, so rows stay in
                // ascending order. This relies on the existing rows already being sorted.
                Row lastRow = sheetData.Elements<Row>().LastOrDefault(r => r.RowIndex < rowIdx);
                if (lastRow == null)
                    sheetData.PrependChild(row);
                else
                    sheetData.InsertAfter(row, lastRow);
            }

            Cell cell = row.Elements<Cell>().FirstOrDefault(c => string.Equals(c.CellReference?.Value, a1Ref, StringComparison.OrdinalIgnoreCase));
            if (cell == null)
            {
                cell = new Cell { CellReference = a1Ref };
                
                Cell refCell = null;
                foreach (Cell c in row.Elements<Cell>())
                {
                    // Columns are compared by their number, not as strings, so "Z" comes before
                    // "AA". The loop stops at the first cell at or past the target column. The new
                    // cell then goes after the last cell before it, which keeps the cells in
                    // column order.
                    if (ColumnCompare(ParseCellReference(c.CellReference).col, col) < 0)
                        refCell = c;
                    else
                        break;
                }

                if (refCell == null)
                    row.PrependChild(cell);
                else
                    row.InsertAfter(cell, refCell);
            }

            return cell;
        }

        /// <summary>
        /// Parse en A1 cell reference (ex.: "B12") and split by column letters and row number
        /// </summary>
        /// <param name="reference">excel A1 style cell reference (ex.: "B12")</param>
        /// <returns>excel cell reference by column letters and row number</returns>
        private static (string col, uint row) ParseCellReference(string reference)
        {
            int i = 0;
            while (i < reference.Length && char.IsLetter(reference[i]))
                i++;

            string col = reference.Substring(0, i).ToUpperInvariant();
            // A reference with no digits is treated as row 1. A cell with no CellReference makes
            // this throw on a null string.
            uint row = uint.TryParse(reference.Substring(i), out uint r) ? r : 1;

            return (col, row);
        }

        // Compare: B < Z < AA < AB < AAA
        private static int ColumnCompare(string a, string b)
        {
            return ColumnNameToIndex(a).CompareTo(ColumnNameToIndex(b));
        }

        /// <summary>
        /// Convert a excel column letter to a number
        /// </summary>
        /// <param name="name">excel column</param>
        /// <returns></returns>
        private static int ColumnNameToIndex(string name)
        {
            int idx = 0;
            foreach (char c in name)
            {
                // This is a base-26 number with digits 1 to 26. For example, "AB" is 1*26 + 2 =
                // 28. It expects upper-case letters, and a long enough name overflows int.
                idx = idx * 26 + (c - 'A' + 1);
            }
            return idx;
        }

        #endregion
    }
}
