// Stand-in for Word's Application, Documents and Document (Microsoft.Office.Interop.Word): new
// documents held in memory and saved as .docx through DocumentFormat.OpenXml.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ProgId("Word.Application"), ComVisible(true)]
    public class ApplicationClass : Application
    {
        private readonly DocumentsClass documents;

        public ApplicationClass()
        {
            documents = new DocumentsClass(this);
        }

        public string Name => "Microsoft Word";
        public Documents Documents => documents;
        public Window ActiveWindow => documents.List.LastOrDefault()?.Window;
        public bool Visible { get; set; }

        /// <summary>
        /// The arguments are ignored and open documents are dropped unsaved, whereas Word saves
        /// them when SaveChanges asks for it.
        /// </summary>
        public void Quit([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument)
        {
            documents.List.Clear();
        }
    }

    internal sealed class DocumentsClass : Documents
    {
        private readonly ApplicationClass app;
        private int count;

        public DocumentsClass(ApplicationClass app)
        {
            this.app = app;
        }

        internal List<DocumentClass> List { get; } = new List<DocumentClass>();
        public int Count => List.Count;
        public Document this[int Index] => List[Index - 1];

        /// <summary>
        /// Template and the other arguments are ignored, so each new document starts empty, unlike
        /// Word, which builds it from the given template.
        /// </summary>
        public Document Add([Optional] ref object Template, [Optional] ref object NewTemplate, [Optional] ref object DocumentType, [Optional] ref object Visible)
        {
            var doc = new DocumentClass(app, "Document" + (++count));
            List.Add(doc);
            return doc;
        }

        public IEnumerator GetEnumerator() => List.ToList().GetEnumerator();
    }

    internal sealed class DocumentClass : Document
    {
        private readonly ApplicationClass app;

        public DocumentClass(ApplicationClass app, string name)
        {
            this.app = app;
            FullName = name;
            Window = new WindowClass(this);
            Body.Blocks.Add(new Para());
        }

        internal Story Body { get; } = new Story();
        internal Story Footer { get; } = new Story();
        internal bool InFooter { get; set; }
        internal bool UpdateFields { get; set; }

        /// <summary>Paragraph settings of the document's default style.</summary>
        internal Para Defaults { get; } = new Para();
        internal List<TableOfContentsClass> Tocs { get; } = new List<TableOfContentsClass>();
        internal Dictionary<InlineShapeClass, byte[]> Pictures { get; } = new Dictionary<InlineShapeClass, byte[]>();
        internal WindowClass Window { get; }

        public string FullName { get; private set; }
        public string Name => Path.GetFileName(FullName);
        public Application Application => app;
        Window _Document.ActiveWindow => Window;
        public Range Content => new RangeClass(this, Body);
        public Paragraphs Paragraphs => new ParagraphsClass(this, Body);
        public Tables Tables => new TablesClass(this, Body);
        public TablesOfContents TablesOfContents => new TablesOfContentsClass(this);
        public PageSetup PageSetup { get; } = new PageSetupClass();

        /// <summary>
        /// Start and End are ignored and the whole body comes back, whereas Word returns only the
        /// part between them.
        /// </summary>
        public Range Range([Optional] ref object Start, [Optional] ref object End) => Content;

        /// <summary>
        /// Only FileName is read; FileFormat, Password and the rest have no effect and the file is
        /// always written as .docx, whereas Word applies them.
        /// </summary>
        public void SaveAs([Optional] ref object FileName, [Optional] ref object FileFormat, [Optional] ref object LockComments, [Optional] ref object Password,
            [Optional] ref object AddToRecentFiles, [Optional] ref object WritePassword, [Optional] ref object ReadOnlyRecommended,
            [Optional] ref object EmbedTrueTypeFonts, [Optional] ref object SaveNativePictureFormat, [Optional] ref object SaveFormsData,
            [Optional] ref object SaveAsAOCELetter, [Optional] ref object Encoding, [Optional] ref object InsertLineBreaks,
            [Optional] ref object AllowSubstitutions, [Optional] ref object LineEnding, [Optional] ref object AddBiDiMarks)
        {
            string file = FileName as string;
            if (string.IsNullOrEmpty(file))
            {
                file = FullName;
            }

            if (!Path.HasExtension(file))
            {
                file += ".docx";
            }

            FullName = Path.GetFullPath(file);
            DocxWriter.Write(this, FullName);
        }

        public void SaveAs2([Optional] ref object FileName, [Optional] ref object FileFormat, [Optional] ref object LockComments, [Optional] ref object Password,
            [Optional] ref object AddToRecentFiles, [Optional] ref object WritePassword, [Optional] ref object ReadOnlyRecommended,
            [Optional] ref object EmbedTrueTypeFonts, [Optional] ref object SaveNativePictureFormat, [Optional] ref object SaveFormsData,
            [Optional] ref object SaveAsAOCELetter, [Optional] ref object Encoding, [Optional] ref object InsertLineBreaks,
            [Optional] ref object AllowSubstitutions, [Optional] ref object LineEnding, [Optional] ref object AddBiDiMarks, [Optional] ref object CompatibilityMode)
        {
            object missing = Type.Missing;
            SaveAs(ref FileName, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing,
                ref missing, ref missing, ref missing, ref missing, ref missing, ref missing);
        }

        /// <summary>SaveChanges true (or wdSaveChanges) saves before the document leaves the application.</summary>
        public void Close([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument)
        {
            if (SaveChanges is bool save && save || SaveChanges is WdSaveOptions o && o == WdSaveOptions.wdSaveChanges)
            {
                object name = FullName;
                object missing = Type.Missing;
                SaveAs(ref name, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing,
                    ref missing, ref missing, ref missing, ref missing, ref missing, ref missing);
            }

            ((DocumentsClass)app.Documents).List.Remove(this);
        }
    }
}
