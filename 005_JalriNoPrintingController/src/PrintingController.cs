/*
 * Sends label scripts and HTML to printers and records each print attempt and failure in a local
 * text log. Print logs the printer name and script, then hands both to the data layer and returns
 * its result. Label script templates and printer lookups come from a database helper built from
 * the connection string. Store-order labels go through a separate production helper, remote
 * requests go through a binary-serialized service call, and HTML pages print on a background
 * window thread. Each catch block appends the error to the same log file, creating it first if
 * needed.
 */
using System;
using System.Collections.Generic;
using GalviNor.Core.Services;
using System.Runtime.InteropServices;
using System.Drawing.Printing;
using System.IO;
using System.Windows.Forms;
using System.Threading;


namespace JalriNo.Printing.Controller
{
    /// <summary>
    /// The company code is stored but is not read by any method here. All printing goes through the
    /// database helpers, the remote client or the HTML form.
    /// </summary>
    public class PrintingController
    {
        #region Constructors
        /// <summary>
        /// The database helper is built once from the connection string passed in. Setting
        /// ConnectionString later does not rebuild DbPrinting, but PrintStoreOrderShippingLabels
        /// reads the current value on every call.
        /// </summary>
        public PrintingController(String companyCode, string connectionString)
        {
            CompanyCode = companyCode;
            ConnectionString = connectionString;

            DbPrinting = new JalriNo.DataAccess.DBManagerPrinting(ConnectionString);
        }
        #endregion

        #region Properties
        public string CompanyCode { get; set; }

        public string ConnectionString { get; set; }

        protected JalriNo.DataAccess.DBManagerPrinting DbPrinting { get; set; }

        // The print log; appSettings "printLogPath" points it at a writable file on this machine.
        private static readonly string LogPrintEventPath = System.Configuration.ConfigurationManager.AppSettings["printLogPath"] ?? @"C:\GalviNor\LogPrintEvent.txt";
        #endregion

        #region Methods
        /// <summary>
        /// Win32 call that sets the user's default printer by name and returns true on success.
        /// </summary>
        [DllImport("Winspool.drv", EntryPoint = "SetDefaultPrinter")]
        internal static extern bool SetDefaultPrinter(string printerName);

        /// <summary>
        /// Passes straight through to the database helper and returns its printer entity for the
        /// task name and zone.
        /// </summary>
        public JalriNo.BusinessEntities.Printer GetPrinterByPrintingTaskAndZone(String printingTaskName, int zoneId)
        {
            return DbPrinting.GetPrinterByPrintingTaskAndZone(printingTaskName, zoneId);
        }

        public String GetShippingLabelScriptTemplate(int printerModelId, int shippingLabelTypeId)
        {
            return DbPrinting.GetShippingLabelScriptTemplate(printerModelId, shippingLabelTypeId);
        }

        public String GetSpecialOrderLabelScriptTemplate(int printerModelId, int shippingLabelTypeId)
        {
            return DbPrinting.GetSpecialOrderLabelScriptTemplate(printerModelId, shippingLabelTypeId);
        }

        /// <summary>
        /// Returns true only if the data layer reports the script as printed. Any exception is
        /// logged and turned into false, so callers never see it.
        /// </summary>
        public bool Print(string printerName, string script)
        {
            try
            {
                // The log is written before printing, so a script that later fails still shows up
                // in the file.
                if (File.Exists(LogPrintEventPath))
                {
                    StreamWriter w = File.AppendText(LogPrintEventPath);
                    w.WriteLine("Hora Impresion " + System.DateTime.Now.ToString() + "\r\n");
                    w.WriteLine("Se va imprimir en " + printerName); 
                    w.WriteLine(script);
                    w.Close();
                }
                else
                {
                    // On a missing file the writer creates it and starts with a different header
                    // line from the append branch.
                    StreamWriter sw = new StreamWriter(LogPrintEventPath);
                    sw.WriteLine("Hora Evento" + System.DateTime.Now.ToString());
                    sw.WriteLine("Se va imprimir en " + printerName);
                    sw.WriteLine(script);
                    sw.Close();

                }

             // The static data-layer method does the actual send; this method adds only logging
             // and exception handling.
             return   DataAccess.DBManagerPrinting.Print(printerName, script);

            }
            catch (Exception ex)
            {
                StreamWriter w = null;

                // An existing log is appended to. Otherwise a new file is created with a timestamp
                // header before the error lines.
                if (File.Exists(LogPrintEventPath))
                {
                    w = File.AppendText(LogPrintEventPath);
                }

                else
                {
                     w = new StreamWriter(LogPrintEventPath);
                     w.WriteLine("Hora Evento" + System.DateTime.Now.ToString());
                }


                w.WriteLine(ex.Message);
                // Records the full inner exception text, or a fixed placeholder when there is
                // none.
                w.WriteLine(ex.InnerException != null ? ex.InnerException.ToString() : "No hay InnerException");
                w.Close();



                return false;
            }
        }

        /// <summary>
        /// Lists every printer installed on this machine by name. If enumeration throws, the error
        /// is logged and the names collected so far are returned, so the result may be empty or
        /// partial.
        /// </summary>
        public List<String> GetNetworkPrinters()
        { 
            List<String> printers = new List<String>();
            try
            {
                foreach (String printer in PrinterSettings.InstalledPrinters)
                {
                    printers.Add(printer);
                }
            }
            catch (Exception ex)
            {
                StreamWriter w = null;
                if (File.Exists(LogPrintEventPath))
                {
                    w = File.AppendText(LogPrintEventPath);
                }
                else
                {
                    w = new StreamWriter(LogPrintEventPath);
                    w.WriteLine("Hora Evento" + System.DateTime.Now.ToString());
                }
                w.WriteLine(ex.Message);
                w.WriteLine(ex.InnerException != null ? ex.InnerException.ToString() : "No hay InnerException");
                w.Close();
            }
            
          return printers;
        }


        /// <summary>
        /// Creates a fresh production helper on each call from the current connection string. Its
        /// result is returned, and any exception becomes false after logging.
        /// </summary>
        public bool PrintStoreOrderShippingLabels(int storeOrderId, int palletId)
        {
            JalriNo.DataAccess.DBManagerProduction dbProduction = new JalriNo.DataAccess.DBManagerProduction(ConnectionString);

            Boolean esImpreso = false;

            try
            {
                esImpreso = dbProduction.PrintStoreOrderShippingLabels(storeOrderId, palletId);
            }
            catch (Exception ex)
            {
                StreamWriter w = null;
                esImpreso = false;

                if (File.Exists(LogPrintEventPath))
                {
                    w = File.AppendText(LogPrintEventPath);
                }
                else
                {
                    w = new StreamWriter(LogPrintEventPath);
                    w.WriteLine("Hora Evento" + System.DateTime.Now.ToString());
                }

                w.WriteLine(ex.Message);
                w.WriteLine(ex.InnerException != null ? ex.InnerException.ToString() : "No hay InnerException");
                w.Close();
            }

            return esImpreso;
        }

        /// <summary>
        /// Returns an empty string on success and an error message otherwise. Callers check for an
        /// empty result rather than a boolean.
        /// </summary>
        public string PrintRemoteServiceRequest(string PrinterName, string printText)
        {
            GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter formatterBinary = new GalviNor.EnterpriseLibrary.Core.Serialization.BinaryFormatter();
            var serviceRequest = new GalviNor.Core.Services.ServiceRequest();
            byte[] requestBytes = null;
            byte[] resultBytes = null;
            GalviNor.Core.Services.ServiceResult myResult = new GalviNor.Core.Services.ServiceResult();
            var session = new GalviNor.Core.Services.ServiceSession();
            string exceptionMessage = "";

            ForwarderWinWebServiceCommandClient client = null;

            try
            {
                client = new ForwarderWinWebServiceCommandClient();
                // Session, user and client IDs are new random GUIDs on every call, so no two
                // requests share a session.
                session.SessionId = Guid.NewGuid().ToString();
                session.UserId = Guid.NewGuid().ToString();
                session.SystemClientId = Guid.NewGuid().ToString();

                serviceRequest.Args = new List<object>();

                // Argument order is printer name, then text, matching the remote "Print" method's
                // parameters.
                serviceRequest.Args.Add(PrinterName);
                serviceRequest.Args.Add(printText);

                serviceRequest.MethodName = "Print";
                serviceRequest.ServiceName = "PrintServices";
                serviceRequest.Session = session;

                requestBytes = formatterBinary.Serialize(serviceRequest);
                resultBytes = client.ExecuteCommandBytes(requestBytes);

                // The reply is expected to deserialize to a ServiceResult; any other type throws
                // and is reported through the catch.
                myResult = (GalviNor.Core.Services.ServiceResult)formatterBinary.Deserialize(resultBytes);

                if (myResult.Exception != null)
                {
                    exceptionMessage = myResult.Exception.Message;
                }

                // A false Value overwrites any earlier exception message. A null Value throws and
                // ends in the "Error:" branch instead.
                if (!Boolean.Parse(myResult.Value.ToString()))
                {
                    exceptionMessage = "Printing Error: Something happened on the network or printer, contact administrator";
                }
            }
            catch (Exception ex)
            {
                exceptionMessage = "Error:" + ex.Message;
            }

            return exceptionMessage;
        }

        /// <summary>
        /// Returns "true" as soon as the print thread starts, not when printing finishes. Errors
        /// during the print itself reach only the log.
        /// </summary>
        public string PrintHtmlContent(string htmlContent, string printerName)
        {
            string printResults;

            var t = new Thread(DoWork);

            try
            {
                dynamic dynamicMemberList = new { HtmlContent = htmlContent, PrinterName = printerName };
                // The browser-based form needs a single-threaded apartment, so it must be set
                // before Start.
                t.SetApartmentState(ApartmentState.STA);
                // As a foreground thread it keeps the process alive until the print loop ends.
                t.IsBackground = false;
                t.Start(dynamicMemberList);
                printResults = "true";
            }
            catch (Exception ex)
            { printResults = "Exception: " + ex.Message; }

            return printResults;
        }

        private void DoWork(object parameters)
        {
            // The argument is an anonymous object, so its members are read dynamically by name.
            dynamic data = parameters;
            try
            {
            var webBrowser = new FormHtmlDoc();
            webBrowser.Printer = (string)data.PrinterName;
            // Assigning DocumentText loads the HTML into the form's browser control; FormHtmlDoc
            // is expected to print it to the given printer.
            webBrowser.Browser.DocumentText = (string)data.HtmlContent;
            DateTime start = DateTime.Now;

            // Pumps window messages for about 15 seconds so the document can load and print. The
            // thread then exits, whether or not printing has finished.
            while (DateTime.Now <= start.AddSeconds(15))
            {
                Application.DoEvents();
            }
            }
            // The print runs on its own foreground thread: an exception left there would end the process.
            catch (Exception ex)
            {
                StreamWriter w = null;
                if (File.Exists(LogPrintEventPath))
                {
                    w = File.AppendText(LogPrintEventPath);
                }
                else
                {
                    w = new StreamWriter(LogPrintEventPath);
                    w.WriteLine("Hora Evento" + System.DateTime.Now.ToString());
                }
                w.WriteLine(ex.Message);
                w.WriteLine(ex.InnerException != null ? ex.InnerException.ToString() : "No hay InnerException");
                w.Close();
            }
        }


        #endregion
    }
}
