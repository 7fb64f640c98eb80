/*
 * Base for view models. Title, and each derived property, is set through SetProperty, which stores
 * the value and raises PropertyChanged with the property name the compiler supplies.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace renvaRio.ViewModels
{
    public class BaseViewModel : INotifyPropertyChanged
    {
        string title = string.Empty;
        public string Title
        {
            get { return title; }
            set { SetProperty(ref title, value); }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void SetProperty<T>(ref T field, T value, [CallerMemberName] string propertyName = "")
        {
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
