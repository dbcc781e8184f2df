/*
 * Wraps one activity as a tree node whose children are one resource node per resource of the
 * activity, created by the constructor. The parameterless constructor leaves the activity null, so
 * Name, InternalName and LoadChildren throw NullReferenceException on such an instance.
 */
using MvvmFoundation.Wpf;
using EMViewerLib.Domain;


namespace EMViewerViewModel.ViewModel
{
    public class GcoActivityViewModel : GcoTreeViewItemViewModel
    {
        #region Class Members

        private GCOTreeActivity _act;
        Messenger myMsg;

        #endregion Class Members


        #region Constructor
        public GcoActivityViewModel(GCOTreeActivity act, GcoCostObjectViewModel parent, Messenger msg)
            : base(parent, msg)
        {
            _act = act;
            myMsg = msg;
            // Children are built here from the activity's resources, with this node as parent and
            // the same messenger passed down.
            LoadChildren();
        }

        // constructor used by xaml
        public GcoActivityViewModel()
            : base(null, null)
        {
            _act = null;
            myMsg = null;
        }
        #endregion Constructor

        #region Accessors

        public string Name
        {
            get { return _act.Name; }
        }

        public string InternalName
        {
            get { return _act.InternalName; }
        }

        public string ImageName
        {
            // This is a fixed path, the same for every activity.
            get { return "Images\\Activity.png"; }
        }

        #endregion Accessors



        protected override void LoadChildren()
        {
            foreach (GCOTreeResource res in _act.GetResources())
            {
                GcoResourceViewModel resChild = new GcoResourceViewModel(res, this, myMsg);
                Children.Add(resChild);
            }
        }
    }
}
