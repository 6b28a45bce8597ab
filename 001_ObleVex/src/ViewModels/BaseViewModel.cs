/*
 * Base view models that raise INotifyPropertyChanged for the derived classes. BaseViewModel holds
 * the title and busy flag through SetProperty. BaseViewModelSup adds the supervisor flag, an
 * optional worker list and the selected worker used by the listing screens.
 */
using ObleVex.Models;
using ObleVex.Services;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class BaseViewModel : INotifyPropertyChanged
    {
        private string title = string.Empty;

        public BaseViewModel()
        {
        }

        /// <summary>
        /// Resolved through DependencyService on every access; nothing is cached here.
        /// </summary>
        public IDataStore<Item> DataStore => DependencyService.Get<IDataStore<Item>>();

        bool isBusy = false;
        public bool IsBusy
        {
            get { return isBusy; }
            set { SetProperty(ref isBusy, value); }
        }

        public string Title
        {
            get { return title; }
            set { SetProperty(ref title, value); }
        }
        /// <summary>
        /// Returns false and raises nothing when the value is equal under the type's default
        /// comparer. Otherwise it stores the value, runs onChanged, then raises PropertyChanged for
        /// the caller's member name.
        /// </summary>
        protected bool SetProperty<T>(ref T backingStore, T value, [CallerMemberName] string propertyName = "", Action onChanged = null)
        {
            if (EqualityComparer<T>.Default.Equals(backingStore, value)) return false;

            backingStore = value;

            onChanged?.Invoke();

            OnPropertyChanged(propertyName);

            return true;
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public class BaseViewModelSup : BaseViewModel
    {
        public BaseViewModelSup() : base() { }

        public bool IsSuperVisor { get; set; }

        public List<Trabajador> Trabajadores { get; set; } = null;

        Trabajador _selTrab;
        public Trabajador TrabajadorSelected
        {
            get { return _selTrab; }
            // Raises PropertyChanged on every assignment, even when the same worker is set again.
            set { _selTrab = value; OnPropertyChanged("TrabajadorSelected"); }
        }
    }
}
