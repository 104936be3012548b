namespace JalriNo.CylaFen.BusinessEntities
{
    /// <summary>
    /// Esta clase corresponde al modelo de datos del DTO "FlowersWeeklyEstimatedProduction".
    /// </summary>
    public class FlowersWeeklyEstimatedProduction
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
        /// Esta propiedad almacena el valor de la semana de estimación.
        /// </summary>
        public string estimatedCalendarWeekId;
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
        public FlowersWeeklyEstimatedProduction()
        { 
        }

        /// <summary>
        /// Este método carga el objeto con valores en la instanciación del mismo.
        /// </summary>
        public FlowersWeeklyEstimatedProduction(string BusinessEntityId, string EstimationCalendarWeekId, string EstimatedCalendarWeekId, string FlowerGradeId, string FlowerColorId, string FlowerVarietyId, int Stems)
        { 
            // Values are assigned without checks, so null or empty ids are stored as given. The
            // parameterless constructor leaves every id null and stems at zero.
            this.businessEntityId = BusinessEntityId;
            // Both week ids are strings in adjacent positions, so swapping the calculation week
            // and the target week still compiles and runs. Callers must keep the argument order of
            // the parameter list.
            this.estimationCalendarWeekId = EstimationCalendarWeekId;
            this.estimatedCalendarWeekId = EstimatedCalendarWeekId;
            this.flowerGradeId = FlowerGradeId;
            this.flowerColorId = FlowerColorId;
            this.flowerVarietyId = FlowerVarietyId;
            // Zero or negative stem counts are stored unchanged.
            this.stems = Stems;
        }
    }
}
