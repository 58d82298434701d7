using System.Windows.Media; 
namespace Simple.ControlLibrary
{
    /// <summary> 
    /// This is the class we will bind our ComboBox controls to. It has a Color, a Brush, and a Name. 
    /// </summary> 
    public class ColorViewModel
    {
        // The Color property 
        public Color Color { get; set; }
        // The Brush property 
        public Brush Brush
        {
            get
            {
                // Each read builds a new brush from the current Color. A brush already handed out
                // does not follow later Color changes.
                return new SolidColorBrush(Color);
            }
        }
        // The Name property 
        public string Name { get; set; }



    }
}
