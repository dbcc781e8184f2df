/*
 * Holds a bindable list of name and value inputs. LoadInputs replaces the list, AddInput appends
 * one new input, and GetMaxInputNameLength reports the longest name, for example 9 for the names
 * "Size" and "Precision".
 */
using System.Linq;

using System.Collections.Generic;

using System.Collections.ObjectModel;

using EMViewerLib.Domain;
using System.ComponentModel;


namespace EMViewerViewModel.ViewModel
{

    public class TestListBoxViewModel
        : INotifyPropertyChanged
    {
        readonly ObservableCollection<TPInput> _inputs;

        public bool IncludeLifeCycle { set; get; }

        public TestListBoxViewModel()
        {
            _inputs = new ObservableCollection<TPInput>();
        }

        public ObservableCollection<TPInput> Inputs
        {
            get
            {
                return _inputs;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this,
                                new PropertyChangedEventArgs(propertyName));
        }

        public void AddInput(string name,
                             string value)
        {
            TPInput newInput = new TPInput();

            newInput.Name = name;
            newInput.Value = value;
            newInput.Note = newInput.Note;
            _inputs.Add(newInput);
        }

        /// <summary>
        /// Max over an empty list throws InvalidOperationException, and a null name throws when its
        /// Length is read.
        /// </summary>
        public int GetMaxInputNameLength()
        {
            return _inputs.Max(inputData => inputData.Name.Length);
        }

        /// <summary>
        /// Clears first so repeated loads do not accumulate. The collection instance itself is
        /// kept, so bindings stay attached.
        /// </summary>
        public void LoadInputs(List<TPInput> inputs)
        {
            ClearData();

            foreach (TPInput input in inputs)
            {
                _inputs.Add(input);
            }
        }

        public void ClearData()
        {
            _inputs.Clear();
        }
    }
}
