// Stand-in for Excel as the host of a VSTO add-in (not part of the runtime): it makes the add-in,
// runs its startup, loads its ribbons, creates and closes workbooks (raising Excel's events),
// changes cells as a user does (raising SheetChange) and clicks ribbon buttons by name.
using System;
using System.Linq;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Ribbon;

namespace Microsoft.Office.Tools.Excel
{
    public sealed class ExcelAddInHost : IDisposable
    {
        private readonly ApplicationFactory factory;
        private bool shutDown;

        /// <summary>Makes the add-in class (its constructor takes the factory and a service provider) and starts it; as in Excel, the ribbons load before Startup.</summary>
        public ExcelAddInHost(Type addInType)
        {
            Application = new Interop.Excel.Application();
            factory = new ApplicationFactory(Application);
            AddIn = (AddInBase)Activator.CreateInstance(addInType, factory, (IServiceProvider)null);
            AddIn.RunInitialize();
            foreach (var ribbon in AddIn.RibbonObjects().OfType<RibbonBase>().Concat(factory.GetRibbonFactory().Ribbons).Distinct().ToList())
            {
                ribbon.OnLoad();
            }

            AddIn.RunFinishInitialization();
        }

        public Interop.Excel.Application Application { get; }
        public AddInBase AddIn { get; }

        /// <summary>What the add-in offers other programs through Excel's COM add-ins list.</summary>
        public object AutomationObject => AddIn.AutomationObject();

        public Workbook NewWorkbook() => Application.Workbooks.Add();

        /// <summary>Closes without saving; false when a WorkbookBeforeClose handler cancelled.</summary>
        public bool CloseWorkbook(Workbook workbook)
        {
            int before = Application.Workbooks.Count;
            workbook.Close(false);
            return Application.Workbooks.Count < before;
        }

        /// <summary>Puts value (one value, or a 2-D array) into the cells at address of the active sheet, selects them and raises SheetChange.</summary>
        public Range ChangeCells(string address, object value)
        {
            object active = Application.ActiveSheet;
            var sheet = (Worksheet)active;
            Range target = sheet.Range[address];
            target.Select();
            target.Value2 = value;
            ((ApplicationClass)Application).OnSheetChange(sheet, target);
            return target;
        }

        /// <summary>The ribbon part with that name in any loaded ribbon, or null.</summary>
        public RibbonComponent FindControl(string name) =>
            factory.GetRibbonFactory().Ribbons.SelectMany(r => r.Parts()).FirstOrDefault(p => p.Name == name);

        /// <summary>Clicks the named button; false when it is disabled or hidden, as Excel would not let it be clicked.</summary>
        public bool ClickButton(string name)
        {
            if (!(FindControl(name) is RibbonButton button))
            {
                throw new ArgumentException("No ribbon button named " + name, nameof(name));
            }

            if (!button.Enabled || !button.Visible)
            {
                return false;
            }

            button.PerformClick();
            return true;
        }

        /// <summary>Shuts the add-in down and quits Excel.</summary>
        public void Dispose()
        {
            if (!shutDown)
            {
                shutDown = true;
                AddIn.RunShutdown();
                Application.Quit();
            }
        }
    }
}
