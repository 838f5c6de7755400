/*
 * Base class for objects that report property changes through INotifyPropertyChanged. Set<T>
 * stores a new value and raises PropertyChanged, plus PropertyChangedDetail with old and new
 * values for names registered through RequireChangedDetail. SuspendNotify silences Set and
 * RaisePropertyChanged until ResumeNotify, which can re-raise a given list of names.
 * OnPropertyChanged is a hook that derived classes can override.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace Zenvitor.LightEditorPro
{
#pragma warning disable CS0067
    class NotifyPropertyChangedObject : INotifyPropertyChanged
    {
        private bool notifySuspended = false;
        /// <summary>
        /// Names for which Set also raises PropertyChangedDetail; RequireChangedDetail keeps it
        /// free of duplicates and empty names.
        /// </summary>
        private List<string> needChangedDetailProperties = new List<string>();       

        public event PropertyChangedEventHandler PropertyChanged;

        public delegate void PropertyChangedDetailEventHandler(object sender, string propertyName, object oldValue, object newValue);
        public event PropertyChangedDetailEventHandler PropertyChangedDetail;

        public void RequireChangedDetail(string propertyName)
        {
            if(!string.IsNullOrEmpty(propertyName) && !needChangedDetailProperties.Contains(propertyName))
            {
                needChangedDetailProperties.Add(propertyName);
            }
        }

        public void SuspendNotify()
        {
            notifySuspended = true;
        }

        public void ResumeNotify(string[] propertyNamesToNotify = null)
        {
            // The flag is cleared first so the calls below raise PropertyChanged; names not passed
            // in are not re-raised, and no PropertyChangedDetail is raised on resume.
            notifySuspended = false;

            if (propertyNamesToNotify != null)
            {
                foreach (var item in propertyNamesToNotify)
                {
                    RaisePropertyChanged(item);
                }
            }
        }

        public void RaisePropertyChanged(string propertyName)
        {
            if (!string.IsNullOrEmpty(propertyName))
            {
                // The hook runs here even while notification is suspended, whereas Set skips it
                // while suspended.
                OnPropertyChanged(propertyName);

                if(!notifySuspended)
                {
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
                }
            }
        }
        
        protected bool Set<T>(string propertyName, ref T field, T value)
        {
            // Uses the default equality comparer for T; an equal value leaves the field alone,
            // raises nothing and returns false.
            if(!System.Collections.Generic.EqualityComparer<T>.Default.Equals(field, value))
            {
                T oldValue = field;
                field = value;
                // While suspended, the field still changes and true is returned, but nothing is
                // raised; the change is only announced if ResumeNotify is later given this name.
                if(!notifySuspended)
                {
                    OnPropertyChanged(propertyName);
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
                    if(needChangedDetailProperties.Contains(propertyName))
                    {
                        // Raised after PropertyChanged, with the value held before the assignment
                        // and the one now stored.
                        PropertyChangedDetail?.Invoke(this, propertyName, oldValue, field);
                    }
                }

                return true;
            }

            return false;
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            
        }
    }
#pragma warning restore CS0067
}
