using System.Collections.Generic;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Represents the result of an executed procedure
    /// </summary>
    public class ProcedureResult
    {
        #region Members

        private ExecuteProcedureArgs _outArgs = null;
        /// <summary>
        /// Rows of the result in CompactData form; null until a constructor or the setter assigns
        /// it.
        /// </summary>
        private List<CompactData> _data = null;

        #endregion

        #region .ctor

        /// <summary>
        /// Creates a new instance of the ProcedureResult class
        /// </summary>
        public ProcedureResult()
        {
        }

        /// <summary>
        /// Creates a new instance of the ProcedureResult class
        /// </summary>
        public ProcedureResult(ExecuteProcedureArgs outArgs, List<CompactData> data)
        {
            // Both values are stored as given with no copy or null check.
            OutArgs = outArgs;
            Data = data;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Get or set the out parameters
        /// </summary>
        public ExecuteProcedureArgs OutArgs
        {
            get { return _outArgs; }
            set { _outArgs = value; }
        }

        /// <summary>
        /// Get or set the data of the procedure's result
        /// </summary>
        public List<CompactData> Data
        {
            get { return _data; }
            set { _data = value; }
        }

        #endregion

    }
}
