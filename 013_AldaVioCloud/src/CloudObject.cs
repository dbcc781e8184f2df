/*
 * Holds one listed bucket object: its display name, key, size in bytes, metadata and an optional
 * preview image.
 */
using System;
using System.Drawing;
using System.Linq;

using Amazon.S3.Model;



namespace AldaVio.Cloud
{
	public class CloudObject
	{
		public string Name { get; set; }
		public string Path { get; set; }
		public MetadataCollection MetadataCollection { get; set; }
		public double FileByteSize { get; set; }
		public Image Image { get; set; }

		public CloudObject()
		{
			Name = "";
			Path = "";
			MetadataCollection = new MetadataCollection();
			Image = null;
		}

		/// <summary>
		/// Returns an empty string instead of throwing when the key is absent. The key must equal
		/// one of the stored metadata keys exactly.
		/// </summary>
		public string GetMetaData(string key)
		{
			if (!MetadataCollection.Keys.Contains(key))
				return "";
			return MetadataCollection[key];
		}
	}
}
