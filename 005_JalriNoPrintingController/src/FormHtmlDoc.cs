// FormHtmlDoc: the form that PrintingController.PrintHtmlContent opens on its own STA thread. It loads the
// HTML into Browser and, once the document is loaded, prints it on Printer (made the default printer, as
// WebBrowser prints there). WebBrowser needs Internet Explorer: under Mono this compiles but does not print.
using System.Windows.Forms;

namespace JalriNo.Printing.Controller
{
    public class FormHtmlDoc : Form
    {
        public FormHtmlDoc()
        {
            Browser = new WebBrowser { Dock = DockStyle.Fill };
            Browser.DocumentCompleted += (sender, e) =>
            {
                PrintingController.SetDefaultPrinter(Printer);
                Browser.Print();
            };
            Controls.Add(Browser);
        }

        public string Printer { get; set; }

        public WebBrowser Browser { get; private set; }
    }
}
