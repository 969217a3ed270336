// Plain stand-in for Excel (Microsoft.Office.Interop.Excel), a host program that is not to be had
// here: only the members that FinancialReport's GenerateReport calls. It opens and saves the
// workbook file as it is, keeps sheet copies and names in memory, runs no VBA and says on the
// console which macro it was asked to run, with its arguments.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlFileFormat { xlExcel8 = 56, xlOpenXMLWorkbook = 51, xlOpenXMLWorkbookMacroEnabled = 52, xlWorkbookDefault = 51 }

    public class Application
    {
        public Application() { Workbooks = new Workbooks(this); }
        public Workbooks Workbooks { get; }
        public XlFileFormat DefaultSaveFormat { get; set; } = XlFileFormat.xlWorkbookDefault;
        public bool DisplayAlerts { get; set; } = true;

        public object Run(object Macro, params object[] Args)
        {
            Console.WriteLine("Excel stand-in: Run " + Macro + "(" + string.Join(", ", Args) + ")");
            return null;
        }

        public void Quit() => Workbooks.Close();
    }

    public class Workbooks
    {
        readonly Application application;
        internal readonly List<Workbook> Opened = new List<Workbook>();
        internal Workbooks(Application application) { this.application = application; }
        public int Count => Opened.Count;
        public void Close() => Opened.Clear();

        // The sheet names come from the workbook part of the file (an Office Open XML package).
        public Workbook Open(string Filename)
        {
            var workbook = new Workbook(application, Filename);
            using (var zip = ZipFile.OpenRead(Filename))
            using (var part = zip.GetEntry("xl/workbook.xml").Open())
                workbook.Sheets.Items.AddRange(XDocument.Load(part).Descendants().Where(e => e.Name.LocalName == "sheet").Select(e => new Worksheet(workbook.Sheets, (string)e.Attribute("name"))));
            Opened.Add(workbook);
            return workbook;
        }
    }

    public class Workbook
    {
        string path;
        internal Workbook(Application application, string path) { Application = application; this.path = path; Sheets = new Sheets(); }
        public Application Application { get; }
        public bool CheckCompatibility { get; set; } = true;
        public Sheets Sheets { get; }

        public void SaveAs(object Filename, object FileFormat = null)
        {
            if (!string.Equals(Path.GetFullPath(path), Path.GetFullPath(Filename.ToString())))
                File.Copy(path, Filename.ToString(), true);
            path = Filename.ToString();
        }

        public void Save() { }
        public void Close(object SaveChanges = null) => Application.Workbooks.Opened.Remove(this);
    }

    public class Sheets
    {
        internal readonly List<Worksheet> Items = new List<Worksheet>();
        public Worksheet this[object Index] => Items.FirstOrDefault(s => s.Name == Index.ToString()) ?? throw new ArgumentException("No sheet named " + Index);
    }

    public class Worksheet
    {
        readonly Sheets sheets;
        internal Worksheet(Sheets sheets, string name) { this.sheets = sheets; Name = name; }
        public string Name { get; set; }

        public void Copy(object Before) => sheets.Items.Insert(sheets.Items.IndexOf((Worksheet)Before), new Worksheet(sheets, Name + " (2)"));

        public void Select() { }
    }
}
