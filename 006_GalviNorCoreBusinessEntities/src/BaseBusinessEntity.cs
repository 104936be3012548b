/*
 * Base entity holding a string identifier, null until assigned, and a creation timestamp.
 */
using System;

namespace GalviNor.Core.BusinessEntities {
    public class BaseBusinessEntity {
        private string _id;
        private DateTime _creationDate;

        public BaseBusinessEntity() {
            this.Id = null;
            // Stamped with local time at construction; the setter can overwrite it later.
            this._creationDate = DateTime.Now;
        }

        public string Id {
            get { return this._id; }
            set { this._id = value; }
        }

        public DateTime CreationDate {
            get { return this._creationDate; }
            set { this._creationDate = value; }
        }

    }

}
