using System;
using System.Collections.Generic;

namespace Simple.ControlLibrary.Wizard.Models
{
    /// <summary>
    /// A choice that also picks the route: while it is selected, the steps whose view types it
    /// lists are skipped.
    /// </summary>
    public class RouteOptionViewModel<TValue> : OptionViewModel<TValue>, IRouteOption
    {
        public RouteOptionViewModel(TValue value, int sortValue) : base(value, sortValue)
        {
        }

        public List<Type> ViewTypesToSkip { get; set; }
    }
}
