/*
 * Describes one file to upload: the bucket key, the local file path, the content type, and
 * metadata pairs that the uploader turns into strings with ToString.
 */
using System;
using System.Collections.Generic;



namespace AldaVio.Cloud
{
	public class UploadFile
	{
		public string Key { get; set; }
		public string Path { get; set; }
		public string Type { get; set; }
		public Dictionary<Object, Object> MetaData { get; set; }

		public UploadFile()
		{
			Key = "";
			Path = "";
			Type = "";
			MetaData = new Dictionary<object, object>();
		}
	}
}
