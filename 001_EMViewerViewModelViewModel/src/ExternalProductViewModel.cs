/*
 * Keeps a list of external products and a current product picked from it by name. GetDisplayInfo
 * and SetCurrentProdctByName both search the list and set the current product, which
 * GetCurrentExternalProduct then returns. ProcessExternalProcuctRequest only checks that a name
 * matches exactly one entry. The list must be assigned through ExternalProducts before any lookup,
 * since each search iterates it directly and a null list throws.
 */
using System.Collections.Generic;
using System.Linq; 
using MvvmFoundation.Wpf;
using LaunchPadUtility;
using EMViewerLib.Domain;

namespace EMViewerViewModel.ViewModel
{
    public class ExternalProductViewModel : ObservableObject
    {
        # region Class Members

        private List<ExternalProduct> _externalProds;
        public List<ExternalProduct> ExternalProducts
        { get { return _externalProds; }
          // This compares references, so assigning the same list object again raises no change
          // notification even if its contents changed.
          set { if (_externalProds != value)
                {
                    _externalProds = value;
                    RaisePropertyChanged("ExternalProducts");
                }
        }}

        private ExternalProduct curExtProduct;

        #endregion Class Members


        #region Public Methods

        public List<string> GetDisplayInfo(string productName)
        {
            
        // The first match wins and becomes current. With no match, the method returns null and
        // leaves the current product unchanged.
        foreach ( ExternalProduct prod in _externalProds )
        {
            if ( prod.Name == productName )
            {
                curExtProduct = prod;
                return new List<string>() { prod.Name, prod.DefaultName, prod.ExePath, prod.Extension };
            }
        }
        return null;
        }


        public void ProcessExternalProcuctRequest(string prodName)
        {
            IEnumerable<ExternalProduct> epl = from x in _externalProds
                                               where x.Name == prodName
                                               select x;

            // Zero matches and duplicate names both throw, so exactly one entry must carry
            // prodName. The current product is not changed here.
            if (epl.Count() != 1)
            {
                throw new System.Exception(string.Format("Selected product not found in product list: {0}", prodName));
            }

            if (epl.First() == null)
            {
                throw new System.Exception(string.Format("ExternalProduct array did not contain valid object: {0}", epl.First().ToString()));
            }
        }



        #endregion Public Methods


        #region Accessors

        public ExternalProduct GetCurrentExternalProduct()
        {
            return curExtProduct;
        }

        public void SetCurrentProdctByName(string productName)
        {
           
            // Unlike GetDisplayInfo this loop does not stop, so with duplicate names the last
            // match becomes current. No match leaves the current product unchanged.
            foreach (ExternalProduct prod in _externalProds)
            {
                if (prod.Name == productName)
                {
                    curExtProduct = prod;
                }
            }
           
        }
        #endregion Accessors
    }
}
