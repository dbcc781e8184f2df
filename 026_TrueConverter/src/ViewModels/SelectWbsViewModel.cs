/*
 * Sits between a WBS selection form and its caller. The caller passes names in, the form reports
 * OK or Cancel, and IsCancled and curSelected can be read after the form closes.
 */
using System;
using System.Collections.Generic;

namespace TrueConverter.ViewModels
{

    public interface ISelectWbs
    {
        void SetWbsNamesList(List<String> names);
        void SetVM(SelectWbsViewModel inVM);
        void CloseForm();
    }
    public class SelectWbsViewModel
    {
        public List<String> wbsNames;
        ISelectWbs myForm;

        public String curSelected { get; set; }
        public Boolean IsCancled;

        public void SetForm(ISelectWbs inForm)
        {
            myForm = inForm;
        }

        public void SetWbsNames(List<String> inNames)
        {
            wbsNames = inNames;
            // Names set before SetForm are stored but not sent to the form.
            if (myForm != null) myForm.SetWbsNamesList(wbsNames);
         }

        public void OKClicked()
        {
            IsCancled = false;
            // SetForm must have been called first, because myForm is used without a null check.
            myForm.CloseForm();
        }

        public void CancelClicked()
        {
            IsCancled = true;
            myForm.CloseForm();
        }
    }
}
