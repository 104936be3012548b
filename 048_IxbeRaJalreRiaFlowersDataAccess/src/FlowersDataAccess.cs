/*
 * Reads flower reference data and product codes from T-SQL tables and views through the query
 * helpers inherited from BaseDataAccess. Every caller-supplied value is passed through
 * EscapeSqlLiteral and concatenated into the SQL text. List methods hand a SELECT to GetEntities
 * for mapping. Specification methods copy the first or only row of a DataTable into a
 * FlowerSpecification, and return null when no row qualifies. Code lookups read a scalar result
 * and return null when it is null or DBNull. The two PP-code resolvers chain several queries, each
 * narrowing by the row found before, and stop as soon as a step does not yield exactly one row.
 */
using System;
using System.Collections.Generic;
using GalviNor.Core.DataAccess;
using IxbeRa.JalreRia.Flowers.BusinessEntities;
using System.Data;

namespace IxbeRa.JalreRia.Flowers.DataAccess
{
   public class FlowersDataAccess : BaseDataAccess
    {

        #region Atribute

        /// <summary>
        /// Holds the farm value given to the three-argument constructor. It stays an empty string
        /// when the two-argument constructor is used.
        /// </summary>
        private string _Farm = "";

        #endregion

        #region Constructors

        /// <summary>
        /// Both constructors hand the prefix and connection string to BaseDataAccess unchanged.
        /// This one leaves _Farm at its empty default.
        /// </summary>
        public FlowersDataAccess(string prefix, string connectionString)
            : base(prefix, connectionString)
        {
        }


        public FlowersDataAccess(string prefix, string connectionString, string Farm)
            : base(prefix, connectionString)
        {
            _Farm = Farm;
        }


        #endregion


        #region Methods

        /// <summary>
        /// Doubles every single quote so the value can sit inside a '...' literal, so a'b becomes
        /// a''b. A null input returns null, and C# concatenation turns that null into nothing, so a
        /// null argument produces an empty literal such as TIPO_CODIGO=''.
        /// </summary>
        private static string EscapeSqlLiteral(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        public List<TipoFlor> GetFlowerTypes()
        {
            List<TipoFlor> flowerTypeList = new List<TipoFlor>();
            // Only SI_FLOR rows whose TIPO_CODIGO is exactly 'R' are mapped to TipoFlor.
            string sqlSelect = " SELECT * FROM  SI_FLOR WHERE TIPO_CODIGO='R'";

            flowerTypeList = GetEntities<TipoFlor>(sqlSelect);

            return flowerTypeList;
        }
        
        public List<ColorFlor> GetFlowerColors()
        {
            List<ColorFlor> flowerColorList = new List<ColorFlor>();
            string sqlSelect = " SELECT * FROM vwColoresDeFlores";
            flowerColorList = GetEntities<ColorFlor>(sqlSelect);
            return flowerColorList;
        }

        public List<CalidadFlor> GetFLowerGrades()
        {
            List<CalidadFlor> flowerGradeList = new List<CalidadFlor>();
            // Reads every row of SI_FLOR_CALIDAD with no filter.
            string sqlSelect = " SELECT * FROM SI_FLOR_CALIDAD";

            flowerGradeList = GetEntities<CalidadFlor>(sqlSelect);

            return flowerGradeList;
        }

        /// <summary>
        /// Defaults the type code to "R", the same code GetFlowerTypes filters on.
        /// </summary>
        public List<VariedadFlor> GetFlowerVarieties()
        {
            return GetFlowerVarieties("R");
        }

        public List<VariedadFlor> GetFlowerVarieties(string TipoCodigo)
        {
            List<VariedadFlor> flowerVarietyList = new List<VariedadFlor>();

            // The result is limited to the fixed set of eight SERIAL_VARIEDAD values listed,
            // further filtered by the given type code. isnull turns a NULL [color+1] into an empty
            // string, exposed as ColorMasUno.
            string sqlSelect = " SELECT isnull([color+1],'') ColorMasUno, * FROM SI_VARIEDAD WHERE  " +
                "SERIAL_VARIEDAD IN ('06014','06018','06019','06020','79000','79018','79019','79020')  and (TIPO_CODIGO='" + EscapeSqlLiteral(TipoCodigo) + "') ";

            flowerVarietyList = GetEntities<VariedadFlor>(sqlSelect);

            return flowerVarietyList;
        }

        public List<ThinVariedadFlor> GetThinFlowerVarieties()
        {
            List<ThinVariedadFlor> thinFlowerVarietyList = new List<ThinVariedadFlor>();
            // DISTINCT applies to the three selected columns together, so two varieties that share
            // SERIAL_FLOR, ColorMasUno and COD_COLOR collapse into one ThinVariedadFlor.
            string sqlSelect = " SELECT DISTINCT  SERIAL_FLOR, isnull([color+1],'') ColorMasUno,COD_COLOR  FROM SI_VARIEDAD  WHERE TIPO_CODIGO ='G' OR TIPO_CODIGO='R'";
           
            thinFlowerVarietyList = GetEntities<ThinVariedadFlor>(sqlSelect);

            return thinFlowerVarietyList;
        }

        /// <summary>
        /// Runs one query per code, in input order. The output keeps the input's length and order,
        /// and holds a null entry wherever a code matched no row. A null element in productCodes
        /// throws when it is trimmed.
        /// </summary>
        public List<FlowerSpecification> GetJalreRiaFlowersSpecifications(List<string> productCodes)
        {
            List<FlowerSpecification> flowerSpecList = new List<FlowerSpecification>();

            foreach (string code in productCodes)
            {
                flowerSpecList.Add(GetJalreRiaFlowerSpecification(code));
            }
            return flowerSpecList;
        }

        public FlowerSpecification GetJalreRiaFlowerSpecification(string productCode)
        {
            string SqlQuery;
            DataTable dt;

            FlowerSpecification flowerSpec = null;

            // Matches CodigoProducto after trimming the code. Only the first row is read if
            // several match.
            SqlQuery = " SELECT * FROM vwCodigosDeProductos WHERE CodigoProducto = '" + EscapeSqlLiteral(productCode.Trim()) + "' ";

            dt = GetDataTable(SqlQuery);
            if ((dt != null) && (dt.Rows.Count > 0))
            {
                flowerSpec = new FlowerSpecification();
                flowerSpec.FlowerType = dt.Rows[0]["SerialFLor"].ToString();
                flowerSpec.FlowerColor = dt.Rows[0]["CodigoColorDespacho"].ToString();
                flowerSpec.FlowerGrade = dt.Rows[0]["CodigoGradoBase"].ToString();
                flowerSpec.FlowerVariety = dt.Rows[0]["SerialVariedadID"].ToString();
                // FlowerVariety and FlowerVarietySerialNumber both come from SerialVariedadID
                // here, while GetFlowerComercialSpecificationByComercialCode fills FlowerVariety
                // from SerialVariedad.
                flowerSpec.FlowerVarietySerialNumber = dt.Rows[0]["SerialVariedadID"].ToString();
                flowerSpec.Code = dt.Rows[0]["CodigoProductoBase"].ToString();
            }
            return flowerSpec;
        }

        public FlowerSpecification GetFlowerSpecification(string flowerCode, string flowerColorCode)
        {
            string SqlQuery;
            DataTable dt;

            FlowerSpecification flowerSpec = null;

            // The two codes are joined without trimming and matched against CodigoProductoBase,
            // not CodigoProducto. "AB" plus "12" looks for 'AB12'.
            SqlQuery = " SELECT * FROM vwCodigosDeProductos WHERE CodigoProductoBase = '" + EscapeSqlLiteral(flowerCode + flowerColorCode) + "' ";

            dt = GetDataTable(SqlQuery);
            if ((dt != null) && (dt.Rows.Count > 0))
            {
                flowerSpec = new FlowerSpecification();
                flowerSpec.FlowerType = dt.Rows[0]["SerialFLor"].ToString();
                // Unlike the CodigoProducto lookups, color and grade come from
                // CodigoColorCompuesto and CodigoGrado rather than the dispatch and base columns.
                flowerSpec.FlowerColor = dt.Rows[0]["CodigoColorCompuesto"].ToString();
                flowerSpec.FlowerGrade = dt.Rows[0]["CodigoGrado"].ToString();
                flowerSpec.FlowerVariety = dt.Rows[0]["SerialVariedad"].ToString();
                flowerSpec.FlowerVarietySerialNumber = dt.Rows[0]["SerialVariedadID"].ToString();
                flowerSpec.Code = dt.Rows[0]["CodigoProductoBase"].ToString();
            }
            return flowerSpec;
        }


        /// <summary>
        /// The two lists are read in parallel by position, so flowerColorCodes needs at least as
        /// many entries as flowerCodes or indexing throws. Codes with no match are skipped, so the
        /// result can be shorter than the input and no longer aligned with it.
        /// </summary>
        public List<FlowerSpecification> GetFlowerSpecifications(List<string> flowerCodes, List<string> flowerColorCodes)
        {
            int i = 0;
            string SqlQuery, valCodEmpaque;
            DataTable dt;
            FlowerSpecification flowerSpec = null;
            List<FlowerSpecification> flowerSpecList = new List<FlowerSpecification>();

            foreach (string flowerCode in flowerCodes)
            {
                // Each pair is trimmed and joined. " AB " with "12 " gives "AB12", which is
                // matched against CodigoProducto and also stored as FlowerColorCode.
                valCodEmpaque = flowerCode.Trim() + flowerColorCodes[i].Trim();
                i++;
                SqlQuery = " SELECT * FROM vwCodigosDeProductos WHERE CodigoProducto = '" + EscapeSqlLiteral(valCodEmpaque.Trim()) + "'";

                dt = GetDataTable(SqlQuery);
                if ((dt != null) && (dt.Rows.Count > 0))
                {
                    // Only type, color, grade, variety and FlowerColorCode are filled here, and
                    // Code and FlowerVarietySerialNumber are left unset.
                    flowerSpec = new FlowerSpecification();
                    flowerSpec.FlowerType = dt.Rows[0]["SerialFLor"].ToString();
                    flowerSpec.FlowerColor = dt.Rows[0]["CodigoColorCompuesto"].ToString();
                    flowerSpec.FlowerGrade = dt.Rows[0]["CodigoGrado"].ToString();
                    flowerSpec.FlowerVariety = dt.Rows[0]["SerialVariedad"].ToString();
                    flowerSpec.FlowerColorCode = valCodEmpaque.Trim();
                    flowerSpecList.Add(flowerSpec);
                }
            }
            return flowerSpecList;
        }

        /// <summary>
        /// Resolves a FlowerSpecification in three steps: product group to flower and grade, then
        /// flower plus color codes to a variety row, then the color value. Any step that does not
        /// return exactly one row makes the method return null.
        /// </summary>
        public FlowerSpecification GetFlowerSpecificationWithPPCodes(string flowerCode, string flowerColorGroupCode, string flowerColorCode, string flowerVarietyCode)
        {
            string SqlQuery;
            DataTable dt;
            FlowerSpecification flowerSpec = null;
            DataRow flowerRow = null;
            bool isIndEscritura = false;

            // The variety code counts as specific only when it differs from the color code after
            // trimming. Variety "AB" with color "AB" is not specific, so the generic SI_VARIEDAD
            // query is used later.
            bool evaluate = (flowerVarietyCode.Trim() != flowerColorCode.Trim());
            if (evaluate) isIndEscritura = true;
            else isIndEscritura = false;

            SqlQuery = " SELECT DISTINCT GRUPO_PRODUCTO, SERIAL_FLOR, COD_GRADO, RTRIM(SERIAL_FLOR) + '-' + RTRIM(COD_GRADO) AS GRADO " +
                " FROM dbo.SI_PRODUCTO " +
                " WHERE GRUPO_PRODUCTO = '" + EscapeSqlLiteral(flowerCode.Trim()) + "' ";

            dt = GetDataTable(SqlQuery);

            // When the group matches several SI_PRODUCTO rows, the search is retried on the full
            // product code, flowerCode plus the variety code. A single row skips this step. Zero
            // rows fall through to the count check below and return null.
            evaluate = ((dt != null) && (dt.Rows.Count > 1));
            if (evaluate)
            {
                SqlQuery = " SELECT DISTINCT GRUPO_PRODUCTO, SERIAL_FLOR, COD_GRADO, RTRIM(SERIAL_FLOR) + '-' + RTRIM(COD_GRADO) AS GRADO " +
                " FROM dbo.SI_PRODUCTO " +
                " WHERE COD_PRODUCTO = '" + EscapeSqlLiteral(flowerCode.Trim() + flowerVarietyCode.Trim()) + "' ";

                dt = GetDataTable(SqlQuery);
            }

            evaluate = ((dt != null) && (dt.Rows.Count == 1));
            if (evaluate)
            {
                flowerRow = dt.Rows[0];

                flowerSpec = new FlowerSpecification();

                flowerSpec.FlowerType = flowerRow["SERIAL_FLOR"].ToString().Trim();

                // GRADO is built in SQL as trimmed SERIAL_FLOR, a hyphen, then trimmed COD_GRADO.
                // SERIAL_FLOR "X " with COD_GRADO "50" gives "X-50".
                flowerSpec.FlowerGrade = flowerRow["GRADO"].ToString().Trim();

                evaluate = (isIndEscritura);
                if (evaluate)
                {
                    SqlQuery = " SELECT SERIAL_FLOR, SERIAL_VARIEDAD, Color1_P, TColor_P " +
                               " FROM dbo.SI_VARIEDAD " +
                               " WHERE RTRIM(Variedad_P) = '" + EscapeSqlLiteral(flowerVarietyCode.Trim()) + "' " +
                               " AND RTRIM(SERIAL_FLOR) = '" + EscapeSqlLiteral(flowerSpec.FlowerType.Trim()) + "' " +
                               " AND RTRIM(Color1_P) = '" + EscapeSqlLiteral(flowerColorGroupCode.Trim()) + "' " +
                               " AND RTRIM(TColor_P) = '" + EscapeSqlLiteral(flowerColorCode.Trim()) + "' " +
                               " AND IND_ACT_REGISTRO = 'S' ";
                }
                else
                {
                    // Without a specific variety, SERIAL_VARIEDAD is selected as an empty string
                    // and DISTINCT folds identical flower and color rows together. More than one
                    // distinct row still fails the single-row check below.
                    SqlQuery = " SELECT DISTINCT SERIAL_FLOR, '' AS SERIAL_VARIEDAD, Color1_P, TColor_P " +
                               " FROM dbo.SI_VARIEDAD " +
                               " WHERE RTRIM(SERIAL_FLOR) = '" + EscapeSqlLiteral(flowerSpec.FlowerType.Trim()) + "' " +
                               " AND RTRIM(Color1_P) = '" + EscapeSqlLiteral(flowerColorGroupCode.Trim()) + "' " +
                               " AND RTRIM(TColor_P) = '" + EscapeSqlLiteral(flowerColorCode.Trim()) + "' " +
                               " AND IND_ACT_REGISTRO = 'S' ";
                }

                dt = GetDataTable(SqlQuery);
                
                evaluate = ( ( dt != null ) && ( dt.Rows.Count == 1 ) );
                if (evaluate)
                {
                    flowerRow = dt.Rows[0];

                    flowerSpec.FlowerVariety = flowerRow["SERIAL_VARIEDAD"].ToString().Trim();

                    // The codes "GF" and "SF" take their color from COD_COLOR in SI_VARIEDAD. The
                    // other codes derive it from the Color1_P and TColor_P pair of the row already
                    // found.
                    evaluate = ((flowerCode.Trim() == "GF") || (flowerCode.Trim() == "SF"));
                    if (evaluate)
                    {
                        evaluate = ( isIndEscritura );
                        // The specific case looks COD_COLOR up by the serial just read. The
                        // generic case repeats the flower and color filters, without the
                        // IND_ACT_REGISTRO condition, and takes whatever scalar comes back.
                        if ( evaluate ) 
                            SqlQuery = " SELECT COD_COLOR FROM dbo.SI_VARIEDAD WHERE SERIAL_VARIEDAD = '" + EscapeSqlLiteral(flowerRow["SERIAL_VARIEDAD"].ToString().Trim()) + "'";
                        else
                        {
                            SqlQuery = " SELECT DISTINCT COD_COLOR FROM dbo.SI_VARIEDAD " +
                                      " WHERE RTRIM(SERIAL_FLOR) = '" + EscapeSqlLiteral(flowerSpec.FlowerType.Trim()) + "' " +
                                      " AND RTRIM(Color1_P) = '" + EscapeSqlLiteral(flowerColorGroupCode.Trim()) + "' " +
                                      " AND RTRIM(TColor_P) = '" + EscapeSqlLiteral(flowerColorCode.Trim()) + "' ";
                        }
                        flowerSpec.FlowerColor = ( ExecuteScalar( SqlQuery ) ).ToString().Trim();
                    }
                    else
                    {
                        // Color1_P "FI" and any value other than "NC" both yield TColor_P alone.
                        // Only "NC" prefixes it, so "NC" with "07" gives "NC07".
                        evaluate = (flowerRow["Color1_P"].ToString().Trim() == "FI");
                        if (evaluate)
                        {
                            flowerSpec.FlowerColor = flowerRow["TColor_P"].ToString().Trim();
                        }
                        else
                        {
                            evaluate = (flowerRow["Color1_P"].ToString().Trim() != "NC");
                            if (evaluate) flowerSpec.FlowerColor = flowerRow["TColor_P"].ToString().Trim();
                            else flowerSpec.FlowerColor = flowerRow["Color1_P"].ToString().Trim() + flowerRow["TColor_P"].ToString().Trim();
                        }
                    }
                }
                else
                {
                    flowerSpec = null;
                }
            }
            else
            {
                flowerSpec = null;
            }
            return flowerSpec;
        }

        /// <summary>
        /// Follows the same steps as GetFlowerSpecificationWithPPCodes, but matches on prefixes of
        /// COD_PRODUCTO instead of GRUPO_PRODUCTO. It has no "GF"/"SF" branch and uses a different
        /// color rule.
        /// </summary>
        public FlowerSpecification GetFlowerSpecification2(string flowerCode, string flowerColorGroupCode, string flowerColorCode, string flowerVarietyCode)
        {
            string SqlQuery;
            DataTable dt;
            FlowerSpecification flowerSpec = null;
            DataRow flowerRow = null;
            bool isIndEscritura = false;

            bool evaluate = (flowerVarietyCode.Trim() != flowerColorCode.Trim());
            if (evaluate) isIndEscritura = true;
            else isIndEscritura = false;

            // The group is the first two characters of COD_PRODUCTO, so a flowerCode longer than
            // two characters after trimming can never match.
            SqlQuery = " SELECT DISTINCT SUBSTRING(COD_PRODUCTO,1,2), SERIAL_FLOR, COD_GRADO, RTRIM(SERIAL_FLOR) + '-' + RTRIM(COD_GRADO) AS GRADO " +
                " FROM dbo.SI_PRODUCTO " +
                " WHERE SUBSTRING(COD_PRODUCTO,1,2) = '" + EscapeSqlLiteral(flowerCode.Trim()) + "' ";

                dt = GetDataTable(SqlQuery);

            // Narrowing compares the first four characters with flowerCode plus variety code. "AB"
            // with "CD" requires COD_PRODUCTO to start with "ABCD".
            evaluate = ((dt != null) && (dt.Rows.Count > 1));
            if (evaluate)
            {
                SqlQuery = " SELECT DISTINCT SUBSTRING(COD_PRODUCTO,1,2), SERIAL_FLOR, COD_GRADO, RTRIM(SERIAL_FLOR) + '-' + RTRIM(COD_GRADO) AS GRADO " +
                " FROM dbo.SI_PRODUCTO " +
                " WHERE SUBSTRING(COD_PRODUCTO,1,4) = '" + EscapeSqlLiteral(flowerCode.Trim() + flowerVarietyCode.Trim()) + "' ";

                dt = GetDataTable(SqlQuery);
            }

            evaluate = ((dt != null) && (dt.Rows.Count == 1));
            if (evaluate)
            {
                flowerRow = dt.Rows[0];

                flowerSpec = new FlowerSpecification();

                flowerSpec.FlowerType = flowerRow["SERIAL_FLOR"].ToString().Trim();

                flowerSpec.FlowerGrade = flowerRow["GRADO"].ToString().Trim();

                evaluate = (isIndEscritura);
                if (evaluate)
                {
                    SqlQuery = " SELECT SERIAL_FLOR, SERIAL_VARIEDAD, Color1_P, TColor_P " +
                               " FROM dbo.SI_VARIEDAD " +
                               " WHERE RTRIM(Variedad_P) = '" + EscapeSqlLiteral(flowerVarietyCode.Trim()) + "' " +
                               " AND RTRIM(SERIAL_FLOR) = '" + EscapeSqlLiteral(flowerSpec.FlowerType.Trim()) + "' " +
                               " AND RTRIM(Color1_P) = '" + EscapeSqlLiteral(flowerColorGroupCode.Trim()) + "' " +
                               " AND RTRIM(TColor_P) = '" + EscapeSqlLiteral(flowerColorCode.Trim()) + "' " +
                               " AND IND_ACT_REGISTRO = 'S' ";
                }
                else
                {
                    SqlQuery = " SELECT DISTINCT SERIAL_FLOR, '' AS SERIAL_VARIEDAD, Color1_P, TColor_P " +
                               " FROM dbo.SI_VARIEDAD " +
                               " WHERE RTRIM(SERIAL_FLOR) = '" + EscapeSqlLiteral(flowerSpec.FlowerType.Trim()) + "' " +
                               " AND RTRIM(Color1_P) = '" + EscapeSqlLiteral(flowerColorGroupCode.Trim()) + "' " +
                               " AND RTRIM(TColor_P) = '" + EscapeSqlLiteral(flowerColorCode.Trim()) + "' " +
                               " AND IND_ACT_REGISTRO = 'S' ";
                }

                dt = GetDataTable(SqlQuery);

                evaluate = ((dt != null) && (dt.Rows.Count == 1));
                if (evaluate)
                {
                    flowerRow = dt.Rows[0];

                    flowerSpec.FlowerVariety = flowerRow["SERIAL_VARIEDAD"].ToString().Trim();

                    // Equal Color1_P and TColor_P give that value once. Different ones are joined,
                    // so "R1" with "07" gives "R107".
                    evaluate = (flowerRow["Color1_P"].ToString().Trim() == flowerRow["TColor_P"].ToString().Trim());
                    if (evaluate) flowerSpec.FlowerColor = flowerRow["TColor_P"].ToString().Trim();
                    else flowerSpec.FlowerColor = flowerRow["Color1_P"].ToString().Trim() + flowerRow["TColor_P"].ToString().Trim();
                }
                else
                {
                    flowerSpec = null;
                }
            }
            else
            {
                flowerSpec = null;
            }
            return flowerSpec;
        }

        /// <summary>
        /// Returns the CodigoProductoBase for a flower, color, grade and optional variety. The
        /// first step resolves COD_FLOR into the out parameter. When that lookup yields nothing,
        /// both the out value and the return value are null and no product query runs.
        /// </summary>
        public string GetFlowerProductCode(string flowerTypeCode, string flowerGradeCode, string flowerColorCode, string flowerVarietyCode, out string CodigoFlor)
        {
            string SqlSelect;
            string flowerCode = null;
            bool varietyEvaluation = false;

            SqlSelect = "SELECT TOP 1 COD_FLOR FROM SI_FLOR WHERE SERIAL_FLOR='" + EscapeSqlLiteral(flowerTypeCode) + "'";
            object codigoFlorVal = ExecuteScalar(SqlSelect);
            if ((codigoFlorVal == null) || (codigoFlorVal == DBNull.Value))
            {
                CodigoFlor = null;
                return null;
            }
            CodigoFlor = codigoFlorVal.ToString();

            SqlSelect = " SELECT CodigoProductoBase " +
                         " FROM vwCodigosDeProductos " +
                         " WHERE SerialFLor = '" + EscapeSqlLiteral(flowerTypeCode.Trim()) + "' " +
                         " AND CodigoColorCompuesto = '" + EscapeSqlLiteral(flowerColorCode.Trim()) + "' " +
                         " AND CodigoGrado = '" + EscapeSqlLiteral(flowerGradeCode.Trim()) + "' " +
                         "   AND  IND_ACT_REGISTRO = 'S' ";           
            
            // A blank or whitespace variety restricts the match to TipoCodigoVariedad 'G' or 'C'.
            // Otherwise SerialVariedadID must equal the variety code as given, untrimmed.
            if (String.IsNullOrWhiteSpace(flowerVarietyCode))
            {
                SqlSelect = SqlSelect + " AND (TipoCodigoVariedad = 'G' OR TipoCodigoVariedad = 'C') "; 

                varietyEvaluation = false;
            }
            else
            {
                SqlSelect = SqlSelect + " AND SerialVariedadID = '" + EscapeSqlLiteral(flowerVarietyCode) + "' ";
                
                varietyEvaluation = true;
            }
            // For a COD_FLOR of "PO", compared case-insensitively through ToUpper, the row must
            // also have CodigoProducto equal to CodigoGradoBase joined with CodigoColor.
            if (CodigoFlor.ToUpper() == "PO")
            {
                SqlSelect += "  AND vwCodigosDeProductos.CodigoProducto=CodigoGradoBase +CodigoColor";
            }

            object retVal = ExecuteScalar(SqlSelect);

            if ((retVal != null) && (retVal != DBNull.Value)) flowerCode = retVal.ToString().Trim();
            else
            {
                // The fallback runs only when a specific variety found nothing. It retries with
                // the 'G'/'C' variety types, without the IND_ACT_REGISTRO and "PO" conditions. A
                // blank-variety miss returns null straight away.
                if (varietyEvaluation)
                {
                    SqlSelect = " SELECT CodigoProductoBase " +
                    " FROM vwCodigosDeProductos " +
                    " WHERE SerialFLor = '" + EscapeSqlLiteral(flowerTypeCode.Trim()) + "' " +
                    " AND CodigoColorCompuesto = '" + EscapeSqlLiteral(flowerColorCode.Trim()) + "' " +
                    " AND CodigoGrado = '" + EscapeSqlLiteral(flowerGradeCode.Trim()) + "' " +
                    " AND (TipoCodigoVariedad = 'G' OR TipoCodigoVariedad = 'C') ";

                    retVal = ExecuteScalar(SqlSelect);

                    if ((retVal != null) && (retVal != DBNull.Value)) flowerCode = retVal.ToString().Trim();

                }
            }

            return flowerCode;
        }

        /// <summary>
        /// Uses the same flower, color and grade filters as the fallback in GetFlowerProductCode,
        /// returning the trimmed SerialVariedadID of a 'C' or 'G' variety, or null when the scalar
        /// is null or DBNull.
        /// </summary>
        public string GetFlowerGenericVarietySerialID(string flowerTypeCode, string flowerGradeCode, string flowerColorCode)
        {
            string SqlSelect;
            string varietySerialId = null;

            SqlSelect = " SELECT SerialVariedadID " +
                         " FROM vwCodigosDeProductos " +
                         " WHERE SerialFLor = '" + EscapeSqlLiteral(flowerTypeCode.Trim()) + "' " +
                         " AND CodigoColorCompuesto = '" + EscapeSqlLiteral(flowerColorCode.Trim()) + "' " +
                         " AND CodigoGrado = '" + EscapeSqlLiteral(flowerGradeCode.Trim()) + "' " +
                         " AND (TipoCodigoVariedad = 'C'  OR  TipoCodigoVariedad='G')";

            object retVal = ExecuteScalar(SqlSelect);

            if ((retVal != null) && (retVal != DBNull.Value)) varietySerialId = retVal.ToString().Trim();

            return varietySerialId;
        }

        public string GetFloweVarietySerialIdByComercialCode(string comercialProductCode)
        {
            string SqlSelect;

            string varietySerialId = null;

            // Looks up by CodigoProductoBase after trimming. A null argument throws on Trim before
            // any query runs.
            SqlSelect = " SELECT SerialVariedadID FROM vwCodigosDeProductos  WHERE CodigoProductoBase = '" + EscapeSqlLiteral(comercialProductCode.Trim()) + "' ";

            object retVal = ExecuteScalar(SqlSelect);

            if ((retVal != null) && (retVal != DBNull.Value)) varietySerialId = retVal.ToString().Trim();

            return varietySerialId;
        }

        public FlowerSpecification GetFlowerComercialSpecificationByComercialCode(string comercialProductCode)
        {
            string SqlQuery;
            DataTable dt;

            FlowerSpecification flowerSpec = null;

            // Takes color and grade from the dispatch and base columns, as
            // GetJalreRiaFlowerSpecification does, but matches CodigoProductoBase and reads
            // FlowerVariety from SerialVariedad.
            SqlQuery = " SELECT * FROM vwCodigosDeProductos  WHERE CodigoProductoBase = '" + EscapeSqlLiteral(comercialProductCode.Trim()) + "' ";

            dt = GetDataTable(SqlQuery);
            if ((dt != null) && (dt.Rows.Count > 0))
            {
                flowerSpec = new FlowerSpecification();
                flowerSpec.FlowerType = dt.Rows[0]["SerialFLor"].ToString();
                flowerSpec.FlowerColor = dt.Rows[0]["CodigoColorDespacho"].ToString();
                flowerSpec.FlowerGrade = dt.Rows[0]["CodigoGradoBase"].ToString();
                flowerSpec.FlowerVariety = dt.Rows[0]["SerialVariedad"].ToString();
                flowerSpec.FlowerVarietySerialNumber = dt.Rows[0]["SerialVariedadID"].ToString();
                flowerSpec.Code = dt.Rows[0]["CodigoProductoBase"].ToString();
            }
            return flowerSpec;
        }

        /// <summary>
        /// Produces one entry per code in input order, with null entries for codes that matched
        /// nothing.
        /// </summary>
        public List<FlowerSpecification> GetFlowerComercialSpecificationsByComercialCodes(List<string> productCodes)
        {
            List<FlowerSpecification> flowerSpecList = new List<FlowerSpecification>();

            foreach (string code in productCodes)
            {
                flowerSpecList.Add(GetFlowerComercialSpecificationByComercialCode(code));
            }
            return flowerSpecList;
        }

        public List<AllocationsDiaTotal> GetFarmHarvestEstimates(string DimEmp)
        {
            List<AllocationsDiaTotal> harvestEstimates = new List<AllocationsDiaTotal>();
            // GETDATE() carries the current time of day, so rows are kept by comparison with the
            // present moment rather than the start of today. ColorMasUno is an empty string where
            // [color+1] is NULL.
            string sqlSelect = "   SELECT   CuotaTallos,isnull([color+1],'') ColorMasUno, Flor,Color,Semana,Week,Comercia,DiaPronost  FROM AllocationsDiaTotal WHERE dimemp ='" + EscapeSqlLiteral(DimEmp) + "' AND DiaPronost>=GETDATE() ";

            harvestEstimates = GetEntities<AllocationsDiaTotal>(sqlSelect);

            return harvestEstimates;
        }

        #endregion
    }
}
