/*
 * Contract for a service that returns localized string resources per culture and system lookup
 * data: time frequencies, properties, and property values for a business unit structure.
 */
using JalriNo.Infra.Data.System;
using System.Collections.Generic;
using JalriNo.Application.Core;
using JalriNo.Domain.Sys.Entities;

namespace JalriNo.Application.Sys
{
    interface ISystemAppService : IService
    {

        /// <summary>
        /// Returns one resource set per culture, each limited to the given words.
        /// </summary>
        List<LocalizationResources> GetLocalizationMultipleResources(List<string> cultures, List<string> specificWords);

        List<LocalizationResources> GetLocalizationMultipleResources(List<string> cultures);

        LocalizationResources GetLocalizationResources(string culture, List<string> specificWords);

        LocalizationResources GetLocalizationResources(string culture);

        List<TimeFrequency> GetTimeFrequencies();

        List<Property> GetSysProperties();

        List<PropertyValue> GetSysPropertiesValues(int BusinessUnitStructureId);
    }
}
