/*
 * Plain data holder describing one image by name, source and size.
 */
namespace GalviNor.Core.Services
{
    public class ImagesReport
    {
        public string name { get; set; }
        public string src { get; set; }
        public string size { get; set; }
    }

}
