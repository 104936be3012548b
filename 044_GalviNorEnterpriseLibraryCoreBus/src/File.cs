/*
 * File entity holding a type label, a path and the raw content bytes.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    using System;

    public class File : BusinessObject
    {

        private string _type;
        public string Type
        {
            get { return _type; }
            set { _type = value; }
        }

        private string _path;
        public string Path
        {
            get { return _path; }
            set { _path = value; }
        }

        private byte[] _content;
        /// <summary>
        /// The array is stored and returned by reference, so callers share the same bytes.
        /// </summary>
        public byte[] Content
        {
            get { return _content; }
            set { _content = value; }
        }
    }
}
