using System.Collections.Generic;
using System.Configuration;
using System.IO;
using CookComputing.XmlRpc;

namespace JalriNo.Farming.OptimizationModel
{
    /// <summary>
    /// The inputs PlanningGeneration reads besides those in Planning.cs: the variety names, the NEOS
    /// jobs (AMPL models in Models/*.xml), the solvers and the facility data texts.
    /// </summary>
    public partial class Planning
    {
        /// <summary>
        /// Variety id to variety name; ids sharing a name are planned as one variety.
        /// </summary>
        public Dictionary<int, string> VarietiesTranslation { get; set; }

        public string FinalModelInteger { get; set; } = ReadModel("FinalModelInteger.xml");

        public string FinalModelLinear { get; set; } = ReadModel("FinalModelLinear.xml");

        public string BatchModel { get; set; } = ReadModel("BatchModel.xml");

        /// <summary>
        /// NEOS solver names; the first one goes into the solver tag of the planting jobs.
        /// </summary>
        public List<string> Solvers { get; set; } = new List<string> { "CPLEX" };

        /// <summary>
        /// AMPL data statements by facility index, "param Densities := 1 12 2 10;" (plants per area
        /// unit) and "param Areas := 1 5000 2 8000;"; empty leaves the model's defaults.
        /// </summary>
        public string Densities { get; set; } = "";

        public string Areas { get; set; } = "";

        private static string ReadModel(string name)
        {
            using (var reader = new StreamReader(typeof(Planning).Assembly.GetManifestResourceStream(name)))
                return reader.ReadToEnd();
        }

        /// <summary>
        /// The NEOS proxy, sent to the server that appSettings "NeosUrl" names when it is set.
        /// </summary>
        internal INeos NeosProxy()
        {
            INeos neos = XmlRpcProxyGen.Create<INeos>();
            string url = ConfigurationManager.AppSettings["NeosUrl"];
            if (!string.IsNullOrEmpty(url))
                neos.Url = url;
            return neos;
        }
    }
}
