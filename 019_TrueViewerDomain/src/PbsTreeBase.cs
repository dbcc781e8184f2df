/*
 * Base for tree wrappers around one PbsElement whose name, definition, parent and highlight flags
 * are read straight from it; subclasses decide how children are kept.
 */
using System.Collections.Generic;

namespace TrueViewerDomain
{
    public abstract class PbsTreeBase
    {
        protected PbsElement myEle;
        public string Name { get { return myEle.Name; } }
        public string DefinitionName { get { return myEle.DefinitionName; } }

        public PbsTreeBase(PbsElement inEle)
        {
            myEle = inEle;
        }

        public abstract List<PbsTreeBase> GetChildren();

        public bool IsParent()
        {
            // Only this member tolerates a null element.
            if (myEle == null)
                return false;

            return myEle.isParent;
        }

        public bool IsHighlight
        {
            get { return myEle.Highlight; }
        }
    }
}
