/*
 * Builds project files on the fly as zips holding XmlProject.xml and checks what
 * TPProject.GetPbsFromTpprj makes of them. The tests cover the element list, versions and notes,
 * the tree built from that list, tag cleaning, and the refusal of an unsupported version. Each
 * test deletes its file in finally, so a failed assertion leaves no temp file behind. The
 * collection attribute keeps these tests from running beside the other TrueViewer tests.
 */
using System;
using System.IO;
using System.Linq;
using Ionic.Zip;
using TrueViewerDomain;
using Xunit;

namespace Program.Tests.TrueViewerDomain
{
    [Collection("TrueViewer")]
    public class TPProjectTests
    {
        /// <summary>
        /// {0} takes the ProductVersionNum. Wheel and Axle sit inside Chassis, and Nav is a second
        /// top-level cost object.
        /// </summary>
        const string ProjectXml =
            "<Root><Project ProductVersionNum=\"{0}\"><CustomName>Rover</CustomName>" +
            "<CostObject><DefinitionName>Assembly</DefinitionName><Name>Chassis</Name>" +
            "  <CostObject><DefinitionName>Hardware</DefinitionName><Name>Wheel</Name><Notes>spare</Notes></CostObject>" +
            "  <CostObject><DefinitionName>Hardware</DefinitionName><Name>Axle</Name></CostObject>" +
            "</CostObject>" +
            "<CostObject><DefinitionName>Software</DefinitionName><Name>Nav</Name></CostObject>" +
            "</Project></Root>";

        /// <summary>
        /// A Guid name keeps the files of different tests apart.
        /// </summary>
        static string MakeTpprj(string version, string projectXml = ProjectXml)
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".tpprj");
            using (var zip = new ZipFile())
            {
                zip.AddEntry("XmlProject.xml", string.Format(projectXml, version));
                zip.Save(path);
            }
            return path;
        }

        [Fact]
        public void ReadsPbsFromTpprjAndBuildsTree()
        {
            string path = MakeTpprj("16,2,3044,973");
            try
            {
                PbsElementList list = new TPProject().GetPbsFromTpprj(path);
                Assert.NotNull(list);
                // The project's CustomName comes first, then the cost objects in document order,
                // each parent before its children.
                Assert.Equal(new[] { "Rover", "Chassis", "Wheel", "Axle", "Nav" }, list.eleList.Select(e => e.Name));
                // Only the first two comma-separated parts of 16,2,3044,973 are kept.
                Assert.Equal("16,2", list.eleList[0].Version);
                // Notes come back with a leading space.
                Assert.Equal(" spare", list.eleList[2].Note);

                // SetIsParent runs before BuildTree. Here BuildTree returns 4, the number of cost
                // objects placed under the root.
                list.SetIsParent();
                var root = new PbsTreeNode(list.eleList[0]);
                Assert.Equal(4, root.BuildTree(list));
                var top = root.GetChildren();
                // Wheel and Axle sit under Chassis, so the root's direct children are only Chassis
                // and Nav.
                Assert.Equal(new[] { "Chassis", "Nav" }, top.Select(c => c.Name));
                Assert.Equal(new[] { "Wheel", "Axle" }, top[0].GetChildren().Select(c => c.Name));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void NotesInCdataAndEmptyAttributesAreRead()
        {
            // This project has no CustomName, so the assertions skip the first element. The empty
            // Attribute adds nothing to Wheel's note.
            string path = MakeTpprj("16,2,3044,973",
                "<Root><Project ProductVersionNum=\"{0}\">" +
                "<CostObject><DefinitionName>Hardware</DefinitionName><Name>Wheel</Name><Notes><![CDATA[spare & tyre]]></Notes><Attribute/></CostObject>" +
                "<CostObject><DefinitionName>Hardware</DefinitionName><Name>Axle</Name>" +
                "<Attribute><InternalName>Mass</InternalName><Total>12</Total></Attribute></CostObject>" +
                "</Project></Root>");
            try
            {
                PbsElementList list = new TPProject().GetPbsFromTpprj(path);
                Assert.Equal(new[] { "Wheel", "Axle" }, list.eleList.Skip(1).Select(e => e.Name));
                // CDATA text is read unescaped, and an attribute with an InternalName and a Total
                // adds that name and total to the note.
                Assert.Equal(new[] { " spare & tyre", " Mass 12" }, list.eleList.Skip(1).Select(e => e.Note));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void TagsAreEscapedForTheDatabaseOnceLikeTheNameAndNote()
        {
            var pbs = new PbsElement { Name = "Rock's pump", Note = "O'Brien" };
            // Tags are taken before cleaning and come out upper-cased, note words first and then
            // name words. CleanUpForDB then doubles each apostrophe once, in both the name and the
            // tags.
            pbs.FillTagsFromNotes();
            pbs.CleanUpForDB();
            Assert.Equal("Rock''s pump", pbs.Name);
            Assert.Equal(new[] { "O''BRIEN", "ROCK''S", "PUMP" }, pbs.tags);
        }

        [Fact]
        public void UnsupportedVersionGivesNullAndIsLogged()
        {
            // 11,0,1,1 is not a version the reader accepts.
            string path = MakeTpprj("11,0,1,1");
            try
            {
                var project = new TPProject();
                string logged = null;
                project.TPLogMsgEvent += (s, e) => logged = e.msg;
                // The refusal returns null rather than throwing, and is reported through
                // TPLogMsgEvent.
                Assert.Null(project.GetPbsFromTpprj(path));
                Assert.Contains("unsupported version", logged);
            }
            finally
            {
                File.Delete(path);
            }
        }
    }
}
