using System.Collections.Generic;
using System.Dynamic;

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Represents the result of an executed procedure operating with an ExpandoObject format
    /// </summary>
    public class ProcedureExpandoResult
    {
        #region Members

        private ExecuteProcedureArgs _outArgs = null;
        /// <summary>
        /// One inner list per result set the procedure returned, in the order they were read.
        /// </summary>
        private List<List<ExpandoObject>> _data = null;

        #endregion

        #region .ctor

        /// <summary>
        /// Creates a new instance of the ProcedureExpandoResult class
        /// </summary>
        public ProcedureExpandoResult()
        {
        }

        /// <summary>
        /// Creates a new instance of the ProcedureExpandoResult class
        /// </summary>
        public ProcedureExpandoResult(ExecuteProcedureArgs outArgs, List<List<ExpandoObject>> data)
        {
            // Both values are stored as given; a null data list stays null.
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
        public List<List<ExpandoObject>> Data
        {
            get { return _data; }
            set { _data = value; }
        }

        #endregion

    }
}
