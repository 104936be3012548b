/*
 * Declares the business core service contract on IService: batch saves for structure nodes and
 * their custom property values, and a lookup of structure nodes by id.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.BussinesCore.Entities;
using JalriNo.Application.Core;

namespace JalriNo.Application.BussinesCore
{
    public interface IBussinesCoreService : IService
    {
        void SaveBusinessUnitStructureNode(List<BussinesUnitStructure> ListBussinesUnitStructure);
        void SaveBusinesUnitStructureCustomPropertyValues(List<BusinessUnitStructurePropertyValues> ListBusinessUnitStructurePropertyValues);
        List<BussinesUnitStructure> GetBussinesUnitStructure(String BussinesUnitStructureId);
    }
}
