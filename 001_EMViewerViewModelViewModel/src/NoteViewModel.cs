/*
 * Holds a list of note details plus one note text for binding. AddNoteData replaces the list and
 * leaves NoteText holding the note of the last added item, raising a change for NoteText after
 * every item. ClearData resets both the list and the text field.
 */
using System.Collections.Generic;

using System.Collections.ObjectModel;

using EMViewerLib.Domain;
using System.ComponentModel;


namespace EMViewerViewModel.ViewModel
{

    public class NoteViewModel
        : INotifyPropertyChanged
    {
        readonly ObservableCollection<TPNoteDetail> _NoteInfo;
        string _onlyNote;

        public ObservableCollection<TPNoteDetail> NoteData
        {
            get
            {
                return _NoteInfo;
            }
        }

        public string NoteText
        {
            get
            {
                return _onlyNote;
            }
            set
            {
                _onlyNote = value;
                OnPropertyChanged("NoteText");
            }
        }

        public NoteViewModel()
        {
            _NoteInfo = new ObservableCollection<TPNoteDetail>();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this,
                                new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// For items with notes "a" and "b", NoteText becomes "a" and then "b", with two
        /// notifications. An empty list leaves the text empty from ClearData and raises no
        /// notification.
        /// </summary>
        public void AddNoteData(List<TPNoteDetail> info)
        {
            ClearData();

            foreach (TPNoteDetail m in info)
            {
                _NoteInfo.Add(m);
                _onlyNote = m.Note;
                OnPropertyChanged("NoteText");
            }
        }

        public void ClearData()
        {
            _NoteInfo.Clear();
            _onlyNote = string.Empty;
        }
    }

}
