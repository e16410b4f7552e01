using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security;
using System.Text;
using TaskLauncher;
using Utils;
using Xunit;

namespace TaskProcessor.Tests
{
  public class ExcelFileListTests
  {
    /// <summary>A one-sheet .xlsx written part by part: text cells inline, numbers as values.</summary>
    static string WriteXlsx(params object[][] rows)
    {
      string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xlsx");
      var sheet = new StringBuilder("<?xml version=\"1.0\" encoding=\"UTF-8\"?><worksheet xmlns=\"http://schemas.openxmlformats.org/spreadsheetml/2006/main\"><sheetData>");
      for (int r = 0; r < rows.Length; r++)
      {
        sheet.Append("<row r=\"" + (r + 1) + "\">");
        for (int c = 0; c < rows[r].Length; c++)
        {
          string cell = (char)('A' + c) + (r + 1).ToString();
          if (rows[r][c] is string s)
            sheet.Append("<c r=\"" + cell + "\" t=\"inlineStr\"><is><t>" + SecurityElement.Escape(s) + "</t></is></c>");
          else if (rows[r][c] != null)
            sheet.Append("<c r=\"" + cell + "\"><v>" + rows[r][c] + "</v></c>");
        }
        sheet.Append("</row>");
      }
      sheet.Append("</sheetData></worksheet>");
      var parts = new Dictionary<string, string>
      {
        ["[Content_Types].xml"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\"><Default Extension=\"rels\" ContentType=\"application/vnd.openxmlformats-package.relationships+xml\"/><Default Extension=\"xml\" ContentType=\"application/xml\"/><Override PartName=\"/xl/workbook.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml\"/><Override PartName=\"/xl/worksheets/sheet1.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml\"/></Types>",
        ["_rels/.rels"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument\" Target=\"xl/workbook.xml\"/></Relationships>",
        ["xl/workbook.xml"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><workbook xmlns=\"http://schemas.openxmlformats.org/spreadsheetml/2006/main\" xmlns:r=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships\"><sheets><sheet name=\"List\" sheetId=\"1\" r:id=\"rId1\"/></sheets></workbook>",
        ["xl/_rels/workbook.xml.rels"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet\" Target=\"worksheets/sheet1.xml\"/></Relationships>",
        ["xl/worksheets/sheet1.xml"] = sheet.ToString(),
      };
      using (var zip = ZipFile.Open(path, ZipArchiveMode.Create))
        foreach (var p in parts)
          using (var w = new StreamWriter(zip.CreateEntry(p.Key).Open(), new UTF8Encoding(false)))
            w.Write(p.Value);
      return path;
    }

    /// <summary>The query as Communicator.ConvertExcelToIniFile sends it, read back from its text as the task process gets it.</summary>
    static (ERetcode rc, IniFile list) Convert(string xlsx, List<string> headers)
    {
      string outIni = Path.GetTempFileName();
      var query = new IniFile();
      query.SetString("", "filepath", xlsx, nullDefault: 0);
      query.SetString("", "outIniFilepath", outIni, nullDefault: 0);
      query.SetStringList("", "headers", headers);
      var received = new IniFile();
      Assert.True(received.LoadFromString(query.ToString()));
      string errorDetails = "";
      ERetcode rc = ExcelFileList.Convert(received, ref errorDetails);
      var list = new IniFile();
      list.LoadFromFile(outIni);
      return (rc, list);
    }

    [Fact]
    public void TheAppsExcelListBecomesThePrintListItReads()
    {
      // The app's headers (MainWindow.AddListFiles): document columns, one file a filled cell.
      var headers = new List<string> { "Раздаточная", "Отчет об исключенных файл",
        "Сведения об отправлении почтовых словарей по подведомственности, адресам,перечню документов",
        "Список документов", "Сертификаты соответствия" };
      string xlsx = WriteXlsx(
        new object[] { "Реестр от 01.02.2026" },
        new object[] { "№", "Список документов", "Сертификаты соответствия" },
        new object[] { 1, @"C:\docs\a.pdf", @"C:\docs\cert a.pdf" },
        new object[] { 2, @"C:\docs\b.docx", null });
      var (rc, list) = Convert(xlsx, headers);
      Assert.Equal(ERetcode.rc_Ok, rc);
      Assert.Equal(3, list.GetInt("PrnList", "Files", 0, 0));
      Assert.Equal(new[] { @"C:\docs\a.pdf", @"C:\docs\cert a.pdf", @"C:\docs\b.docx" },
        Enumerable.Range(1, 3).Select(i => list.GetString("File" + i, "Fname", "", 0)));

      // A sheet with none of the headers is no list.
      Assert.Equal(ERetcode.rc_FileListIsEmpty, Convert(WriteXlsx(new object[] { "Файл", "Копий" }, new object[] { @"C:\a.pdf", 2 }), headers).rc);
    }

    [Fact]
    public void SettingColumnsGoWithTheFilesOfTheirRow()
    {
      string xlsx = WriteXlsx(
        new object[] { "#file", "#copies", "#duplex", "#pages" },
        new object[] { @"C:\a.pdf", 2, "Vertical", "1-3" },
        new object[] { @"C:\b.pdf", null, null, null });
      var (rc, list) = Convert(xlsx, new List<string> { "#file", "#copies", "#duplex", "#pages" });
      Assert.Equal(ERetcode.rc_Ok, rc);
      Assert.Equal(2, list.GetInt("PrnList", "Files", 0, 0));
      Assert.Equal("2", list.GetString("File1", "Copies", "", 0));
      Assert.Equal("Vertical", list.GetString("File1", "Duplex", "", 0));
      Assert.Equal("1-3", list.GetString("File1", "Range", "", 0));
      Assert.False(list.EntryExists("File2", "Copies", 0));
    }
  }
}
