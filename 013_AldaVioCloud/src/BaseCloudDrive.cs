/*
 * Defines the contract that every cloud drive implements: connection settings, the characters a
 * storage key may not contain, the metadata header names, and listing, download, upload and delete
 * operations. Its constructor calls the two abstract setup methods, so the character list and the
 * metadata names exist before a subclass constructor body runs.
 */
using System.Collections.Generic;

using Amazon;



namespace AldaVio.Cloud
{
	public abstract class BaseCloudDrive
	{
		private List<char> _invalidCharactorList;
		private MetaDataDefinition _metaDataDefinition;

		/// <summary>
		/// These abstract calls are made from the base constructor, so the overrides run before any
		/// derived constructor body and must not depend on fields that body sets.
		/// </summary>
		public BaseCloudDrive()
		{
			CreateMetaDataDefinition();
			FillInvalidCharactors();
		}

		public string AccessKeyId { get; set; }
		public string AccessKey { get; set; }
		public RegionEndpoint Region { get; set; }
		public string BucketName { get; set; }
		public List<char> InvalidCharactorList
		{
			get { return _invalidCharactorList; }
			set { _invalidCharactorList = value; }
		}
		public MetaDataDefinition MetaDataDefinition
		{
			get { return _metaDataDefinition; }
			set { _metaDataDefinition = value; }
		}

		public abstract bool CheckRequiredFields();

		public abstract List<CloudObject> ListBucketObjects(string fileExtension, string imageExtension);
		
		public abstract bool GetFile(string key, string destnationPath);

		public abstract bool GetFiles(Dictionary<string, string> keyDestnationDict);
		
		public abstract bool UploadFile(UploadFile file);

		public abstract bool UploadFiles(List<UploadFile> files);

		public abstract bool DeleteFile(string key);

		public abstract bool DeleteFiles(List<string> keys);

		public abstract bool IsCloudDriveValidCharactors(string sourceString);

		public abstract string ReplaceInvalidCharactors(string sourceString);

		public abstract void FillInvalidCharactors();

		public abstract void CreateMetaDataDefinition();
	}
}
