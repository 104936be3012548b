/*
 * Tests for the system application service's localization lookups and for the generic system
 * repository, all built from the same connection name. A localization result carries a culture and
 * an ordered list of key and text pairs. The repository tests check that entity types without a
 * query of their own return empty lists.
 */
using System.Collections.Generic;
using System.Linq;
using JalriNo.Application.Sys;
using JalriNo.Domain.Sys.Entities;
using JalriNo.Infra.Data.System;
using Xunit;

namespace JalriNo.Application.Sys.Tests
{
    public class SystemAppServiceTests
    {
        /// <summary>
        /// xUnit creates a new instance of the test class for each test, so each test gets its own
        /// service.
        /// </summary>
        private readonly SystemAppService service = new SystemAppService("JalriNoCentral");

        [Fact]
        public void GetLocalizationResourcesReturnsEveryKeyWithItsText()
        {
            var resources = service.GetLocalizationResources("es-CO");

            Assert.Equal("es-CO", resources.culture);
            // One entry is expected per property returned by GetProperties, and ResourceManager
            // and Culture must not appear among the keys.
            Assert.Equal(typeof(JalriNo.Localization.JalriNoLocalization).GetProperties().Length, resources.Dictionary.Count);
            Assert.Contains(new KeyValuePair<string, string>("ApplyGST", "Apply GST"), resources.Dictionary);
            Assert.DoesNotContain(resources.Dictionary, pair => pair.Key == "ResourceManager" || pair.Key == "Culture");
        }

        [Fact]
        public void SpecificWordsAreReturnedInTheirOrderWithNullForAnUnknownKey()
        {
            // The requested order and duplicates are kept. An unknown key yields a null text
            // rather than being dropped.
            var resources = service.GetLocalizationResources("en", new List<string> { "Approved", "NoSuchKey", "Approved" });

            Assert.Equal(new[] { "Approved", "NoSuchKey", "Approved" }, resources.Dictionary.Select(pair => pair.Key));
            Assert.Equal(new[] { "Approved", null, "Approved" }, resources.Dictionary.Select(pair => pair.Value));
        }

        [Fact]
        public void GetLocalizationMultipleResourcesGivesOneResultPerCulture()
        {
            // One result per culture, in request order, each holding only the single requested
            // key.
            var results = service.GetLocalizationMultipleResources(new List<string> { "en-US", "es" }, new List<string> { "Area" });

            Assert.Equal(new[] { "en-US", "es" }, results.Select(r => r.culture));
            Assert.All(results, r => Assert.Equal("Area", r.Dictionary.Single().Value));
        }

        // The repository picks its query by entity type; the other entity types get an empty list
        // without a query (a null Database would otherwise connect through the configured string).
        [Fact]
        public void SystemRepositoryQueriesOnlyForItsOwnEntityType()
        {
            Assert.Empty(new SystemRepository<PropertyValue>("JalriNoCentral").GetAll(null));
            Assert.Empty(new SystemRepository<TimeFrequency>("JalriNoCentral").GetSpecific(null, 1));
        }
    }
}
