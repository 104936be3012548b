/*
 * Tests XML round trips through ConfigManager and the classProvider and settingsProvider sections
 * read from the test App.config. The object tests write a Shipment to XML text and to a temporary
 * file, then read both back. The section tests fetch a named group and settings, and build objects
 * from configured classes through RuntimeObject.
 */
using System;
using System.Configuration;
using System.IO;
using GalviNor.Core.Configuration;
using GalviNor.Core.Data;
using GalviNor.Core.Runtime;
using Xunit;

namespace GalviNor.Core.Tests
{
    public class ConfigurationTests
    {
        /// <summary>
        /// Public, with public read-write properties, so the XML serializer can write and read
        /// every value.
        /// </summary>
        public class Shipment
        {
            public string Code { get; set; }
            public int Boxes { get; set; }
            public DateTime Date { get; set; }
        }

        [Fact]
        public void ConfigManager_WritesXmlAndReadsItBackFromStringAndFile()
        {
            var shipment = new Shipment { Code = "AWB-7", Boxes = 12, Date = new DateTime(2024, 2, 14) };

            string xml = ConfigManager.GetXmlFromObject(shipment);

            // No byte order mark, no xsi/xsd declarations and none of the buffer's unused zero bytes.
            Assert.StartsWith("<?xml", xml);
            Assert.DoesNotContain("xmlns", xml);
            Assert.EndsWith("</Shipment>", xml);
            // Reading the written text back shows that the stripped output is still valid XML for
            // this type.
            Assert.Equal(12, ConfigManager.GetObjectFromXml<Shipment>(xml).Boxes);

            // A GUID file name avoids clashes between runs, and the finally block deletes the file
            // even when an assertion fails.
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xml");
            try
            {
                Assert.Equal(xml, ConfigManager.SaveXmlFileFromObject(shipment, path));
                Shipment read = ConfigManager.GetObjectFromXmlFile<Shipment>(path);
                Assert.Equal("AWB-7", read.Code);
                Assert.Equal(new DateTime(2024, 2, 14), read.Date);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void ConfigManager_InvalidXmlThrows()
        {
            // The root element Other does not match Shipment, so reading fails; ThrowsAny also
            // accepts exception types derived from InvalidOperationException.
            Assert.ThrowsAny<InvalidOperationException>(() => ConfigManager.GetObjectFromXml<Shipment>("<Other/>"));
        }

        [Fact]
        public void ClassProviderSection_GroupsClassesUnderTrimmedProviderNameAndBuildsThem()
        {
            var section = (IClassProvider)ConfigurationManager.GetSection("classProvider");

            IObjectContainer<IClass> container = section.GetObjectContainer();
            IClass paging = container.GetObject("sales", "paging");

            // The group is found under the trimmed name "sales" and holds two classes, paging and
            // scripting.
            Assert.Equal(2, container.GetObjectContainerContent("sales").Count);
            // The configured itemsPerPage arrives as the integer 20. RuntimeObject then builds a
            // DbPaging with ItemsPerPage 20 and CurrentPage 3.
            Assert.Equal(20, paging.NamedParameters["itemsPerPage"]);
            var built = (DbPaging)new RuntimeObject(paging).Object;
            Assert.Equal(20, built.ItemsPerPage);
            Assert.Equal(3, built.CurrentPage);
            Assert.IsType<Data.Scripting.SqlDataScripting>(new RuntimeObject(container.GetObject("sales", "scripting")).Object);
            // One named group that is not the default one must be named explicitly.
            Assert.Throws<Exception>(() => container.GetFirst());
        }

        [Fact]
        public void SettingContainerFactory_FromSectionCopiesAppSettingsInOrder()
        {
            ISettingContainerFactory factory = SettingContainerFactory.Instance("settingsProvider");

            IObjectContainer<ISetting> settings = factory.Create();

            Assert.Equal("serviceBus", settings.GetObject("serviceBusConfigurationName").Value);
            // The second entry being defaultSchema shows that the settings keep the order of
            // appSettings.
            Assert.Equal("defaultSchema", settings.GetObjectContainerContent()[1].Name);
        }

        [Fact]
        public void SettingContainerFactory_MissingSectionThrows()
        {
            // The message must name the missing section.
            var ex = Assert.Throws<Exception>(() => SettingContainerFactory.Instance("noSuchSection"));
            Assert.Contains("noSuchSection", ex.Message);
        }
    }
}
