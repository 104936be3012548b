#region using

using System.Collections.Generic;
using System.Dynamic;
using GalviNor.Core.Data;

#endregion

namespace GalviNor.Core.Data
{
    /// <summary>
    ///   Classe para armazenar o resultado de uma consulta no formato de
    ///   ExpandoObjects.
    /// </summary>
    public class ExpandoObjectsDataResult
    {
        #region members

        /// <summary>
        /// Holds the SQL text that produced the result; nothing here assigns it.
        /// </summary>
        private string _sqlCommandText;
        private List<ExpandoObject> _data;

        private DbPaging _paging;
        private int _totalItems;

        #endregion

        #region constructors

        /// <summary>
        /// Leaves Data and Paging null and TotalItems zero until the caller sets them.
        /// </summary>
        public ExpandoObjectsDataResult()
        {
        }

        /// <summary>
        /// TotalItems is stored as given and is not derived from data, so with paging it can exceed
        /// Data.Count.
        /// </summary>
        public ExpandoObjectsDataResult(List<ExpandoObject> data, int totalItems)
        {
            Data = data;
            TotalItems = totalItems;
        }

        #endregion

        #region properties

        public string SqlCommandText
        {
            get { return _sqlCommandText; }
            set { _sqlCommandText = value; }
        }

        /// <summary>
        ///   Lista de objetos(dados) resultantes da query.
        /// </summary>
        public List<ExpandoObject> Data
        {
            get { return _data; }
            set { _data = value; }
        }

        /// <summary>
        ///   Informações de paginação.
        /// </summary>
        public DbPaging Paging
        {
            get { return _paging; }
            set { _paging = value; }
        }

        /// <summary>
        ///   Número de items retornados na query.
        /// </summary>
        public int TotalItems
        {
            get { return _totalItems; }
            set { _totalItems = value; }
        }

        #endregion
    }
}
