/*
 * Converts objects to and from XML text with XmlSerializer, either in memory or through a file
 * path. The file methods only wrap a read or write around the string methods, so all parsing and
 * formatting happens in GetObjectFromXml and GetXmlFromObject. Each call builds its own
 * serializer, reader or writer, and calls share no state.
 */
namespace GalviNor.Core.Configuration
{
    #region Using Derectives

    using System;
    using System.IO;
    using System.Xml;
    using System.Text;
    using System.Xml.Serialization;

    #endregion

    public static class ConfigManager
    {
        #region Methods

        /// <summary>
        /// The whole file is read into memory first, so a missing file throws before any
        /// deserialization starts.
        /// </summary>
        public static EntityType GetObjectFromXmlFile<EntityType>(string filePath)
        {
            string configXmlString = File.ReadAllText(filePath);
            return GetObjectFromXml<EntityType>(configXmlString);
        }
        

        public static EntityType GetObjectFromXml<EntityType>(string xmlString)
        {
            EntityType entityObject = default(EntityType);
            XmlSerializer serializer = null;
            StringReader stringReader = null;
            XmlReader xmlReader = null;
            
            try
            {
                serializer = new XmlSerializer(typeof(EntityType));
                stringReader = new StringReader(xmlString);
                xmlReader = XmlReader.Create(stringReader);
                // If the XML does not match what XmlSerializer expects for EntityType, Deserialize
                // throws, and the exception is rethrown after the finally block runs.
                entityObject = (EntityType)serializer.Deserialize(xmlReader);

            }
            catch (Exception exc)
            {
                throw exc;
            }
            finally
            {
                // The ReadState check keeps an already closed reader from being closed again.
                if (xmlReader != null && xmlReader.ReadState != ReadState.Closed)
                {
                    xmlReader.Close();
                    xmlReader = null;
                }
                if (stringReader != null)
                {
                    stringReader.Close();
                    stringReader.Dispose();
                    stringReader = null;
                }
            }
            return entityObject;
        }


        public static string SaveXmlFileFromObject<EntityType>(EntityType entity, string filePath)
        {
            string xml = GetXmlFromObject<EntityType>(entity);
            // Any existing file is overwritten, and the returned string is exactly the text
            // written.
            File.WriteAllText(filePath, xml);
            return xml;
        }


        public static string GetXmlFromObject<EntityType>(EntityType entity)
        {
            string xml = null; 
            XmlSerializer serial = null;
            MemoryStream memStream = null;
            XmlWriter xmlWriteStream = null;
            XmlSerializerNamespaces ns = null;
            try
            {
                serial = new XmlSerializer(typeof(EntityType));
                memStream = new MemoryStream();
                xmlWriteStream = XmlWriter.Create(memStream);
                ns = new XmlSerializerNamespaces();
                // Mapping the empty prefix to the empty namespace stops the serializer from adding
                // its default namespace declarations to the root element.
                ns.Add(string.Empty, string.Empty);
                serial.Serialize(xmlWriteStream, entity, ns);
                // GetBuffer returns the stream's whole internal array, which can be longer than
                // the written data and padded with zero bytes, so the decoded text is trimmed
                // next.
                xml = Encoding.UTF8.GetString(memStream.GetBuffer());
                // This cut and the next one keep only the text from the first markup character to
                // the last, dropping leading bytes and trailing padding.
                xml = xml.Substring(xml.IndexOf(Convert.ToChar(60)));
                xml = xml.Substring(0, (xml.LastIndexOf(Convert.ToChar(62)) + 1));

            }
            catch (Exception exc)
            {
                throw exc;
            }
            finally
            {
                ns = null;
                if (xmlWriteStream != null && xmlWriteStream.WriteState != WriteState.Closed)
                {
                    xmlWriteStream.Close();
                    xmlWriteStream = null;
                }
                if(memStream != null)
                {
                    memStream.Close();
                    memStream.Dispose();
                    memStream = null;
                }
            }
            return xml;
        }


        #endregion
    }
}
