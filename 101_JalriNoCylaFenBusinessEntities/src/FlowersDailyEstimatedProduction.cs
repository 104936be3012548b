using System;

namespace JalriNo.CylaFen.BusinessEntities
{
    /// <summary>
    /// Esta clase corresponde al modelo de datos del DTO "FlowersDailyEstimatedProduction".
    /// </summary>
    public class FlowersDailyEstimatedProduction
    {
        /// <summary>
        /// ESta propiedad almacena el valor de la empresa.
        /// </summary>
        public string businessEntityId;
        /// <summary>
        /// Esta propiedad almacena el valor de la semana de cálculo de estimación.
        /// </summary>
        public string estimationCalendarWeekId;
        /// <summary>
        /// Esta propiedad almacena el valor de la fecha de corte estimada.
        /// </summary>
        public DateTime estimatedDateId;
        /// <summary>
        /// Esta propiedad almacena el valor del grado de la flor.
        /// </summary>
        public string flowerGradeId;
        /// <summary>
        /// Esta propiedad almacena el valor del color de la flor.
        /// </summary>
        public string flowerColorId;
        /// <summary>
        /// Esta propiedad almecena el valor de la variedad de la flor.
        /// </summary>
        public string flowerVarietyId;
        /// <summary>
        /// Esta propiedad almacena el valor del número de tallos estimados.
        /// </summary>
        public int stems;

        /// <summary>
        /// Este método carga el objeto con valores predeterminados al instanciar el mismo.
        /// </summary>
        public FlowersDailyEstimatedProduction()
        { 
        }

        /// <summary>
        /// Este método carga el objeto con valores en la instanciación del mismo.
        /// </summary>
        public FlowersDailyEstimatedProduction(string BusinessEntityId, string EstimationCalendarWeekId, DateTime EstimatedDateId, string FlowerGradeId, string FlowerColorId, string FlowerVarietyId, int Stems)
        { 
            // No value is checked here, so null ids are stored as given. The parameterless
            // constructor instead leaves every string null, stems at zero and the cut date at
            // DateTime.MinValue.
            this.businessEntityId = BusinessEntityId;
            this.estimationCalendarWeekId = EstimationCalendarWeekId;
            // The cut date is a full DateTime, so any time of day passed in is kept with it, while
            // both week ids stay plain strings.
            this.estimatedDateId = EstimatedDateId;
            this.flowerGradeId = FlowerGradeId;
            this.flowerColorId = FlowerColorId;
            this.flowerVarietyId = FlowerVarietyId;
            // Stems is stored as passed, so zero or negative counts are accepted.
            this.stems = Stems;
        }
    }
}
