/*
 * Wraps one value as a selectable choice for a wizard step. It keeps the value and its sort order,
 * builds a display name by reflection, and tells bound views when the selection flips.
 */
using System.ComponentModel;

namespace Simple.ControlLibrary.Wizard.Models
{
    /// <summary>
    /// One choice on a wizard step. DisplayName is the [Description] of the enum member when it
    /// has one, else the value's name.
    /// </summary>
    public class OptionViewModel<TValue> : IWizardOption, INotifyPropertyChanged
    {
        readonly TValue _value;
        bool _isSelected;

        public OptionViewModel(TValue value, int sortValue)
        {
            _value = value;
            SortValue = sortValue;
        }

        public int SortValue { get; private set; }

        public string DisplayName
        {
            get
            {
                // Finds the public field named by the value's text, which for an enum member is
                // its declaration. A combined flags value such as "A, B" names no field, so member
                // is null and the plain text is shown.
                var member = typeof(TValue).GetField(_value.ToString());
                var attributes = member == null ? new object[0] : member.GetCustomAttributes(typeof(DescriptionAttribute), false);
                return attributes.Length > 0 ? ((DescriptionAttribute)attributes[0]).Description : _value.ToString();
            }
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                if (value != _isSelected)
                {
                    _isSelected = value;
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsSelected"));
                }
            }
        }

        public TValue GetValue()
        {
            return _value;
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}
