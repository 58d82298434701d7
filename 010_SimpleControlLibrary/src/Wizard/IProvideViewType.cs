using System;

namespace Simple.ControlLibrary.Wizard
{
    /// <summary>
    /// Returns View type for selected object in ListView
    /// </summary>
    public interface IProvideViewType
    {
        /// <summary>
        /// View type to show
        /// </summary>
        Type ViewType { get; }
    }
}
