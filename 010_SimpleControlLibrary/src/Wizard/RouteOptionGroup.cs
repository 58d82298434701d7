/*
 * Wraps a list of route options and finds the first selected one, both to expose it and to report
 * the view types it skips. Visit applies an action to each option in list order.
 */
using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Simple.ControlLibrary.Wizard
{
    public class RouteOptionGroup
    {
        public List<IRouteOption> RouteOptions { get; set; }

        public List<Type> ViewTypesToSkip
        {
            get
            {
                // Yields null when no option is selected. RouteOptions must be non-null here, as
                // in the other members.
                var selectedOption = RouteOptions.Where(_ => _.IsSelected)
                    .FirstOrDefault();
                return selectedOption?.ViewTypesToSkip;
            }
        }
        public IRouteOption SelectedOption
        {
            get
            {
                return RouteOptions.Where(rog => rog.IsSelected)
                    .FirstOrDefault();
            }
        }
        public RouteOptionGroup(List<IRouteOption> options)
        {
            RouteOptions = options;
        }
        public void Visit(Action<IRouteOption> a)
        {
            RouteOptions.ForEach(ro => a(ro));
        }
    }
}
