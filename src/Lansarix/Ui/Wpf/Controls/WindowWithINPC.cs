/*
 * A WPF window that raises PropertyChanged for its own properties, such as IsBusy. Both notify
 * overloads end in the string overload, which raises the event on the window's dispatcher.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using JetBrains.Annotations;

namespace Lansarix.Ui.Wpf.Controls
{
    public class WindowWithINPC : Window, INotifyPropertyChanged
    {
        private bool _isBusy;
        public bool IsBusy
        {
            get => _isBusy;
            set
            {
                // The change is raised on every set, even when the value is unchanged.
                _isBusy = value;
                NotifyOfPropertyChange(nameof(IsBusy));
            }
        }

        /// <summary>
        /// Starts with an empty handler, so the invocation list is non-empty before any subscriber
        /// attaches.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = (sender, args)=>{};

        protected void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            handler?.Invoke(this, e);

        }

        public void NotifyOfPropertyChange<TProperty>(System.Linq.Expressions.Expression<Func<TProperty>> property)
        {
            NotifyOfPropertyChange(property.GetMemberInfo().Name);
        }

        public virtual void NotifyOfPropertyChange([InvokerParameterName] string propertyName)
        {
            // Invoke blocks the caller until the dispatcher thread has raised the event.
            Dispatcher.Invoke(()=>OnPropertyChanged(new PropertyChangedEventArgs(propertyName)));
        }


    }
}
