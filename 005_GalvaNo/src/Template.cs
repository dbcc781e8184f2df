using System;
using System.Drawing;
using System.Xml;

namespace GalvaNo
{
    /// <summary>
    /// One project template: a .tpprt file on disk, an object on the cloud drive, or the blank
    /// project. The describing fields are those of the template's document properties.
    /// </summary>
    public class Template
    {
        public string Name { get; set; }
        /// <summary>
        /// The template's file name, which is also its key on the cloud drive.
        /// </summary>
        public string Value { get; set; }
        public string Title { get; set; }
        public string Subject { get; set; }
        public string Author { get; set; }
        public string Manager { get; set; }
        public string Company { get; set; }
        public string Category { get; set; }
        public string Keywords { get; set; }
        public string Description { get; set; }
        public int Version { get; set; }
        /// <summary>
        /// The lowest program version (a.b.c.d) that can use the template.
        /// </summary>
        public string AppVersion { get; set; }
        /// <summary>
        /// The size in KB.
        /// </summary>
        public long Size { get; set; }
        public Globals.TEMPLATE_TYPE Type { get; set; }
        public Image Image { get; set; }
        public string LocalPath { get; set; }
        public DateTime LastUsedTime { get; set; }
        public bool IsPinned { get; set; }

        public Template()
        {
            Name = "";
            Value = "";
            Title = "";
            Subject = "";
            Author = "";
            Manager = "";
            Company = "";
            Category = "";
            Keywords = "";
            Description = "";
            AppVersion = "";
            LocalPath = "";
            Type = Globals.TEMPLATE_TYPE.USERCREATE;
            LastUsedTime = DateTime.MinValue;
        }

        /// <summary>
        /// Reads one Template element of the templates index, whose child elements are named as
        /// the properties, e.g. &lt;Template&gt;&lt;Name&gt;Aircraft&lt;/Name&gt;&lt;Version&gt;3&lt;/Version&gt;...&lt;/Template&gt;.
        /// The reader is left on the element's end.
        /// </summary>
        public void FromXML(XmlReader reader)
        {
            using (XmlReader element = reader.ReadSubtree())
            {
                element.MoveToContent();
                element.Read();
                while (!element.EOF)
                {
                    // Reading an element's content moves on to the next node by itself.
                    if (element.NodeType != XmlNodeType.Element)
                    {
                        element.Read();
                        continue;
                    }
                    switch (element.Name)
                    {
                        case "Name": Name = element.ReadElementContentAsString().Trim(); break;
                        case "Title": Title = element.ReadElementContentAsString(); break;
                        case "Subject": Subject = element.ReadElementContentAsString(); break;
                        case "Author": Author = element.ReadElementContentAsString(); break;
                        case "Manager": Manager = element.ReadElementContentAsString(); break;
                        case "Company": Company = element.ReadElementContentAsString(); break;
                        case "Category": Category = element.ReadElementContentAsString(); break;
                        case "Keywords": Keywords = element.ReadElementContentAsString(); break;
                        case "Description": Description = element.ReadElementContentAsString(); break;
                        case "Version": Version = element.ReadElementContentAsInt(); break;
                        case "AppVersion": AppVersion = element.ReadElementContentAsString().Trim(); break;
                        case "Size": Size = element.ReadElementContentAsLong(); break;
                        default: element.Skip(); break;
                    }
                }
            }
            if (Title == "")
                Title = Name;
        }
    }
}
