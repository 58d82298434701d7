using System;
using System.Collections.Generic;

namespace Simple.ControlLibrary.Wizard.Models
{
    /// <summary>
    /// Provides view type to show based off of application logic
    /// when a view type to display happens miss all if empty. 
    /// </summary>
    public interface IRouteOption
    {
        /// <summary>
        /// Determines if object has been selected from ListView used to determined
        /// if wizard will traverse to next step
        /// </summary>
        bool IsSelected { get; set; }
        /// <summary>
        /// View types to skip if any, useful when default view types to
        /// display are just not appropriate.
        /// </summary>
        List<Type> ViewTypesToSkip { get; set; }

    }
}
