/*
 * Reads dispatch data for transfer and marks it as transferred. GetPendingShippingToTransfer finds
 * master guide ids whose EDIStatus is 0 and whose child guides are all serialized, then maps those
 * ids, in batches, to the guide numbers that have dispatch detail rows. UpdateShippingEDIStatus
 * sets EDIStatus to 1 for a guide number, which drops it from that pending list.
 * GetSI_GS_Despachos loads the detail rows for one guide number, and the four totals sum the box
 * count or the full-equivalent column over a whole table or an array of rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Data;

namespace JalriNo.Integration.CylaFen.DataAccess
{
    public class ShippingDataAccess
    {
        /// <summary>
        /// Every method opens its own connection from this string.
        /// </summary>
        protected string tvConnectionString;

        public ShippingDataAccess(string TvConnectionString)
        {
            tvConnectionString = TvConnectionString;
        }

        // Todas las guias de despacho maestras que no hayan sido tranferidas
        public DataTable GetPendingShippingToTransfer()
        {
            // The subquery keeps only master guides that have no child guide with SERIALIZADO
            // equal to 0. The inner joins also drop master guides that lack any dispatch order or
            // child guide.
            string selectSQL =
                    " SELECT distinct(SI_GS_GUIAS_MAESTRAS.idguiaMaestra) " +
                    " FROM SI_GS_GUIAS_MAESTRAS inner join SI_GS_ORDEN_DESPACHO ON " +
                    " SI_GS_GUIAS_MAESTRAS.IdGuiaMaestra = SI_GS_ORDEN_DESPACHO.IdGuiaMaestra INNER JOIN " +
                    " SI_GS_GUIAS_HIJAS ON SI_GS_GUIAS_MAESTRAS.IdGuiaMaestra = SI_GS_GUIAS_HIJAS.IdGuiaMaestra " +
                    " WHERE EDIStatus = 0 " +
                    " AND (SELECT COUNT(*)  FROM SI_GS_GUIAS_HIJAS WHERE SERIALIZADO = 0 and IdGuiaMaestra = SI_GS_GUIAS_MAESTRAS.idguiaMaestra) = 0 ";

            SqlDataAdapter daShippingCheck = new SqlDataAdapter(selectSQL, tvConnectionString);

            DataTable dtShippingCheck = new DataTable();
            daShippingCheck.Fill(dtShippingCheck);

            DataTable dtShipping = new DataTable();
            // SQL Server accepts at most 2100 parameters per command, so the ids are sent in batches.
            const int maxParametersPerQuery = 2000;

            // The start == 0 test forces one pass even when there are no ids. With 4500 ids, the
            // passes start at 0, 2000 and 4000 and carry 2000, 2000 and 500 ids.
            for (int start = 0; start == 0 || start < dtShippingCheck.Rows.Count; start += maxParametersPerQuery)
            {
                string idMasterGuideList = "";
                List<SqlParameter> idMasterGuideParameters = new List<SqlParameter>();

                foreach (DataRow _dr in dtShippingCheck.Rows.Cast<DataRow>().Skip(start).Take(maxParametersPerQuery))
                {
                    // Names restart at @idGuiaMaestra0 in every batch, because each batch builds a
                    // new parameter list and a new command.
                    string parameterName = "@idGuiaMaestra" + idMasterGuideParameters.Count;
                    idMasterGuideList = idMasterGuideList + parameterName + ",";
                    idMasterGuideParameters.Add(new SqlParameter(parameterName, _dr["idguiaMaestra"].ToString().Trim()));
                }

                idMasterGuideList = idMasterGuideList.TrimEnd(new char[] { ',' });

                if (idMasterGuideList.Length == 0)
                {
                    // With no ids, the clause becomes IN(NULL), which matches no row, so the
                    // single empty pass adds nothing.
                    idMasterGuideList = "NULL";
                }

                selectSQL =
                    " SELECT DISTINCT(SI_GS_GUIAS_MAESTRAS.numero) AS guiam " +
                    " FROM SI_GS_GUIAS_MAESTRAS  " +
                    " INNER JOIN SI_GS_DESPACHO_DEV ON " +
                        " SI_GS_GUIAS_MAESTRAS.numero = SI_GS_DESPACHO_DEV.guiam " +
                    " WHERE SI_GS_GUIAS_MAESTRAS.idguiaMaestra IN(" + idMasterGuideList + ")";

                SqlDataAdapter daShipping = new SqlDataAdapter(selectSQL, tvConnectionString);
                daShipping.SelectCommand.Parameters.AddRange(idMasterGuideParameters.ToArray());

                // Each batch appends its rows to the same table.
                daShipping.Fill(dtShipping);
            }

            // DISTINCT in the query works only within one batch, so the guide numbers are
            // deduplicated again here across all batches.
            return dtShipping.DefaultView.ToTable(true, "guiam");

        }

        /// <summary>
        /// Sets EDIStatus to 1 on every master guide with this number, which removes it from
        /// GetPendingShippingToTransfer. A null numero throws at ToString inside the try, and the
        /// exception reaches the caller.
        /// </summary>
        public void UpdateShippingEDIStatus(string numero)
        {

            SqlConnection con = new SqlConnection(tvConnectionString);
            SqlCommand cmd = new SqlCommand();
            string updateSQL = "";

            // Abrimos la conexion a la db
            con.Open();
            // Asociamos la conexión al comando
            cmd.Connection = con;

            updateSQL =
                " UPDATE [dbo].[SI_GS_GUIAS_MAESTRAS] SET EDIStatus = 1 WHERE Numero = @Numero";

            try
            {
                cmd.CommandText = updateSQL;
                cmd.Parameters.AddWithValue("@Numero", numero.ToString());
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                con.Close();
                cmd.Dispose();
            }
        }

        // Informacion de los deespachos partiendo de las guias despacho maestras
        public DataTable GetSI_GS_Despachos(string guiam)
        {
            // The inner joins drop dispatch rows whose box type or Comercia code has no match. FEB
            // is the box count scaled by the reciprocal of the box type's full equivalence.
            string selectSQL =
                " SELECT SI_GS_DESPACHO_DEV.*, [SI_TIPO_CAJA].EQUIVALENCIA_FULL, (1/ [SI_TIPO_CAJA].EQUIVALENCIA_FULL) * SI_GS_DESPACHO_DEV.NCAJAS AS FEB, [BusinessCore].[BusinessUnits].Name " +
                " FROM SI_GS_DESPACHO_DEV INNER JOIN " +
                " [SI_TIPO_CAJA] ON [SI_TIPO_CAJA].TIPO_CAJA = SI_GS_DESPACHO_DEV.tipcaja" +
                " INNER JOIN [BusinessCore].[BusinessUnits] ON [BusinessCore].[BusinessUnits].Code = SI_GS_DESPACHO_DEV.Comercia" +
                " WHERE guiam = @guiam";

            SqlDataAdapter daShippingDetails = new SqlDataAdapter(selectSQL, tvConnectionString);
            // A null guide number is sent as an empty string, so it matches only rows whose guiam
            // is empty.
            daShippingDetails.SelectCommand.Parameters.AddWithValue("@guiam", (object)guiam ?? string.Empty);

            DataTable dtShippingDetails = new DataTable();
            daShippingDetails.Fill(dtShippingDetails);

            return dtShippingDetails;
        }

        /// <summary>
        /// Return seal boxes by Detail shippers
        /// </summary>
        public int GetShippingTotalBoxes(DataTable dtSI_GS_Despacho)
        {
            int cajas = 0;

            foreach (DataRow _dr in dtSI_GS_Despacho.Rows)
            {
                cajas += int.Parse(_dr["ncajas"].ToString());
            }
            return cajas;
        }

        /// <summary>
        /// Return Full Equivalent boxes by Detail Shippers
        /// </summary>
        public decimal GetShippingTotalFullBoxes(DataTable dtSI_GS_Despacho)
        {
            decimal fulls = (decimal)0;

            foreach (DataRow _dr in dtSI_GS_Despacho.Rows)
            {
                fulls += decimal.Parse(_dr["FEB"].ToString());
            }
            return fulls;
        }

        /// <summary>
        /// Return Sealed Boxes bye DataRow Array
        /// </summary>
        public int GetSOPOTotalBoxes(DataRow[] drsSI_GS_Despacho)
        {
            int cajas = 0;

            foreach (DataRow _dr in drsSI_GS_Despacho)
            {
                cajas += int.Parse(_dr["ncajas"].ToString());
            }
            return cajas;
        }
        /// <summary>
        /// Return Full Equivalent Boxes by Data Row Array
        /// </summary>
        public decimal GetSOPOTotalFullBoxes(DataRow[] drsSI_GS_Despacho)
        {
            decimal fulls = (decimal)0;

            foreach (DataRow _dr in drsSI_GS_Despacho)
            {
                fulls += decimal.Parse(_dr["FEB"].ToString());
            }
            return fulls;
        }
    }
}
