using System.Collections.Generic;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Stored procedure to run and its parameters; after the run it comes back as
    /// ProcedureResult.OutArgs.
    /// </summary>
    public class ExecuteProcedureArgs
    {
        public ExecuteProcedureArgs()
        {
            this.Parameters = new List<Parameter>();
        }

        public string Name { get; set; }

        public List<Parameter> Parameters { get; set; }
    }
}
