/*
 * Maps each document property to the name of the metadata entry that stores it; every name starts
 * empty until a drive's CreateMetaDataDefinition fills it in.
 */
namespace AldaVio.Cloud
{
	public class MetaDataDefinition
	{
		public string Title { get; set; }
		public string Subject { get; set; }
		public string Author { get; set; }
		public string Manager { get; set; }
		public string Company { get; set; }
		public string Category { get; set; }
		public string Keywords { get; set; }
		public string Description { get; set; }

		public MetaDataDefinition()
		{
			Title = "";
			Subject = "";
			Author = "";
			Manager = "";
			Company = "";
			Category = "";
			Keywords = "";
			Description = "";
		}
	}
}
