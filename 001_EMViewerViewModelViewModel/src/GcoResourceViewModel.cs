/*
 * Wraps one resource as a leaf tree item: unlike the activity and cost object items, its
 * constructor loads no children. It exposes the resource's name fields and picks an image path
 * from the resource type.
 */
using System;
using MvvmFoundation.Wpf;
using EMViewerLib.Domain;


namespace EMViewerViewModel.ViewModel
{
    public class GcoResourceViewModel : GcoTreeViewItemViewModel
    {

        #region Class Members

        private GCOTreeResource _res;
        Messenger myMsg;

        #endregion Class Members


        #region Constructor
        public GcoResourceViewModel(GCOTreeResource res, GcoActivityViewModel parent, Messenger msg)
            : base(parent, msg)
        {
            _res = res;
            myMsg = msg;

        }

        // constructor used by xaml
        public GcoResourceViewModel()
            : base(null, null)
        {
            // Without a resource, every accessor here throws NullReferenceException on use.
            _res = null;
            myMsg = null;
        }
        #endregion Constructor

        #region Accessors

        public string Name
        {
            get { return _res.Name; }
        }

        public string InternalName
        {
            get { return _res.InternalName; }
        }

        public string ImageName
        {
            get
            {
                string imageName = string.Empty;

                // Labor, Material and Expense each map to a fixed image. Any other type keeps the
                // empty string, so no image path is returned.
                if (_res.Type == GCOTreeResource.ResourceType.Labor)
                { imageName = "Images\\LaborResource.png"; }
                else if (_res.Type == GCOTreeResource.ResourceType.Material)
                { imageName = "Images\\MaterialResource.png"; }

                else if (_res.Type == GCOTreeResource.ResourceType.Expense)
                { imageName = "Images\\Other Cost_Small.png"; }
                return imageName;
            }
        }


        #endregion Accessors

    }
}
