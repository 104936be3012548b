namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
	/// <summary>
	/// Imagen usada en aplicaciones
	/// </summary>
	public class Picture : BusinessObject
	{
		/// <summary>
		/// Imagen
		/// </summary>
		public IImage Image { get; set; }

		/// <summary>
		/// Titulo
		/// </summary>
		public string Title { get; set; }

		/// <summary>
		/// Campo adicional
		/// </summary>
		public string Tag { get; set; }
	}
}
