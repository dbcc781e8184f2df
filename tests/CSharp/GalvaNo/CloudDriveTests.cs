/*
 * Exercises AmazonCloudDrive's upload, download, listing, deletion and key-name checks against the
 * bucket prepared by S3StandIn.Bucket. Each test calls Drive, uploads files written to fresh
 * random temp folders, and reads them back through the same drive object. Keys carry a per-test
 * prefix such as list/ or gone/, so tests sharing the bucket filter out each other's objects.
 * Metadata is passed as alternating name and value strings. Previews are small PNGs whose pixel
 * size the listing is expected to return.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using AldaVio.Cloud;
using Xunit;

namespace Program.Tests.GalvaNo
{
    public class CloudDriveTests
    {
        private static AmazonCloudDrive Drive()
        {
            // Each test calls this first, so the bucket is prepared whichever test runs first.
            S3StandIn.Bucket("clouddrive");
            return new AmazonCloudDrive("key-id", "secret", "us-east-1", "clouddrive");
        }

        private static string TempFile(string name, byte[] content)
        {
            // A random folder per file lets two uploads share a file name without overwriting each
            // other.
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(folder);
            string path = Path.Combine(folder, name);
            File.WriteAllBytes(path, content);
            return path;
        }

        private static UploadFile Upload(string key, string path, params string[] metaData)
        {
            UploadFile file = new UploadFile() { Key = key, Path = path, Type = "application/octet-stream" };
            // Names and values are read two at a time, so metaData needs an even length; an odd
            // count makes metaData[i + 1] throw IndexOutOfRangeException.
            for (int i = 0; i < metaData.Length; i += 2)
                file.MetaData.Add(metaData[i], metaData[i + 1]);
            return file;
        }

        [Fact]
        public void UploadedFileComesBackWithItsBytes()
        {
            AmazonCloudDrive drive = Drive();
            // The bytes include 0 and 250, so a round trip that altered non-text bytes would fail
            // the comparison.
            byte[] content = { 1, 2, 3, 250, 0, 7 };
            Assert.True(drive.UploadFile(Upload("docs/one.bin", TempFile("one.bin", content))));

            string destination = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Assert.True(drive.GetFile("docs/one.bin", destination));
            Assert.Equal(content, File.ReadAllBytes(destination));
        }

        [Fact]
        public void ListingGivesNameSizeMetadataAndPreviewOfMatchingFiles()
        {
            AmazonCloudDrive drive = Drive();
            string preview = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".png");
            using (Bitmap bitmap = new Bitmap(4, 3))
                bitmap.Save(preview, ImageFormat.Png);
            Assert.True(drive.UploadFiles(new List<UploadFile>()
            {
                Upload("list/Radar.tpprt", TempFile("Radar.tpprt", new byte[2048]),
                    drive.MetaDataDefinition.Title, "Radar set", drive.MetaDataDefinition.Category, "Electronics"),
                Upload("list/Radar.png", preview),
                Upload("list/Notes.txt", TempFile("Notes.txt", new byte[3])),
            }));

            // Only the .tpprt object is expected back: the .png with the same base name is taken
            // as its preview, and the .txt matches neither filter.
            List<CloudObject> listed = drive.ListBucketObjects(".tpprt", ".png").FindAll(o => o.Path.StartsWith("list/"));

            CloudObject radar = Assert.Single(listed);
            // The listed name is the key without its extension, and metadata that was never
            // uploaded reads back as an empty string.
            Assert.Equal("list/Radar", radar.Name);
            Assert.Equal(2048, radar.FileByteSize);
            Assert.Equal("Radar set", radar.GetMetaData(drive.MetaDataDefinition.Title));
            Assert.Equal("Electronics", radar.GetMetaData(drive.MetaDataDefinition.Category));
            Assert.Equal("", radar.GetMetaData(drive.MetaDataDefinition.Author));
            Assert.Equal(new Size(4, 3), radar.Image.Size);
        }

        [Fact]
        public void ListingWithoutAFilterGivesEveryObjectUnderItsKey()
        {
            AmazonCloudDrive drive = Drive();
            string preview = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".png");
            using (Bitmap bitmap = new Bitmap(5, 2))
                bitmap.Save(preview, ImageFormat.Png);
            Assert.True(drive.UploadFiles(new List<UploadFile>()
            {
                Upload("all/Sonar.tpprt", TempFile("Sonar.tpprt", new byte[10])),
                Upload("all/Sonar.png", preview),
            }));

            // A null file filter lists every object, extensions kept, yet the .png is still
            // attached as the preview of the .tpprt with the same base name.
            List<CloudObject> listed = drive.ListBucketObjects(null, ".png").FindAll(o => o.Path.StartsWith("all/"));

            Assert.Equal(new[] { "all/Sonar.png", "all/Sonar.tpprt" }, listed.Select(o => o.Name).OrderBy(n => n));
            Assert.Equal(new Size(5, 2), listed.Single(o => o.Name == "all/Sonar.tpprt").Image.Size);
        }

        [Fact]
        public void DeletedFilesAreGoneAndMissingObjectsAreNotFetched()
        {
            AmazonCloudDrive drive = Drive();
            Assert.True(drive.UploadFile(Upload("gone/a.bin", TempFile("a.bin", new byte[] { 1 }))));
            Assert.True(drive.UploadFile(Upload("gone/b.bin", TempFile("b.bin", new byte[] { 2 }))));
            string destination = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

            Assert.True(drive.DeleteFile("gone/a.bin"));
            Assert.False(drive.GetFile("gone/a.bin", destination));
            Assert.False(File.Exists(destination));

            // A batch stops at the first missing key; the files before it stay written.
            string first = destination + ".b";
            Assert.False(drive.GetFiles(new Dictionary<string, string>() { { "gone/b.bin", first }, { "gone/a.bin", destination } }));
            Assert.True(File.Exists(first));

            Assert.True(drive.DeleteFiles(new List<string>() { "gone/b.bin" }));
            Assert.False(drive.GetFile("gone/b.bin", destination));
            // An empty delete list is expected to count as failure, as is fetching the empty key.
            Assert.False(drive.DeleteFiles(new List<string>()));
            Assert.False(drive.GetFile("", destination));
        }

        [Fact]
        public void FileNamesWithCharactersS3CantTakeAreFoundAndReplaced()
        {
            AmazonCloudDrive drive = Drive();
            // # and ? are rejected while / and spaces are allowed; each rejected character becomes
            // one underscore.
            Assert.False(drive.IsCloudDriveValidCharactors("cost#model?.tpprt"));
            Assert.True(drive.IsCloudDriveValidCharactors("folder/cost model.tpprt"));
            Assert.Equal("cost_model_.tpprt", drive.ReplaceInvalidCharactors("cost#model?.tpprt"));
            Assert.Equal("folder/cost model.tpprt", drive.ReplaceInvalidCharactors("folder/cost model.tpprt"));
        }
    }
}
