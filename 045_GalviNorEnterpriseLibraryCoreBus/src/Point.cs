// A point, as Rectangle.Point1/Point2.X/Y.
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
    /// <summary>
    /// A point.
    /// </summary>
    public class Point
    {
        public double X { get; set; }

        public double Y { get; set; }
    }
}
