// Stand-in for MvvmFoundation.Wpf (not served on NuGet): ObservableObject and Messenger with the
// members the EMViewer view-models call, written from their calls.
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace MvvmFoundation.Wpf
{
    /// <summary>
    /// Base of the view-models: raises PropertyChanged for a named property.
    /// </summary>
    public abstract class ObservableObject : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void RaisePropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    /// <summary>
    /// Passes messages, named by a string, from the view-model that sends them to every callback
    /// registered for that name, in the order of registration.
    /// </summary>
    public class Messenger
    {
        private readonly Dictionary<string, List<Delegate>> callbacks = new Dictionary<string, List<Delegate>>();

        public void Register(string message, Action callback) { Add(message, callback); }

        public void Register<T>(string message, Action<T> callback) { Add(message, callback); }

        private void Add(string message, Delegate callback)
        {
            List<Delegate> list;
            if (!callbacks.TryGetValue(message, out list)) callbacks.Add(message, list = new List<Delegate>());
            list.Add(callback);
        }

        public void NotifyColleagues(string message)
        {
            NotifyColleagues(message, null);
        }

        /// <summary>
        /// Callbacks without a parameter ignore the argument; the others receive it.
        /// </summary>
        public void NotifyColleagues(string message, object parameter)
        {
            List<Delegate> list;
            if (!callbacks.TryGetValue(message, out list)) return;
            foreach (Delegate d in list.ToArray())
            {
                if (d.Method.GetParameters().Length == 0) d.DynamicInvoke();
                else d.DynamicInvoke(parameter);
            }
        }
    }
}
