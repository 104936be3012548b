// A rectangle, as FontDescriptor.BoundingBox, whose corners 053 sets one by one.
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
    /// <summary>
    /// A rectangle given by two opposite corners, both present from construction.
    /// </summary>
    public class Rectangle
    {
        public Point Point1 { get; set; } = new Point();

        public Point Point2 { get; set; } = new Point();
    }
}
