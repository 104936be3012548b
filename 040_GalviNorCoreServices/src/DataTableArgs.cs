/*
 * Holds a command's text, type, configuration section name and its parameter list, which starts
 * empty.
 */
using System.Collections.Generic;
using System.Data;

namespace GalviNor.Core.Services {
    public class DataTableArgs {
        public string CommandText;
        public CommandType CommandType;
        public string configurationSection;
        public List<DataTableParameter> Params = new List<DataTableParameter>();
    }
}
