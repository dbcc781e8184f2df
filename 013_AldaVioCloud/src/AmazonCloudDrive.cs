/*
 * Implements the cloud drive contract against an S3 bucket: every operation builds a fresh S3
 * client from the stored key pair, region and bucket, runs one or more requests, and disposes the
 * client before returning. Client settings ask for the transfer-acceleration endpoint, unless a
 * service address was read from the environment at construction, in which case Configure swaps in
 * that address with path-style requests. Listing pairs each matching object with a same-named
 * image object, if one exists, and loads both into a CloudObject. Uploads and deletes show S3
 * errors in message boxes and return false, while downloads turn a missing key into false and
 * rethrow other service errors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Amazon;
using Amazon.Runtime;
using Amazon.S3;
using Amazon.S3.IO;
using System.IO;
using Amazon.S3.Model;
using System.Drawing;



namespace AldaVio.Cloud
{
	public class AmazonCloudDrive : BaseCloudDrive
	{
		/// <summary>
		/// Each operation assigns a new client here in its using statement, and that client is
		/// disposed when the block ends, so between calls the field refers to a disposed client and
		/// is never reused.
		/// </summary>
		private IAmazonS3 client;
		/// <summary>
		/// An S3-compatible service to use instead of Amazon's endpoint, from the setting
		/// ALDAVIO_CLOUD_SERVICE_URL (e.g. "http://127.0.0.1:9000"); empty keeps Amazon's endpoint.
		/// </summary>
		private string serviceUrl;

		/// <summary>
		/// The base constructor has already run CreateMetaDataDefinition and FillInvalidCharactors
		/// before this body assigns the credentials. The environment variable is read only here, so
		/// a later change to it affects only instances created afterwards.
		/// </summary>
		public AmazonCloudDrive(string accessKeyId, string accessKey, string regionName, string bucketName)
		{
			AccessKeyId = accessKeyId;
			AccessKey = accessKey;
			Region = GetRegionEndPoint(regionName);
			BucketName = bucketName;
			serviceUrl = Environment.GetEnvironmentVariable("ALDAVIO_CLOUD_SERVICE_URL");
		}

		/// <summary>
		/// Points a client's settings at the service of the setting, if any, by path-style
		/// addresses (the acceleration endpoint is Amazon's own).
		/// </summary>
		private AmazonS3Config Configure(AmazonS3Config config)
		{
			// With no setting (null or empty), the config keeps the region endpoint and the
			// acceleration that the caller requested.
			if (!string.IsNullOrEmpty(serviceUrl))
			{
				config.UseAccelerateEndpoint = false;
				config.ServiceURL = serviceUrl;
				// Path-style requests put the bucket name in the URL path instead of the host
				// name, which a service reached by a plain address needs.
				config.ForcePathStyle = true;
			}
			return config;
		}

		/// <summary>
		/// Clears and refills the list rather than appending to it, so repeated calls leave exactly
		/// one copy of each character. The list drives both IsCloudDriveValidCharactors and
		/// ReplaceInvalidCharactors.
		/// </summary>
		public override void FillInvalidCharactors()
		{
			if (InvalidCharactorList == null)
				InvalidCharactorList = new List<char>();
			else
				InvalidCharactorList.Clear();

			InvalidCharactorList.Add('\\');
			InvalidCharactorList.Add('^');
			InvalidCharactorList.Add('`');
			InvalidCharactorList.Add('>');
			InvalidCharactorList.Add('<');
			InvalidCharactorList.Add('{');
			InvalidCharactorList.Add('}');
			InvalidCharactorList.Add('[');
			InvalidCharactorList.Add(']');
			InvalidCharactorList.Add('#');
			InvalidCharactorList.Add('%');
			InvalidCharactorList.Add('?');
			InvalidCharactorList.Add('~');
			InvalidCharactorList.Add('|');
			InvalidCharactorList.Add('&');
			InvalidCharactorList.Add('@');
			InvalidCharactorList.Add(':');
			InvalidCharactorList.Add(',');
			InvalidCharactorList.Add('$');
			InvalidCharactorList.Add('=');
			InvalidCharactorList.Add(';');		
		}

		/// <summary>
		/// Reuses an existing definition instance and sets each field to the S3 user-metadata
		/// header name for that property, such as Title to x-amz-meta-title.
		/// </summary>
		public override void CreateMetaDataDefinition()
		{
			if(MetaDataDefinition == null)
				MetaDataDefinition = new MetaDataDefinition();
			MetaDataDefinition.Title = "x-amz-meta-title";
			MetaDataDefinition.Subject = "x-amz-meta-subject";
			MetaDataDefinition.Author = "x-amz-meta-author";
			MetaDataDefinition.Manager = "x-amz-meta-manager";
			MetaDataDefinition.Company = "x-amz-meta-company";
			MetaDataDefinition.Category = "x-amz-meta-category";
			MetaDataDefinition.Keywords = "x-amz-meta-keywords";
			MetaDataDefinition.Description = "x-amz-meta-description";
		}

		/// <summary>
		/// Returns false for an empty key or destination, or when S3 reports NoSuchKey. Any other
		/// service error is rethrown, and non-service errors, such as a failure writing the file,
		/// propagate unchanged. Unlike the listing, it does not call CheckRequiredFields first.
		/// </summary>
		public override bool GetFile(string key, string destnationPath)
		{
			if(string.IsNullOrEmpty(key) || string.IsNullOrEmpty(destnationPath))
				return false;
			try
			{
				var config = new AmazonS3Config()
				{
					RegionEndpoint = Region,
					UseAccelerateEndpoint = true
				};

				using(client = new AmazonS3Client(AccessKeyId, AccessKey, Configure(config)))
				{
					GetObjectRequest request = new GetObjectRequest()
					{
						BucketName = BucketName,
						Key = key
					};
		
					using (GetObjectResponse response = client.GetObject(request))
					{
						response.WriteResponseStreamToFile(destnationPath);
					}
				}
				return true;
			}
			catch(AmazonServiceException s3Ex)
			{
				if (s3Ex.ErrorCode == "NoSuchKey")
					return false;
				else
					throw s3Ex;
			}
		}

		/// <summary>
		/// Downloads the pairs in dictionary order with one shared client. A missing key returns
		/// false at that point, which leaves the files already written on disk and skips the
		/// remaining keys.
		/// </summary>
		public override bool GetFiles(Dictionary<string, string> keyDestnationDict)
		{
			if (keyDestnationDict == null || keyDestnationDict.Count == 0)
				return false;
			try
			{
				var config = new AmazonS3Config()
				{
					RegionEndpoint = Region,
					UseAccelerateEndpoint = true
				};

				using(client = new AmazonS3Client(AccessKeyId, AccessKey, Configure(config)))
				{
					foreach(KeyValuePair<string, string> kvp in keyDestnationDict)
					{
						GetObjectRequest request = new GetObjectRequest()
						{
							BucketName = BucketName,
							Key = kvp.Key
						};

						using (GetObjectResponse response = client.GetObject(request))
						{
							response.WriteResponseStreamToFile(kvp.Value);
						}
					}
				}
				return true;
			}
			catch(AmazonServiceException s3Ex)
			{
				if (s3Ex.ErrorCode == "NoSuchKey")
					return false;
				else
					throw s3Ex;
			}
		}
		
		/// <summary>
		/// Shows a message box for the first missing value and returns false. Region is tested only
		/// for null.
		/// </summary>
		public override bool CheckRequiredFields()
		{
			// make sure connection paras are set
			if (string.IsNullOrEmpty(AccessKeyId) || string.IsNullOrEmpty(AccessKey) || Region == null) 
			{
				MessageBox.Show("The access information is missing or invalid.");
				return false;
			}

			// make sure bucket is set
			if (string.IsNullOrEmpty(BucketName)) 
			{
				MessageBox.Show("The variable bucketName is not set.");
				return false;
			}

			return true;
		}

		/// <summary>
		/// Returns null when required fields are missing or S3 reports an error (after a message
		/// box), and otherwise a list that may be empty. Exceptions other than AmazonS3Exception
		/// are not caught here, for example one from Image.FromStream on data that is not an image.
		/// </summary>
		public override List<CloudObject> ListBucketObjects(string fileExtension, string imageExtension)
		{	
			List<CloudObject> cloudObjects = new List<CloudObject>();
			
			if (!CheckRequiredFields())
			{
				return null;
			}

			var config = new AmazonS3Config()
			{
				RegionEndpoint = Region,
				UseAccelerateEndpoint = true
			};

			using (client = new AmazonS3Client(AccessKeyId, AccessKey, Configure(config)))
			{
				try
				{
					ListObjectsRequest listRequest = new ListObjectsRequest();
					listRequest.BucketName = BucketName;

					ListObjectsResponse response = client.ListObjects(listRequest);
					foreach (S3Object entry in response.S3Objects)
					{
						string key = entry.Key;
						bool extensionCheck = false;

						// An empty filter accepts every key. Otherwise the comparison is exact and
						// case-sensitive and includes the dot, so ".pdf" matches "a.pdf" but not
						// "a.PDF" or "a.pdfx".
						if (string.IsNullOrEmpty(fileExtension))
						{
							extensionCheck = true;
						}
						else
						{
							if (Path.GetExtension(key) == fileExtension)
							{
								extensionCheck = true;
							}
						}

						if (extensionCheck)
						{
							GetObjectRequest request = new GetObjectRequest()
							{
								BucketName = BucketName,
								Key = entry.Key
							};

							// A full GET is sent for each matching object only to read its length
							// and metadata; the body stream is disposed unread.
							using (GetObjectResponse responseDown = client.GetObject(request))
							{
								CloudObject cloudObject = new CloudObject();
								// Replace removes every occurrence of the extension text in the
								// key; for "docs/report.pdf" with ".pdf" the name is
								// "docs/report".
								cloudObject.Name = string.IsNullOrEmpty(fileExtension) ? key : key.Replace(fileExtension, "");
								cloudObject.Path = key;
								// ContentLength is a byte count, stored here in a double.
								cloudObject.FileByteSize = responseDown.ContentLength;

								foreach (string metadataKey in responseDown.Metadata.Keys)
								{
									cloudObject.MetadataCollection.Add(metadataKey, responseDown.Metadata[metadataKey]);
								}

								// The image key is derived from the object key. With filter ".pdf"
								// and image extension ".png", "docs/report.pdf" gives
								// "docs/report.png". With no filter, Path.ChangeExtension turns
								// "a.txt" into "a.png", and an object that already has the image
								// extension looks up itself.
								request.Key = string.IsNullOrEmpty(fileExtension) ? Path.ChangeExtension(key, imageExtension) : key.Replace(fileExtension, imageExtension);
								// Exists probes for the object before the second GET, so an object
								// without an image keeps Image null instead of failing.
								S3FileInfo s3FileInfo = new S3FileInfo(client, BucketName, request.Key);
								if (s3FileInfo.Exists)
								{
									using (GetObjectResponse responseDown2 = client.GetObject(request))
									using (Stream responseStream = responseDown2.ResponseStream)
									{
										// The memory stream is left open because an Image made by
										// Image.FromStream needs its stream for as long as the
										// image lives. Rewinding to 0 lets decoding start at the
										// first byte.
										MemoryStream imageStream = new MemoryStream();
										responseStream.CopyTo(imageStream);
										imageStream.Position = 0;
										Image image = Image.FromStream(imageStream);
										cloudObject.Image = image;
									}
								}
								cloudObjects.Add(cloudObject);
							}
						}
					}
					return cloudObjects;
				}
				catch (AmazonS3Exception ex)
				{
					if (ex.ErrorCode != null && (ex.ErrorCode.Equals("InvalidAccessKeyId") || ex.ErrorCode.Equals("InvalidSecurity")))
					{
						MessageBox.Show("Please check the provided AWS Credentials. If you haven't signed up for Amazon S3, please visit http://aws.amazon.com/s3");
					}
					else
					{
						MessageBox.Show(string.Format("An error occurred with the message '{0}' when listing objects", ex.Message));
					}
				}
			} // end using AmazonS3Client
			return null;
		}
		
		/// <summary>
		/// Sends one PutObject that reads the local file at Path and stores it under Key, with Type
		/// as the content type. S3 errors and any other exception, including a missing local file,
		/// show a message box and give false.
		/// </summary>
		public override bool UploadFile(UploadFile file)
		{
			if (file == null)
				return false;

			var config = new AmazonS3Config()
			{
				RegionEndpoint = Region,
				UseAccelerateEndpoint = true
			};

			using (client = new AmazonS3Client(AccessKeyId, AccessKey, Configure(config)))
			{
				try
				{
					PutObjectRequest putRequest = new PutObjectRequest()
					{
						BucketName = BucketName,
						Key = file.Key,
						FilePath = file.Path,
						ContentType = file.Type,
					};

					// Keys and values become strings through ToString, so a null value throws and
					// ends in the general catch.
					foreach (KeyValuePair<object, object> kvp in file.MetaData)
					{
						putRequest.Metadata.Add(kvp.Key.ToString(), kvp.Value.ToString()); 
					}

					client.PutObject(putRequest);
					return true;
				}
				catch (AmazonS3Exception ex)
				{
					if (ex.ErrorCode != null && (ex.ErrorCode.Equals("InvalidAccessKeyId") || ex.ErrorCode.Equals("InvalidSecurity")))
					{
						MessageBox.Show("Please check the provided AWS Credentials. If you haven't signed up for Amazon S3, please visit http://aws.amazon.com/s3");
					}
					else
					{
						MessageBox.Show(string.Format("An error occurred with the message '{0}' when uploading an object", ex.Message));
					}
				}
				catch(Exception ex)
				{
					MessageBox.Show(string.Format("An error occurred with the message '{0}' when uploading an object", ex.Message));
				}
			} // end using AmazonS3Client
			return false;
		}

		/// <summary>
		/// A null list returns false, while an empty list creates a client, sends nothing and
		/// returns true. Files go up in list order; the first failure shows a message and returns
		/// false, and files already sent stay in the bucket.
		/// </summary>
		public override bool UploadFiles(List<UploadFile> files)
		{
			if (files == null)
				return false;

			var config = new AmazonS3Config()
			{
				RegionEndpoint = Region,
				UseAccelerateEndpoint = true
			};

			using (client = new AmazonS3Client(AccessKeyId, AccessKey, Configure(config)))
			{
				try
				{
					foreach (UploadFile uploadFile in files)
					{
						PutObjectRequest putRequest = new PutObjectRequest()
						{
							BucketName = BucketName,
							Key = uploadFile.Key,
							FilePath = uploadFile.Path,
							ContentType = uploadFile.Type,
						};

						foreach (KeyValuePair<object, object> kvp in uploadFile.MetaData)
						{
							putRequest.Metadata.Add(kvp.Key.ToString(), kvp.Value.ToString());
						}

						client.PutObject(putRequest);
					}
					return true;
				}
				catch (AmazonS3Exception ex)
				{
					if (ex.ErrorCode != null && (ex.ErrorCode.Equals("InvalidAccessKeyId") || ex.ErrorCode.Equals("InvalidSecurity")))
					{
						MessageBox.Show("Please check the provided AWS Credentials. If you haven't signed up for Amazon S3, please visit http://aws.amazon.com/s3");
					}
					else
					{
						MessageBox.Show(string.Format("An error occurred with the message '{0}' when uploading an object", ex.Message));
					}
				}
				catch (Exception ex)
				{
					MessageBox.Show(string.Format("An error occurred with the message '{0}' when uploading an object", ex.Message));
				}
			} // end using AmazonS3Client
			return false;
		}

		/// <summary>
		/// Deletes one key after rejecting an empty one. Returns true once S3 accepts the request,
		/// and false after showing a message for any error.
		/// </summary>
		public override bool DeleteFile(string key)
		{
			if (string.IsNullOrEmpty(key))
				return false;

			var config = new AmazonS3Config()
			{
				RegionEndpoint = Region,
				UseAccelerateEndpoint = true
			};

			using (client = new AmazonS3Client(AccessKeyId, AccessKey, Configure(config)))
			{
				try
				{
					DeleteObjectRequest request = new DeleteObjectRequest()
					{
						BucketName = BucketName,
						Key = key
					};

					client.DeleteObject(request);
					return true;
				}
				catch (AmazonS3Exception ex)
				{
					if (ex.ErrorCode != null && (ex.ErrorCode.Equals("InvalidAccessKeyId") || ex.ErrorCode.Equals("InvalidSecurity")))
					{
						MessageBox.Show("Please check the provided AWS Credentials. If you haven't signed up for Amazon S3, please visit http://aws.amazon.com/s3");
					}
					else
					{
						MessageBox.Show(string.Format("An error occurred with the message '{0}' when deleting an object", ex.Message));
					}
				}
				catch (Exception ex)
				{
					MessageBox.Show(string.Format("An error occurred with the message '{0}' when deleting an object", ex.Message));
				}
			} // end using AmazonS3Client
			return false;
		}

		/// <summary>
		/// Sends one DeleteObject per key in list order rather than a batch request. The first
		/// failure stops the loop, and the deletions already done remain.
		/// </summary>
		public override bool DeleteFiles(List<string> keys)
		{
			if (keys == null || keys.Count == 0)
				return false;

			var config = new AmazonS3Config()
			{
				RegionEndpoint = Region,
				UseAccelerateEndpoint = true
			};

			using (client = new AmazonS3Client(AccessKeyId, AccessKey, Configure(config)))
			{
				try
				{
					foreach (string key in keys)
					{
						DeleteObjectRequest request = new DeleteObjectRequest()
						{
							BucketName = BucketName,
							Key = key
						};

						client.DeleteObject(request);
					}
					return true;
				}
				catch (AmazonS3Exception ex)
				{
					if (ex.ErrorCode != null && (ex.ErrorCode.Equals("InvalidAccessKeyId") || ex.ErrorCode.Equals("InvalidSecurity")))
					{
						MessageBox.Show("Please check the provided AWS Credentials. If you haven't signed up for Amazon S3, please visit http://aws.amazon.com/s3");
					}
					else
					{
						MessageBox.Show(string.Format("An error occurred with the message '{0}' when deleting an object", ex.Message));
					}
				}
				catch (Exception ex)
				{
					MessageBox.Show(string.Format("An error occurred with the message '{0}' when deleting an object", ex.Message));
				}
			} // end using AmazonS3Client
			return false;
		}

		/// <summary>
		/// Null or empty text counts as valid. Relies on InvalidCharactorList having been filled,
		/// which the base constructor does; "a#b" returns false because '#' is in the list.
		/// </summary>
		public override bool IsCloudDriveValidCharactors(string sourceString)
		{
			if (string.IsNullOrEmpty(sourceString))
				return true;
			if (sourceString.IndexOfAny(InvalidCharactorList.ToArray()) != -1)
				return false;

			return true;
		}
	
		public override string ReplaceInvalidCharactors(string sourceString)
		{
			if (string.IsNullOrEmpty(sourceString))
				return sourceString;

			// Each listed character becomes an underscore and the length stays the same: "a:b?c"
			// becomes "a_b_c".
			return new string(sourceString.Select(c => InvalidCharactorList.Contains(c) ? '_' : c).ToArray());
		}

		/// <summary>
		/// Looks the region up by its system name, such as "us-east-1". The result feeds every
		/// client config and the null check in CheckRequiredFields.
		/// </summary>
		private RegionEndpoint GetRegionEndPoint(string regionSystemName)
		{
			return Amazon.RegionEndpoint.GetBySystemName(regionSystemName);
		}
	}
}
