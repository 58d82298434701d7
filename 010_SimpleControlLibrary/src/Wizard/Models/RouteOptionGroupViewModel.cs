/*
 * Holds a group's display name, fixed when the group is built, next to a settable read-only list
 * of option view models for one value type.
 */
using System.Collections.ObjectModel;

namespace Simple.ControlLibrary.Wizard.Models
{
    public class RouteOptionGroupViewModel<TValue>
    {
        private readonly string _displayName;

        public ReadOnlyCollection<RouteOptionViewModel<TValue>> RouteOptionViewModels { get; set; }

        public RouteOptionGroupViewModel(string groupName)
        {
            _displayName = groupName;
        }

        public string DisplayName => _displayName;
    }
}
