/*
 * Base class for wizard page view models. Each page wraps a shared MVProject, raises
 * PropertyChanged through OnPropertyChanged, and raises CurrentTabChanged whenever TabName is set.
 * Update sends a change notification for every public property so that bound views re-read all of
 * them. IDataErrorInfo returns empty strings here, so no validation errors appear unless a
 * subclass overrides the indexer. DoEvents drains the WPF dispatcher queue down to background
 * priority.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Reflection;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using albefen.Mappetizer4ArcGIS.Core;

namespace albefen.Mappetizer4ArcGIS
{
    public abstract class WizardViewModelBase : System.ComponentModel.INotifyPropertyChanged, System.ComponentModel.IDataErrorInfo
    {
        public abstract bool IsValid
        {
            get;
        }

        /// <summary>
        /// TabName is set through its setter, but no handler can be attached this early, so this
        /// only stores the empty string.
        /// </summary>
        protected WizardViewModelBase(MVProject newProject)
        {
            Project = newProject;
            IsEnabled = true;
            TabName = "";
        }

        string _strTabName;

        protected internal MVProject Project { get { return _Project; } set { _Project = value; } }

        public virtual bool ExpertMode { get { return _ExpertMode; } set { _ExpertMode = value; } }

        public virtual bool IsEnabled { get { return _IsEnabled; } set { _IsEnabled = value; } }

        public virtual string TabName
        {
            get { return _strTabName; }
            // Both events fire on every assignment, even when the value is unchanged:
            // PropertyChanged first, then CurrentTabChanged with the new name.
            set
            {
                _strTabName = value;
                OnPropertyChanged("TabName");
                if (CurrentTabChangedEvent != null)
                    CurrentTabChangedEvent(_strTabName);
            }
        }

        
        public delegate void CurrentTabChangedEventHandler(string tabName);
        
        public event CurrentTabChangedEventHandler CurrentTabChanged
        {
            // Synchronized add and remove lock on the instance, so that two concurrent
            // subscriptions cannot lose a handler during the read-combine-write of the delegate
            // field.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                CurrentTabChangedEvent = (CurrentTabChangedEventHandler)Delegate.Combine(CurrentTabChangedEvent, value);
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                CurrentTabChangedEvent = (CurrentTabChangedEventHandler)Delegate.Remove(CurrentTabChangedEvent, value);
            }
        }

        private MVProject _Project;
        private bool _ExpertMode;
        private bool _IsEnabled;
        private WizardViewModelBase.CurrentTabChangedEventHandler CurrentTabChangedEvent;
        private System.ComponentModel.PropertyChangedEventHandler PropertyChangedEvent;

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                PropertyChangedEvent = (PropertyChangedEventHandler)Delegate.Combine(PropertyChangedEvent, value);
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                PropertyChangedEvent = (PropertyChangedEventHandler)Delegate.Remove(PropertyChangedEvent, value);
            }
        }

        private bool privateThrowOnInvalidPropertyName;

        /// <summary>
        /// Because of Conditional("DEBUG"), calls are removed from non-DEBUG builds. An unknown
        /// name throws only when ThrowOnInvalidPropertyName is true, and that flag defaults to
        /// false.
        /// </summary>
        [Conditional("DEBUG"), DebuggerStepThrough()]
        public void VerifyPropertyName(string propertyName)
        {
            // Verify that the property name matches a real,  
            // public, instance property on this object.
            if (TypeDescriptor.GetProperties(this)[propertyName] == null)
            {
                string msg = "Invalid property name: " + propertyName;

                if (ThrowOnInvalidPropertyName)
                    throw new Exception(msg);
            }
        }

        protected virtual bool ThrowOnInvalidPropertyName
        {
            get { return privateThrowOnInvalidPropertyName; }
            set { privateThrowOnInvalidPropertyName = value; }
        }

        /// <summary>
        /// WPF converts the strings "Visible" and "Collapsed" to Visibility values. The ExpertMode
        /// setter raises nothing, so bindings see a change here only after Update or a notification
        /// raised by a subclass.
        /// </summary>
        public string SetVisibilityAdvancedSettings
        {
            get
            {
                if (ExpertMode == true) return "Visible";
                else return "Collapsed";
            }
        }

        internal virtual void Update()
        {
            // Public instance properties include inherited ones such as TabName, IsValid and
            // Error, plus the indexer under the name "Item", so each of them gets a notification.
            var tArray = GetType().GetProperties();
            foreach (PropertyInfo t in tArray)
            {
                OnPropertyChanged(t.Name);
            }
        }

        protected void OnPropertyChanged(string strPropertyName)
        {
            if (PropertyChangedEvent != null)
                PropertyChangedEvent(this, new System.ComponentModel.PropertyChangedEventArgs(strPropertyName));
        }

        [System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, Flags = System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)]
        public void DoEvents()
        {
            // The callback is queued at Background priority. PushFrame then runs a nested message
            // loop that processes higher-priority work first, until OnExitFrame clears Continue
            // and ends the loop. This must run on a thread that has a dispatcher.
            var frame = new DispatcherFrame();
            Dispatcher.CurrentDispatcher.BeginInvoke
            (DispatcherPriority.Background,
            new DispatcherOperationCallback(OnExitFrame), frame);
            Dispatcher.PushFrame(frame);
        }

        internal object OnExitFrame(object f)
        {
            ((DispatcherFrame)f).Continue = false;
            return null;
        }

        /// <summary>
        /// Moving focus backwards and then calling Focus makes the focused element lose focus and
        /// regain it. If nothing has keyboard focus, or the focused element is not a UIElement,
        /// nothing happens.
        /// </summary>
        protected void UpdateFocus()
        {
            var elementWithFocus = Keyboard.FocusedElement as UIElement;
            const FocusNavigationDirection direction = FocusNavigationDirection.Previous;
            var request = new TraversalRequest(direction);
            if (elementWithFocus != null)
            {
                elementWithFocus.MoveFocus(request);
                elementWithFocus.Focus();
            }
        }

        public string Error
        {
            get { return string.Empty; }
        }

        /// <summary>
        /// Every column reports no error, so a page counts as valid for binding validation unless a
        /// subclass overrides this indexer.
        /// </summary>
        public virtual string this[string columnName]
        {
            get { return string.Empty; }
        }
    }

    public enum RadioButtonEnum
    {
        IsActivated,
        IsNotActivated
    }
}
