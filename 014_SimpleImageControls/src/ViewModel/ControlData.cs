using System;
using System.Windows.Input;

namespace Simple.ImageControls.ViewModel
{
    /// <summary>
    /// What the ribbon shows for one control: its label, images, tooltip, key tip and command.
    /// </summary>
    public class ControlData
    {
        public string Label { get; set; }
        public Uri SmallImage { get; set; }
        public Uri LargeImage { get; set; }
        public string ToolTipTitle { get; set; }
        public string ToolTipDescription { get; set; }
        public string KeyTip { get; set; }
        public ICommand Command { get; set; }
    }

    public class ButtonData : ControlData { }
    public class ApplicationMenuItemData : ControlData { }
    public class ToggleButtonData : ControlData { }
    public class DropDownButtonData : ControlData { }
    public class ComboBoxData : ControlData { }
    public class SliderData : ControlData { }
    public class TextBoxData : ControlData { }
    public class ColorPickerData : ControlData { }

    public class RadioButtonData : ControlData
    {
        public string GroupName { get; set; }
    }

    /// <summary>A split button: the button itself and the drop-down part beside it.</summary>
    public class SplitButtonData : ControlData
    {
        public DropDownButtonData DropDownButtonData { get; } = new DropDownButtonData();
    }

    /// <summary>An item of a split button's menu, which can itself hold a menu.</summary>
    public class SplitMenuItemData : SplitButtonData { }

    public class GroupData : ControlData
    {
        public GroupData(string label) { Label = label; }
    }
}
