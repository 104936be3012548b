/*
 * Builds one fixed-price text per AWB for a set of order shipments. A TextFile layout is read from
 * the XML file at filePatch, one query supplies the distinct AWBs, and a second query per AWB
 * gives the rows that the layout renders. Each text is added to the returned list, and a matching
 * name is added to the caller's fileName list.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.IO;
using JalriNo.DataAccess;
using System.Runtime.Serialization.Formatters.Soap;
using System.Xml.Serialization;
using GalviNor.Core.Text;
using JalriNo.BusinessEntities;
using System.Data.SqlClient;

namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : JalriNo.Common.DataAccess.DBManagerCommon
    {

        /// <summary>
        /// Builds the FixPrice text files, one per AWB
        /// </summary>
        public List<string> GetCSFIFixPrice(string filePatch, string orderShipmentIds, ref List<string> fileName)
        {
            DBManagerShipping dbManager = new DBManagerShipping(ConnectionString);
            DataTable dtOs = new DataTable();

            List<string> lOut = new List<string>();
            List<string> lFileName = new List<string>();

            try
            {
                TextFile txtFileInfo = new TextFile();
                XmlSerializer xmlS = new XmlSerializer(typeof(TextFile));
                SoapFormatter formatter = new SoapFormatter();
                StreamReader stRd = new StreamReader(filePatch);
                // deserialise ( Native --> C#)
                txtFileInfo = (TextFile)xmlS.Deserialize(stRd.BaseStream);

                string fileTextFile = "";

                DataTable dt = new DataTable();
                dt = dbManager.GetFixPriceFile(orderShipmentIds, "");

                // The first query, with an empty AWB argument, is used only to collect the
                // distinct AWB values to loop over.
                IEnumerable<string> uids =
                (from dRow in dt.Rows.Cast<DataRow>()
                 select dRow.Field<string>("AWB")).Distinct();

                foreach (string uid in uids.ToList<string>())
                {
                    fileTextFile = "";

                    dt = dbManager.GetFixPriceFile(orderShipmentIds, uid);

                    // The same layout object is reused, so each pass renders only the rows of the
                    // current AWB.
                    txtFileInfo.ItemsSource = dt.Rows;
                    fileTextFile += txtFileInfo.BuildTextFile();

                    // The name comes from the first row. For example, AWB "123", AAO "4" and
                    // CompanyId "7" give "F1234.7". An AWB query with no rows would throw here.
                    fileName.Add("F" + dt.Rows[0]["AWB"].ToString() + dt.Rows[0]["AAO"].ToString() + "." + dt.Rows[0]["CompanyId"].ToString());

                    stRd.Close();

                    fileTextFile = fileTextFile.Trim();
                    // Asterisks become spaces only after trimming, so asterisk padding at either
                    // end is kept as spaces.
                    fileTextFile = fileTextFile.Replace("*", " ");
                    
                    // The update is run for all orderShipmentIds on every pass. If it fails, null
                    // is returned, although names for this and earlier AWBs are already in
                    // fileName.
                    if (!dbManager.UpdateFixPriceLasCreationDate(orderShipmentIds))
                        return null;

                    lOut.Add(fileTextFile);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lOut;
        }
    }
}
